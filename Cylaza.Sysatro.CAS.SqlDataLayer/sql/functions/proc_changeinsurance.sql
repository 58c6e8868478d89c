-- PROC_CHANGEINSURANCE(visit, patient, doctor, hospital, scheme, insurance serial): OPBillDAL
-- ChangeInsurance and ReloadInsurance (OPBillBLL), an out-patient visit's insurance changed or
-- reloaded. The visit (VISITKEY.VSC_SLNO, VISITMAST.VSC_SLNOUNIQ) and the doctor's VISITDETL row take
-- the insurance and scheme, or lose both when either is missing, as ChangeInsurance writes them; the
-- visit's service requests not yet billed take the insurance; the policy's recalculation flag
-- (PATINSURANCE.PTC_RECALCREQUIRED, OPBillDAL.GetRecalcFlagForInsurance) is cleared, the visit now
-- being priced on it.
CREATE OR REPLACE PROCEDURE proc_changeinsurance(p_vscslno text, p_ptno text, p_docode text, p_mhcode text, p_sccode text, p_insslno text)
LANGUAGE plpgsql AS $$
DECLARE
    v_ins text := CASE WHEN p_sccode IS NOT NULL THEN p_insslno END;
    v_sc text := CASE WHEN p_insslno IS NOT NULL THEN p_sccode END;
BEGIN
    UPDATE visitkey SET ins_slno = v_ins, sc_code = v_sc WHERE vsc_slno = p_vscslno;
    UPDATE visitmast SET ins_slno = v_ins, sc_code = v_sc WHERE vsc_slnouniq = p_vscslno;
    UPDATE visitdetl SET sc_code = v_sc WHERE vsc_slno = p_vscslno AND do_code = p_docode AND pt_no = p_ptno;
    UPDATE patprocdreqmst SET ins_slno = v_ins
     WHERE visit_slno = p_vscslno AND pt_no = p_ptno AND bmc_slno IS NULL AND coalesce(prc_cancel, 'N') = 'N';
    UPDATE patinsurance SET ptc_recalcrequired = 'N' WHERE ins_slno = v_ins;
END $$;
