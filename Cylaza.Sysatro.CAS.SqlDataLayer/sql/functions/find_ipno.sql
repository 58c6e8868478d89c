-- FIND_IPNO(pt_no[, mh_code]): the IP number of the patient's current admission (not yet
-- discharged: IPC_STATUS null), in that hospital when one is given, the latest if several; a
-- single space when the patient is not admitted (IPSurgeryRequestDAL, DialysisDAL, PhysioDAL,
-- IpDischargeBillDAL, InPatientDAL). With a hospital it is FIND_ADMIT_IPNO's answer.
CREATE OR REPLACE FUNCTION find_ipno(p_ptno text, p_mhcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce(find_admit_ipno(p_ptno, p_mhcode), ' ')
$$;

CREATE OR REPLACE FUNCTION find_ipno(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT ip_no FROM ipadmiss
                      WHERE pt_no = p_ptno AND ipc_status IS NULL
                      ORDER BY ipd_date DESC NULLS LAST LIMIT 1), ' ')
$$;
