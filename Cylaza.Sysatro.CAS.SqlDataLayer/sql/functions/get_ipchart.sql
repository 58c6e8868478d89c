-- GET_IPCHART(patient, chart out time, hospital): 'Y' when the patient was an inpatient of the
-- hospital (an IPADMISS row admitted by then and not discharged before it) at the time an OP chart
-- went missing, so that the chart is with the ward; 'N' otherwise (MRDDAL GetMissingChartList and
-- GetMissingChartSeldocList, column IPchart).
CREATE OR REPLACE FUNCTION get_ipchart(p_ptno text, p_out timestamp, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM ipadmiss
                              WHERE pt_no = p_ptno AND ipc_mhcode IS NOT DISTINCT FROM p_mhcode
                                AND ipd_date <= p_out AND (ipd_disc IS NULL OR ipd_disc >= p_out))
                THEN 'Y' ELSE 'N' END
$$;
