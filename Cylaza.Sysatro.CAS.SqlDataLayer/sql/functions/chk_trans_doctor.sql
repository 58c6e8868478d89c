-- CHK_TRANS_DOCTOR(visit serial): 'Y' when the visit has passed from one doctor to another, i.e.
-- VISITDETL holds it under more than one doctor, else 'N' (RegistrationDAL GetTransDoctorDetails).
CREATE OR REPLACE FUNCTION chk_trans_doctor(p_vscslno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN count(DISTINCT do_code) > 1 THEN 'Y' ELSE 'N' END FROM visitdetl WHERE vsc_slno = p_vscslno
$$;
