-- FIND_PATIENTSTATUS(pt_no): the discharge status (IPADMISS.IPC_STATUS: R recovered, E expired,
-- Q on request, ...) of the patient's latest admission; a single space while it has none, i.e.
-- the patient is still admitted or was never admitted (IPSurgeryRequestDAL, TheaterDAL,
-- InPatientDAL.FindPatientStatus).
CREATE OR REPLACE FUNCTION find_patientstatus(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT ipc_status FROM ipadmiss WHERE pt_no = p_ptno
                      ORDER BY ipd_date DESC NULLS LAST LIMIT 1), ' ')
$$;
