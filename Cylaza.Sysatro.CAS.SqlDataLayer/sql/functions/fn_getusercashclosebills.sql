-- FN_GETUSERCASHCLOSEBILLS(hospital, user, from, to): what one user took in and paid out at a
-- hospital between two times, one row per transaction type, as CashCloseDAL.Save (CASHCLOSEDETL)
-- and CollectionDAL (DAILYUSERCOLLECTIONDETL) store it: bltype, the first and last serial
-- (StartBill, EndBill: the range the modules' "already cash-closed?" checks test a serial
-- against, under these same type names), BillCount and the amounts by mode (Cash, Card,
-- Cheque, Credit, Bank). Cancelled rows (x_CANCEL other than NULL/'N') are left out; a cheque
-- amount whose bank transaction type is 'B' counts as Bank, as in BillingDAL's mode-wise
-- totals; credit is the credit part of credit bills; refunds and returns are paid out, so
-- their amounts are negative.
CREATE OR REPLACE FUNCTION fn_getusercashclosebills(p_mhcode text, p_uscode text, p_from timestamp, p_to timestamp)
RETURNS TABLE (bltype text, startbill text, endbill text, billcount numeric,
               cash numeric, card numeric, cheque numeric, credit numeric, bank numeric)
LANGUAGE sql AS $$
    SELECT * FROM (
    SELECT 'Billing'::text, min(bmc_slno), max(bmc_slno), count(*)::numeric,
           sum(coalesce(bmn_cash, 0)), sum(coalesce(bmn_card, 0)),
           sum(CASE WHEN bmc_banktranstype = 'B' THEN 0 ELSE coalesce(bmn_cheque, 0) END),
           sum(CASE WHEN bmc_cacr = 'R' THEN coalesce(bmn_credit, 0) ELSE 0 END),
           sum(CASE WHEN bmc_banktranstype = 'B' THEN coalesce(bmn_cheque, 0) ELSE 0 END)
      FROM billmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND bmd_date BETWEEN p_from AND p_to AND coalesce(bmc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'Billing Refund', min(rfc_slno), max(rfc_slno), count(*),
           -sum(coalesce(rfn_cash, 0)), -sum(coalesce(rfn_card, 0)),
           -sum(CASE WHEN rfc_banktranstype = 'B' THEN 0 ELSE coalesce(rfn_cheque, 0) END), 0,
           -sum(CASE WHEN rfc_banktranstype = 'B' THEN coalesce(rfn_cheque, 0) ELSE 0 END)
      FROM refundbillmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND rfd_date BETWEEN p_from AND p_to AND coalesce(rfc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'OP Billing', min(rpc_slno), max(rpc_slno), count(*),
           sum(coalesce(rpn_cash, 0)), sum(coalesce(rpn_card, 0)),
           sum(CASE WHEN rpc_banktranstype = 'B' THEN 0 ELSE coalesce(rpn_cheque, 0) END),
           sum(CASE WHEN rpc_cacr = 'R' THEN coalesce(rpn_credit, 0) ELSE 0 END),
           sum(CASE WHEN rpc_banktranstype = 'B' THEN coalesce(rpn_cheque, 0) ELSE 0 END)
      FROM receiptmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND rpd_date BETWEEN p_from AND p_to AND coalesce(rpc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'OpRecRefund', min(rfc_slno), max(rfc_slno), count(*),
           -sum(coalesce(rfn_cash, 0)), -sum(coalesce(rfn_card, 0)),
           -sum(CASE WHEN rfc_banktranstype = 'B' THEN 0 ELSE coalesce(rfn_cheque, 0) END), 0,
           -sum(CASE WHEN rfc_banktranstype = 'B' THEN coalesce(rfn_cheque, 0) ELSE 0 END)
      FROM refundreceiptmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND rfd_date BETWEEN p_from AND p_to AND coalesce(rfc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'Consolidate OP Billing', min(opc_slno), max(opc_slno), count(*),
           sum(coalesce(opn_cash, 0)), sum(coalesce(opn_card, 0)),
           sum(CASE WHEN opc_banktranstype = 'B' THEN 0 ELSE coalesce(opn_cheque, 0) END),
           sum(CASE WHEN opc_cacr = 'R' THEN coalesce(opn_credit, 0) ELSE 0 END),
           sum(CASE WHEN opc_banktranstype = 'B' THEN coalesce(opn_cheque, 0) ELSE 0 END)
      FROM opbillmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND opd_date BETWEEN p_from AND p_to AND coalesce(opn_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'OP Advance', min(ar_slno), max(ar_slno), count(*),
           sum(coalesce(arn_cash, 0)), sum(coalesce(arn_card, 0)),
           sum(CASE WHEN opc_banktranstype = 'B' THEN 0 ELSE coalesce(arn_cheque, 0) END), 0,
           sum(CASE WHEN opc_banktranstype = 'B' THEN coalesce(arn_cheque, 0) ELSE 0 END)
      FROM opadvance
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND ard_date BETWEEN p_from AND p_to AND coalesce(arc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'IP Advance', min(ar_slno), max(ar_slno), count(*),
           sum(coalesce(arn_cash, 0)), sum(coalesce(arn_card, 0)), sum(coalesce(arn_cheque, 0)), 0, 0
      FROM ipadvance
     WHERE us_code = p_uscode AND iac_mhcode = p_mhcode AND ard_date BETWEEN p_from AND p_to AND coalesce(arc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'Pharmacy Billing', min(bmc_slno), max(bmc_slno), count(*),
           sum(coalesce(bmn_cash, 0)), sum(coalesce(bmn_card, 0)),
           sum(CASE WHEN bmc_banktranstype = 'B' THEN 0 ELSE coalesce(bmn_cheque, 0) END),
           sum(CASE WHEN bmc_cacr = 'R' THEN coalesce(bmn_credit, 0) ELSE 0 END),
           sum(CASE WHEN bmc_banktranstype = 'B' THEN coalesce(bmn_cheque, 0) ELSE 0 END)
      FROM pbillmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND bmd_date BETWEEN p_from AND p_to AND coalesce(bmc_cancel, 'N') = 'N'
    UNION ALL
    SELECT 'Pharmacy Refund', min(mrc_slno), max(mrc_slno), count(*),
           -sum(coalesce(mrn_cash, 0)), -sum(coalesce(mrn_card, 0)),
           -sum(CASE WHEN mrc_banktranstype = 'B' THEN 0 ELSE coalesce(mrn_cheque, 0) END), 0,
           -sum(CASE WHEN mrc_banktranstype = 'B' THEN coalesce(mrn_cheque, 0) ELSE 0 END)
      FROM mretmast
     WHERE us_code = p_uscode AND mh_code = p_mhcode AND mrd_date BETWEEN p_from AND p_to AND coalesce(mrc_cancel, 'N') = 'N'
    ) t (bltype, startbill, endbill, billcount, cash, card, cheque, credit, bank)
    WHERE billcount > 0;
$$;
