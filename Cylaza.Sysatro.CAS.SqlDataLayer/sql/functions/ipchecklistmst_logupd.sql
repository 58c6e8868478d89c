-- IPCHECKLISTMST_LOGUPD(checklist serial): DynDAL SaveDynamicFormOra / SaveDynamicForm1OLD, after a
-- dynamic checklist form is saved. Keeps a save point of the form, as SaveDynamicForm1 writes one
-- itself: the IPCHECKLISTMST row and its IPCHECKLISTDET rows are copied to IPCHECKLISTMST_LOG and
-- IPCHECKLISTDET_LOG under the form's next LOG_SLNO, status 'N' for the form's first save point and
-- 'E' (edited) after it (DynDAL GetIpCheckListLogSavePoints / LoadFormFromIpCheckListLog read them).
CREATE OR REPLACE PROCEDURE ipchecklistmst_logupd(p_slno numeric)
LANGUAGE plpgsql AS $$
DECLARE
    v_log numeric;
    v_now timestamp := localtimestamp(0);
BEGIN
    SELECT coalesce(max(log_slno), 0) + 1 INTO v_log FROM ipchecklistmst_log WHERE icn_slno = p_slno;
    INSERT INTO ipchecklistmst_log (log_slno, ck_code, icc_uscode, icd_entdate, icn_slno, ip_no, pt_no, vsc_slno, icd_logdate, log_status)
    SELECT v_log, ck_code, icc_uscode, icd_entdate, icn_slno, ip_no, pt_no, vsc_slno, v_now, CASE WHEN v_log = 1 THEN 'N' ELSE 'E' END
      FROM ipchecklistmst WHERE icn_slno = p_slno;
    INSERT INTO ipchecklistdet_log (log_slno, cd_code, icc_value, icn_slno, ckd_desc, ckd_control_type, ckd_values, ckd_other,
                                    ckd_othercaption, ckd_othervalue, ckd_logdate, ckd_logstatus)
    SELECT v_log, cd_code, icc_value, icn_slno, ckd_desc, ckd_control_type, ckd_values, ckd_other,
           ckd_othercaption, ckd_othervalue, v_now, CASE WHEN v_log = 1 THEN 'N' ELSE 'E' END
      FROM ipchecklistdet WHERE icn_slno = p_slno;
END $$;
