-- PROC_QUICKRESULTGENERATION(patient, test, result, user, outlet, counter, remarks, hospital,
-- admission, unit, cancelled flag, auto-verified flag[, visit]): InPatientDAL.SaveQuickResult
-- (InPatientBLL), a bedside quick result. Bills the test to the patient (BILLMAST and BILLDETL at
-- the test's rate, GEN_BMCSLNO/GEN_BILLNO numbers; an admission's bill on credit), writes its
-- result (TESTRESULT: entered, checked when auto-verified, the unit, the normal range by
-- PROC_NORMVALUEUPD) and the QUICKRESULTS row that InPatientDAL.LoadQuickProcedureList lists
-- (hospital || yy || a 6-digit running number).
CREATE OR REPLACE PROCEDURE proc_quickresultgeneration(p_ptno text, p_pdcode text, p_result text, p_uscode text, p_oucode text,
    p_cncode text, p_remarks text, p_mhcode text, p_ipno text, p_unit text, p_cancel text, p_verified text, p_vscslno text)
LANGUAGE plpgsql AS $$
DECLARE
    v_now timestamp := localtimestamp(0);
    v_ip text := CASE WHEN p_ipno IS NULL THEN 'O' ELSE 'I' END;
    v_cacr text := CASE WHEN p_ipno IS NULL THEN 'C' ELSE 'R' END;
    v_slno text := gen_bmcslno(extract(year FROM localtimestamp), p_mhcode);
    v_billno text := gen_billno(p_oucode, v_cacr, 'Y', v_ip, NULL);
    v_rate numeric;
BEGIN
    SELECT coalesce(pdn_rate, 0) INTO v_rate FROM prodescription WHERE pd_code = p_pdcode;
    INSERT INTO billmast (bmc_slno, bm_no, bmd_date, pt_no, ip_no, vsc_slno, hoc_ptname, ptc_sex, ptn_yearage, ptn_monthage, ptn_dayage,
                          ou_code, cn_code, mh_code, us_code, bmc_cacr, bmc_ipop, bmn_groamt, bmn_netamt)
    SELECT v_slno, v_billno, v_now, p_ptno, p_ipno, p_vscslno, p.ptc_ptname, p.ptc_sex, p.ptn_yearage, p.ptn_monthage, p.ptn_dayage,
           p_oucode, p_cncode, p_mhcode, p_uscode, v_cacr, v_ip, coalesce(v_rate, 0), coalesce(v_rate, 0)
      FROM (SELECT 1) one LEFT JOIN patient p ON p.pt_no = p_ptno;
    INSERT INTO billdetl (bmc_slno, bm_no, bmc_cnt, bmd_date, pd_code, pdn_qty, pdn_rate, bmn_netamt, bmc_cacr, bmc_ipno, mh_code, ou_code, us_code)
    VALUES (v_slno, v_billno, '001', v_now, p_pdcode, 1, coalesce(v_rate, 0), coalesce(v_rate, 0), v_cacr, p_ipno, p_mhcode, p_oucode, p_uscode);
    INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, ip_no, tsc_result, tsn_result, tsc_units, testremarks,
                            tsc_entered, tsd_entdate, tsc_checked, tsc_chekuscode, tsd_checkdate, tsc_mhcode)
    VALUES (v_slno, '001', p_pdcode, p_pdcode, p_ptno, p_ipno, p_result,
            CASE WHEN p_result ~ '^\s*-?[0-9]+(\.[0-9]+)?\s*$' THEN p_result::numeric END, p_unit, p_remarks,
            'Y', v_now, coalesce(p_verified, 'N'), CASE WHEN p_verified = 'Y' THEN p_uscode END, CASE WHEN p_verified = 'Y' THEN v_now END, p_mhcode);
    CALL proc_normvalueupd(v_slno, p_pdcode, p_pdcode, '001');
    INSERT INTO quickresults (qrc_slno, bmc_slno, pd_code, pt_no, ip_no, mh_code, quc_result, qrc_remark, qrc_cancel, qrd_date)
    VALUES (next_serial('quickresults', 'qrc_slno', coalesce(p_mhcode, '') || to_char(v_now, 'YY')), v_slno, p_pdcode, p_ptno, p_ipno,
            p_mhcode, p_result, p_remarks, p_cancel, v_now);
END $$;

CREATE OR REPLACE PROCEDURE proc_quickresultgeneration(p_ptno text, p_pdcode text, p_result text, p_uscode text, p_oucode text,
    p_cncode text, p_remarks text, p_mhcode text, p_ipno text, p_unit text, p_cancel text, p_verified text)
LANGUAGE sql AS $$
    CALL proc_quickresultgeneration(p_ptno, p_pdcode, p_result, p_uscode, p_oucode, p_cncode, p_remarks, p_mhcode, p_ipno, p_unit, p_cancel, p_verified, NULL);
$$;
