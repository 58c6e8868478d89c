-- VALD_PTNO(pt_no): the patient's name when the number is a registered patient, else a single
-- space, the answer the callers test for (IPSurgeryRequestDAL, TheaterDAL, IPAdmissionDAL,
-- RegistrationDAL).
CREATE OR REPLACE FUNCTION vald_ptno(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT ptc_ptname FROM patient WHERE pt_no = p_ptno LIMIT 1), ' ')
$$;
