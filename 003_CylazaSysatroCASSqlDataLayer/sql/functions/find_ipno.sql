-- FIND_IPNO(pt_no[, mh_code]): the IP number of the patient's current admission (not yet
-- discharged: IPC_STATUS null), in that hospital when one is given, the latest if several; a
-- single space when the patient is not admitted (IPSurgeryRequestDAL, DialysisDAL, PhysioDAL,
-- IpDischargeBillDAL, InPatientDAL).
CREATE OR REPLACE FUNCTION find_ipno(p_ptno text, p_mhcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT ip_no FROM ipadmiss
                      WHERE pt_no = p_ptno AND ipc_mhcode = p_mhcode AND ipc_status IS NULL
                      ORDER BY ipd_date DESC NULLS LAST LIMIT 1), ' ')
$$;

CREATE OR REPLACE FUNCTION find_ipno(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT ip_no FROM ipadmiss
                      WHERE pt_no = p_ptno AND ipc_status IS NULL
                      ORDER BY ipd_date DESC NULLS LAST LIMIT 1), ' ')
$$;
