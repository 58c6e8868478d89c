-- CHK_VISIT_DETL(visit serial, pt_no, doctor): how many live VISITDETL rows the visit holds for the
-- patient with the doctor, 0 when there is none to delete (RegistrationDAL
-- GetVisitDetailsForDeletion).
CREATE OR REPLACE FUNCTION chk_visit_detl(p_vscslno text, p_ptno text, p_docode text) RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT count(*)::numeric FROM visitdetl
     WHERE vsc_slno = p_vscslno AND pt_no = p_ptno AND do_code = p_docode AND coalesce(vsc_cancel, 'N') = 'N'
$$;
