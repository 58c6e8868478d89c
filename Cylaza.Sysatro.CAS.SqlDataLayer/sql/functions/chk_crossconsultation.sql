-- CHK_CROSSCONSULTATION(visit serial): 'Y' when a cross consultation to another doctor
-- (CROSSCONSULTATION, not cancelled) was raised from the visit, else 'N' (RegistrationDAL
-- GetCrossConsultation).
CREATE OR REPLACE FUNCTION chk_crossconsultation(p_vscslno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM crossconsultation
                              WHERE vsc_slno = p_vscslno AND cc_cancel IS NULL) THEN 'Y' ELSE 'N' END
$$;
