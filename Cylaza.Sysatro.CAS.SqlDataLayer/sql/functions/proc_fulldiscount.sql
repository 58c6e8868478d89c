-- PROC_FULLDISCOUNT(kind, admission, patient, insurance serial, hospital, percent): IpDischargeBillDAL
-- ApplyFullDiscount (IpDischargeBillBLL), a discount of the percent (100 by default) on every charge
-- of one kind of the admission not yet in a discharge bill (the kinds its APPLOG entry names):
-- 'BIL' lab and general bill lines (and their bills' discount and net), 'PBL' pharmacy bill lines
-- (likewise), 'ROM' room rent, 'SUR' surgery (operation, theatre and anaesthesia heads, team and
-- other charges), 'VST' visits, 'SVR' services.
CREATE OR REPLACE PROCEDURE proc_fulldiscount(p_trans text, p_ipno text, p_ptno text, p_insslno text, p_mhcode text, p_disper numeric)
LANGUAGE plpgsql AS $$
DECLARE
    v_per numeric := coalesce(p_disper, 100);
BEGIN
    IF p_trans = 'BIL' THEN
        UPDATE billdetl SET bmn_disper = v_per, bmn_disamt = round(coalesce(pdn_rate, 0) * coalesce(pdn_qty, 1) * v_per / 100, 2),
                            bmn_netamt = coalesce(pdn_rate, 0) * coalesce(pdn_qty, 1) - round(coalesce(pdn_rate, 0) * coalesce(pdn_qty, 1) * v_per / 100, 2)
         WHERE bmc_slno IN (SELECT bmc_slno FROM billmast WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(bmc_cancel, 'N') = 'N');
        UPDATE billmast m SET bmn_disamt = d.disamt, bmn_netamt = coalesce(m.bmn_groamt, 0) - d.disamt
          FROM (SELECT bmc_slno, sum(bmn_disamt) disamt FROM billdetl GROUP BY bmc_slno) d
         WHERE d.bmc_slno = m.bmc_slno AND m.ip_no = p_ipno AND m.dmc_slno IS NULL AND coalesce(m.bmc_cancel, 'N') = 'N';
    ELSIF p_trans = 'PBL' THEN
        UPDATE pbilldetl SET bmn_disper = v_per, bmn_disamt = round(coalesce(bdn_amount, 0) * v_per / 100, 2)
         WHERE bmc_slno IN (SELECT bmc_slno FROM pbillmast WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(bmc_cancel, 'N') = 'N');
        UPDATE pbillmast m SET bmn_disamt = d.disamt, bmn_netamt = coalesce(m.bmn_gramt, 0) - d.disamt
          FROM (SELECT bmc_slno, sum(bmn_disamt) disamt FROM pbilldetl GROUP BY bmc_slno) d
         WHERE d.bmc_slno = m.bmc_slno AND m.ip_no = p_ipno AND m.dmc_slno IS NULL AND coalesce(m.bmc_cancel, 'N') = 'N';
    ELSIF p_trans = 'ROM' THEN
        UPDATE rmrentdetl SET rdn_discountper = v_per WHERE ip_no = p_ipno AND dmc_slno IS NULL;
    ELSIF p_trans = 'SUR' THEN
        UPDATE patsurgery SET srn_operdisper = v_per, srn_operdis = round(coalesce(srn_operation, 0) * v_per / 100, 2),
                              srn_theardisper = v_per, srn_theardis = round(coalesce(srn_theater, 0) * v_per / 100, 2),
                              srn_antdisper = v_per, srn_antdis = round(coalesce(srn_antest, 0) * v_per / 100, 2)
         WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(src_cancel, 'N') = 'N';
        UPDATE patsurdetl SET srn_discount = round(coalesce(srn_amount, 0) * v_per / 100, 2)
         WHERE sr_slno IN (SELECT sr_slno FROM patsurgery WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(src_cancel, 'N') = 'N');
        UPDATE patsurother SET srn_discount = round(coalesce(srn_rate, 0) * coalesce(srn_qty, 1) * v_per / 100, 2),
                               pdn_amount = coalesce(srn_rate, 0) * coalesce(srn_qty, 1) - round(coalesce(srn_rate, 0) * coalesce(srn_qty, 1) * v_per / 100, 2)
         WHERE sr_slno IN (SELECT sr_slno FROM patsurgery WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(src_cancel, 'N') = 'N');
    ELSIF p_trans = 'VST' THEN
        UPDATE patvisit SET vsn_disper = v_per, vsn_disamt = round(coalesce(vsn_rate, 0) * v_per / 100, 2)
         WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(vsc_cancel, 'N') = 'N';
    ELSIF p_trans = 'SVR' THEN
        UPDATE patservice SET svn_disper = v_per, svn_disamt = round(coalesce(svn_rate, 0) * coalesce(svn_qty, 1) * v_per / 100, 2)
         WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(svc_cancel, 'N') = 'N';
    END IF;
END $$;
