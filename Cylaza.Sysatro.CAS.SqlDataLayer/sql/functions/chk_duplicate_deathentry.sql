-- CHK_DUPLICATE_DEATHENTRY(pt_no): 'Y' when the patient's death is already registered (a
-- DEATHREGMAST row), else 'N' (IPAdmissionDAL ChkDeathEntryDuplication, PatientDAL
-- CheckIfPatientDead: anything but 'N' is dead).
CREATE OR REPLACE FUNCTION chk_duplicate_deathentry(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM deathregmast WHERE pt_no = p_ptno) THEN 'Y' ELSE 'N' END
$$;
