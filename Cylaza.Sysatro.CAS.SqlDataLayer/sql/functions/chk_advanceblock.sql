-- CHK_ADVANCEBLOCK(date, pt_no, type, doctor, hospital): 'Y' when the patient holds an advance
-- booking (ADVBOOKBLCK, not cancelled) with the doctor at the hospital for that day, else 'N'
-- (RegistrationDAL CheckAdvanceBookBlock; MRDRequestChartListDAL lists a day's visit for a chart
-- only when 'N', as its booking is listed already). The type ('I1' from the chart list) does not
-- change the answer.
CREATE OR REPLACE FUNCTION chk_advanceblock(p_date timestamp, p_ptno text, p_type text, p_docode text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM advbookblck
                              WHERE pt_no = p_ptno AND do_code = p_docode AND mh_code IS NOT DISTINCT FROM p_mhcode
                                AND ptd_date >= date_trunc('day', p_date) AND ptd_date < date_trunc('day', p_date) + interval '1 day'
                                AND coalesce(adc_cancel, 'N') = 'N') THEN 'Y' ELSE 'N' END
$$;
