-- FIND_ADMIT_IPNO(pt_no, mh_code): the IP number of the patient's current admission in that
-- hospital (not yet discharged: IPC_STATUS null), the latest if several; NULL when not admitted
-- (BillingDAL, RefundRequestDAL, BloodBankDAL, PatientDAL, TheaterDAL, ... and FIND_IPNO).
CREATE OR REPLACE FUNCTION find_admit_ipno(p_ptno text, p_mhcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT ip_no FROM ipadmiss
     WHERE pt_no = p_ptno AND ipc_mhcode = p_mhcode AND ipc_status IS NULL
     ORDER BY ipd_date DESC NULLS LAST LIMIT 1
$$;
