-- CHK_PATVISITSTATUS(doctor, patient, visit serial, mode, hospital): whether the patient has
-- visited the doctor at the hospital before (a VISITDETL row not cancelled, other than the given
-- visit serial). Mode 1 answers 'Y' for a patient seen before (VisitDAL.SaveVisit, ReferenceDAL,
-- CANewRegistrationDAL: 'Y' gives VSC_FIRST 'R'); mode 0 answers 'Y' for a first visit
-- (RegistrationDAL: anything but 'Y' gives 'R'). Otherwise 'N'.
CREATE OR REPLACE FUNCTION chk_patvisitstatus(p_docode text, p_ptno text, p_vscslno text, p_mode numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT CASE WHEN seen = (p_mode = 1) THEN 'Y' ELSE 'N' END
      FROM (SELECT EXISTS (SELECT 1 FROM visitdetl
                            WHERE do_code = p_docode AND pt_no = p_ptno
                              AND mh_code IS NOT DISTINCT FROM p_mhcode
                              AND coalesce(vsc_cancel, 'N') = 'N'
                              AND vsc_slno IS DISTINCT FROM p_vscslno) AS seen) s
$$;
