-- CHK_PATIENTOP_BILLSTATUS(pt_no[, date, hospital]): 'N' while the patient has an outpatient visit
-- (VISITKEY) whose bill is not made (VSD_BILLGENERATED not 'Y'), from that date on at that
-- hospital, else 'Y': billed, so the patient may be discharged (DischargeEntryDAL
-- GettingBilledStatus). DischargeEntryDAL GetBilledStatus passes the IP number alone: its
-- patient's visits from the admission on, at the admission's hospital.
CREATE OR REPLACE FUNCTION chk_patientop_billstatus(p_ptno text, p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM visitkey
                              WHERE pt_no = p_ptno AND vsc_mhcode IS NOT DISTINCT FROM p_mhcode
                                AND vsd_date >= date_trunc('day', p_date)
                                AND coalesce(vsd_billgenerated, 'N') <> 'Y') THEN 'N' ELSE 'Y' END
$$;

CREATE OR REPLACE FUNCTION chk_patientop_billstatus(p_ipno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT chk_patientop_billstatus(pt_no, ipd_date, ipc_mhcode) FROM ipadmiss WHERE ip_no = p_ipno LIMIT 1), 'Y')
$$;
