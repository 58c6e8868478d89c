-- CHK_CON_TYPE(pt_no, doctor, consultation type, hospital): 'Y' when the doctor has already seen
-- the patient at the hospital in an inpatient visit (PATVISIT, not cancelled) of that
-- consultation type (VISITYPE.VSC_CONSULT, kept in PATVISIT.VSC_CONSULT), so that this one is a
-- repeat; else 'N' (InPatientVisitDAL GetConType).
CREATE OR REPLACE FUNCTION chk_con_type(p_ptno text, p_docode text, p_contype text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM patvisit
                              WHERE pt_no = p_ptno AND do_code = p_docode AND vsc_consult = p_contype
                                AND ivc_mhcode IS NOT DISTINCT FROM p_mhcode AND vsc_cancel IS NULL) THEN 'Y' ELSE 'N' END
$$;
