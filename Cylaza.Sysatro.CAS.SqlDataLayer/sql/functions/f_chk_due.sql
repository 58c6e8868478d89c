-- F_CHK_DUE: what a patient still owes at a hospital (BillingDAL/RegistrationDAL/CANewRegistrationDAL
-- CheckPharmacyDuePatient, OPBillDAL GetDueAmount/GetRefundDueAmount, IPAdmissionDAL getdueamt,
-- MRDPatientLinkingDAL Save), given the patient number and the hospital: the sum of the
-- outstanding amounts of the patient's bills that OPBillDAL.GetDueAmountDetails lists for the same
-- two values (credit bills of 'H' customers, cash inpatient bills with a patient payable), 0 if none.
CREATE OR REPLACE FUNCTION f_chk_due(p_ptno text, p_mhcode text)
RETURNS numeric LANGUAGE plpgsql AS $$
DECLARE
    v_due numeric;
BEGIN
    SELECT coalesce(sum(outstanding), 0) INTO v_due FROM (
        SELECT sum(credit - (received + refunded)) outstanding FROM (
            SELECT 'OPC' module, o.op_no, o.opd_date, c.cuc_name, sum(coalesce(o.opn_credit, 0)) credit, sum(coalesce(o.opn_crrecvd, 0)) received, 0 refunded
              FROM opbillmast o, customer c
             WHERE o.cu_code = c.cu_code AND o.opc_cacr = 'R' AND coalesce(o.opn_cancel, 'N') = 'N' AND o.pt_no = p_ptno AND o.mh_code = p_mhcode AND c.cuc_insurance = 'H'
             GROUP BY o.op_no, o.opd_date, c.cuc_name
            UNION ALL
            SELECT 'OPC', o.op_no, o.opd_date, c.cuc_name, 0, 0, sum(coalesce(r.ron_credit, 0) + coalesce(r.ron_cash, 0) + coalesce(r.ron_cheque, 0) + coalesce(r.ron_card, 0))
              FROM opbillrefundmast r, opbillmast o, customer c
             WHERE r.opc_slno = o.opc_slno AND o.cu_code = c.cu_code AND r.roc_cancel IS NULL AND coalesce(o.opn_cancel, 'N') = 'N' AND o.pt_no = p_ptno
               AND o.mh_code = p_mhcode AND r.mh_code = p_mhcode AND c.cuc_insurance = 'H'
             GROUP BY o.op_no, o.opd_date, c.cuc_name
            UNION ALL
            SELECT 'RPC', r.rp_no, r.rpd_date, c.cuc_name, sum(coalesce(r.rpn_netamt, 0)), sum(coalesce(r.rpn_outcoll, 0)), sum(coalesce(r.rpn_refund, 0))
              FROM receiptmast r, customer c
             WHERE r.cu_code = c.cu_code AND c.cuc_insurance = 'H' AND coalesce(r.rpc_cancel, 'N') = 'N' AND r.rpc_cacr = 'R' AND r.mh_code = p_mhcode AND r.pt_no = p_ptno
             GROUP BY r.rp_no, r.rpd_date, c.cuc_name
            UNION ALL
            SELECT 'BL', b.bm_no, b.bmd_date, c.cuc_name, sum(coalesce(b.rpn_ptpayable, 0) + coalesce(b.bmn_credit, 0)), sum(coalesce(b.bmn_outcoll, 0)), 0
              FROM billmast b, customer c
             WHERE b.cu_code = c.cu_code AND c.cuc_insurance = 'H' AND coalesce(b.bmc_cancel, 'N') = 'N' AND b.bmc_cacr = 'R' AND b.mh_code = p_mhcode AND b.pt_no = p_ptno
             GROUP BY b.bm_no, b.bmd_date, c.cuc_name
            UNION ALL
            SELECT 'PH', p.bm_no, p.bmd_date, c.cuc_name,
                   sum(coalesce(p.rpn_ptpayable, 0) + coalesce(p.bmn_credit, 0) + coalesce(p.bmn_saletaxcr, 0) + coalesce(p.bmn_cesscr, 0)),
                   sum(coalesce(p.bmn_saletaxcrcoll, 0) + coalesce(p.bmn_cesscrcoll, 0) + coalesce(p.bmn_outcoll, 0)),
                   sum(coalesce((SELECT sum(coalesce(m.mrn_amount, 0) + coalesce(m.mrn_saletax, 0) + coalesce(m.mrn_cess, 0) - coalesce(m.mrn_disamt, 0))
                                   FROM mretdetl m WHERE m.bmc_slno = p.bmc_slno AND m.mrc_cancel = 'N' AND m.mrc_cacr = 'R'), 0))
              FROM pbillmast p, customer c
             WHERE p.cu_code = c.cu_code AND c.cuc_insurance = 'H' AND coalesce(p.bmc_cancel, 'N') = 'N' AND p.bmc_cacr = 'R' AND p.mh_code = p_mhcode AND p.pt_no = p_ptno
             GROUP BY p.bm_no, p.bmd_date, c.cuc_name
            UNION ALL
            SELECT 'CAN', k.cm_no, k.cmd_date, c.cuc_name, sum(coalesce(k.cmn_netamt, 0)), sum(coalesce(k.cmn_outcoll, 0)), 0
              FROM canbillmast k, customer c
             WHERE k.cu_code = c.cu_code AND c.cuc_insurance = 'H' AND coalesce(k.cmc_cancel, 'N') = 'N' AND k.cmc_cacr = 'R' AND k.cmc_mhcode = p_mhcode AND k.pt_no = p_ptno
             GROUP BY k.cm_no, k.cmd_date, c.cuc_name
            UNION ALL
            SELECT 'IPR', d.dm_no, d.dmd_date, c.cuc_name, sum(coalesce(d.dmn_finalcredit, 0) + coalesce(d.dmn_finalptpayable, 0)),
                   sum(coalesce(d.dmn_crrecvd, 0) + coalesce(d.dmn_chrecvd, 0) + coalesce(d.dmn_servicetaxcoll, 0) + coalesce(d.dmn_edcesstaxcoll, 0)
                       + coalesce(d.dmn_shedcesstaxcoll, 0) + coalesce(d.dmn_salestaxcrcoll, 0) + coalesce(d.dmn_cesscrcoll, 0)), 0
              FROM disbillmast d, customer c
             WHERE d.cu_code = c.cu_code AND c.cuc_insurance = 'H' AND (d.dmn_finalcredit > 0 OR d.dmn_finalptpayable > 0)
               AND coalesce(d.dmc_cancel, 'N') = 'N' AND d.pt_no = p_ptno AND d.mh_code = p_mhcode AND d.dmc_cacr = 'R'
             GROUP BY d.dm_no, d.dmd_date, c.cuc_name
            UNION ALL
            SELECT 'IPC', d.dm_no, d.dmd_date, NULL, sum(coalesce(d.dmn_finalptpayable, 0)),
                   sum(coalesce(d.dmn_chrecvd, 0) + coalesce(d.dmn_salestaxchcoll, 0) + coalesce(d.dmn_cesschcoll, 0)), 0
              FROM disbillmast d
             WHERE coalesce(d.dmc_cancel, 'N') = 'N' AND d.dmn_finalptpayable > 0 AND d.pt_no = p_ptno AND d.mh_code = p_mhcode AND d.dmc_cacr = 'C'
             GROUP BY d.dm_no, d.dmd_date
        ) bills
        GROUP BY op_no, opd_date, cuc_name, module
        HAVING sum(coalesce(received, 0) + coalesce(refunded, 0)) <> sum(coalesce(credit, 0))
    ) dues;
    RETURN v_due;
END $$;
