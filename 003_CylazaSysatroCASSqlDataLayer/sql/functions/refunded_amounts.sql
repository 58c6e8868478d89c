-- Refunded, settled and paid amounts the code reads and never moves (the Oracle side kept them as the
-- documents that refer to them were written): each moves when its document is written, back when the
-- document is cancelled (its flag set) or deleted.
--   OPADVANCE.ARN_REFUND: REFUNDOPADVANCE.RFN_AMT by AR_SLNO, unless RFC_CANCEL is 'Y': OpRefundDAL.2
--     SaveRefundEntry (OPRefundBLL; mode "C" cancels)
--   OPADVANCE.ARD_SETTLED: OPBILLADV.OAC_AMOUNT by AR_SLNO while OAC_CANCEL is 'N', written by OPBillDAL.34
--     SaveOPBill ('OPR') / SaveOPConsoleBill ('OPC'), RegistrationDAL.44 SaveRegistrationVisit (RegistrationBLL
--     SaveRevisit), BillingDAL.33 SaveBilling ('BIL'), PharmacyDAL.31 SaveBilling ('PBL'), IpDischargeBillDAL.28
--     Save_Disbill / .18 UpdateDischargeBill and BedshiftListDAL.2 SaveDisbillPayeeAlloc ('IPC'); released by
--     OAC_CANCEL 'Y' (OPBillDAL.34 mode "C", OPBillDAL.9 DeleteOPConsoleBill, RegistrationDAL.8
--     DeletePatientDetails, BillingDAL.13 Bl_BillCancel, PharmacyDAL.6 PB_BillCancel, IpDischargeBillDAL.11
--     Bl_BillCancel) or by deleting the link (OPBillDAL.34 mode "E", IpDischargeBillDAL.18, BedshiftListDAL
--     DeleteDisbillPayeeAlloc). An edit of the advance (OPAdvanceDAL.2 SaveAdvanceEntry mode "E") keeps
--     ARN_REFUND and ARD_SETTLED as they are.
--   IPADVANCE.DMC_SLNO: the discharge bill (OPC_SLNO) of a standing OPBILLADV 'IPC' link to the advance,
--     cleared when the link is cancelled or deleted (the same callers)
--   IPADVANCE.ARN_REFUND: the advance's refunds, IPRECEIPT rows with DMC_TYPE 'A' and DMC_SLNO = AR_SLNO
--     (IRN_BALANCE + IRN_REFCHEQ + IRN_REFCARD) while IRC_CANCEL is not set: ReceiptEntryDAL.2 SaveIpReceipt;
--     cancelled (IRC_CANCEL 'C') by ReceiptEntryDAL deleteIPreceipt, IPAdmissionDAL.18 deletedis
--   RECEIPTDETL.RPN_REFUND (and RPN_OPREFUND): REFUNDRECEIPTDETL.RPN_NETAMT by RPC_SLNO + RPC_CNT;
--   RECEIPTMAST.RPN_REFUND (and RPN_REFUNDOP): REFUNDRECEIPTMAST.RFN_NETAMT by RPC_SLNO; the OP-refund columns
--     for a refund with RFC_CACR 'O'; unless RFC_CANCEL is 'C': BillRefundDAL SaveRecieptBillRefund (mode "D"
--     cancels), CAProcedureRefundDAL SaveProcedureBillRefund (CA_RefundBillCancel cancels),
--     OPConsolidateRefundDAL (cancels)
--   BILLDETL.BDN_REFUNDOP / BILLMAST.BMN_REFUNDOP: REFUNDBILLDETL.RFN_NETAMT by BMC_SLNO + BMC_CNT + PD_CODE
--     (the bill by BMC_SLNO) for a refund with RFC_CACR 'O', unless RFC_CANCEL is 'C': BillingDAL.33
--     SaveRefundEntry (BillingBLL/OPBillBLL; mode "D" cancels), which moves BDN_REFUND/BMN_REFUND itself
--   PAYMENTREQUEST.PRN_PAIDAMOUNT: ONLINEPAYMENTS.OPN_AMOUNT of the payment the request links by OPC_KEY,
--     once it is paid (OPC_PAYMENTSTATUS 'S'): OnlinePaymentDAL SavePayment, UpdatePaymentStatus

-- A refund of an OP advance.
CREATE OR REPLACE FUNCTION refundopadvance_refunded() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND coalesce(OLD.rfc_cancel, 'N') <> 'Y' THEN
        UPDATE opadvance SET arn_refund = coalesce(arn_refund, 0) - coalesce(OLD.rfn_amt, 0) WHERE ar_slno = OLD.ar_slno;
    END IF;
    IF TG_OP <> 'DELETE' AND coalesce(NEW.rfc_cancel, 'N') <> 'Y' THEN
        UPDATE opadvance SET arn_refund = coalesce(arn_refund, 0) + coalesce(NEW.rfn_amt, 0) WHERE ar_slno = NEW.ar_slno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER refundopadvance_refunded AFTER INSERT OR DELETE OR UPDATE OF rfc_cancel, rfn_amt, ar_slno ON refundopadvance
    FOR EACH ROW EXECUTE FUNCTION refundopadvance_refunded();

-- An advance used by a bill: settled on an OP advance, and an IP advance taken by a discharge bill ('IPC').
CREATE OR REPLACE FUNCTION opbilladv_settled() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND coalesce(OLD.oac_cancel, 'N') = 'N' THEN
        UPDATE opadvance SET ard_settled = coalesce(ard_settled, 0) - coalesce(OLD.oac_amount, 0) WHERE ar_slno = OLD.ar_slno;
        IF OLD.oac_module = 'IPC' THEN
            UPDATE ipadvance SET dmc_slno = NULL WHERE ar_slno = OLD.ar_slno AND dmc_slno = OLD.opc_slno;
        END IF;
    END IF;
    IF TG_OP <> 'DELETE' AND coalesce(NEW.oac_cancel, 'N') = 'N' THEN
        UPDATE opadvance SET ard_settled = coalesce(ard_settled, 0) + coalesce(NEW.oac_amount, 0) WHERE ar_slno = NEW.ar_slno;
        IF NEW.oac_module = 'IPC' THEN
            UPDATE ipadvance SET dmc_slno = NEW.opc_slno WHERE ar_slno = NEW.ar_slno;
        END IF;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER opbilladv_settled AFTER INSERT OR DELETE OR UPDATE OF oac_cancel, oac_amount, ar_slno, opc_slno, oac_module ON opbilladv
    FOR EACH ROW EXECUTE FUNCTION opbilladv_settled();

-- The page's edit of an OP advance writes back the refunded and settled amounts it read: the kept ones stay
-- (the moves above, made from their triggers, go through).
CREATE OR REPLACE FUNCTION opadvance_amounts_kept() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF pg_trigger_depth() = 1 THEN
        NEW.arn_refund := OLD.arn_refund;
        NEW.ard_settled := OLD.ard_settled;
    END IF;
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER opadvance_amounts_kept BEFORE UPDATE OF arn_refund, ard_settled ON opadvance
    FOR EACH ROW EXECUTE FUNCTION opadvance_amounts_kept();

-- A refund of an IP advance.
CREATE OR REPLACE FUNCTION ipreceipt_advance_refunded() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND OLD.dmc_type = 'A' AND coalesce(OLD.irc_cancel, 'N') = 'N' THEN
        UPDATE ipadvance SET arn_refund = coalesce(arn_refund, 0)
                 - (coalesce(OLD.irn_balance, 0) + coalesce(OLD.irn_refcheq, 0) + coalesce(OLD.irn_refcard, 0))
         WHERE ar_slno = OLD.dmc_slno;
    END IF;
    IF TG_OP <> 'DELETE' AND NEW.dmc_type = 'A' AND coalesce(NEW.irc_cancel, 'N') = 'N' THEN
        UPDATE ipadvance SET arn_refund = coalesce(arn_refund, 0)
                 + (coalesce(NEW.irn_balance, 0) + coalesce(NEW.irn_refcheq, 0) + coalesce(NEW.irn_refcard, 0))
         WHERE ar_slno = NEW.dmc_slno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER ipreceipt_advance_refunded AFTER INSERT OR DELETE
    OR UPDATE OF irc_cancel, dmc_type, dmc_slno, irn_balance, irn_refcheq, irn_refcard ON ipreceipt
    FOR EACH ROW EXECUTE FUNCTION ipreceipt_advance_refunded();

-- A refund of an OP receipt: the receipt's lines and the receipt, the OP-refund columns for RFC_CACR 'O'.
CREATE OR REPLACE FUNCTION refundreceiptdetl_refunded() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_cacr text;
BEGIN
    IF TG_OP <> 'INSERT' AND coalesce(OLD.rfc_cancel, 'N') <> 'C' THEN
        SELECT rfc_cacr INTO v_cacr FROM refundreceiptmast WHERE rfc_slno = OLD.rfc_slno;
        UPDATE receiptdetl SET rpn_refund = coalesce(rpn_refund, 0) - coalesce(OLD.rpn_netamt, 0),
                               rpn_oprefund = CASE WHEN v_cacr = 'O' THEN coalesce(rpn_oprefund, 0) - coalesce(OLD.rpn_netamt, 0) ELSE rpn_oprefund END
         WHERE rpc_slno = OLD.rpc_slno AND rpc_cnt = OLD.rpc_cnt;
    END IF;
    IF TG_OP <> 'DELETE' AND coalesce(NEW.rfc_cancel, 'N') <> 'C' THEN
        SELECT rfc_cacr INTO v_cacr FROM refundreceiptmast WHERE rfc_slno = NEW.rfc_slno;
        UPDATE receiptdetl SET rpn_refund = coalesce(rpn_refund, 0) + coalesce(NEW.rpn_netamt, 0),
                               rpn_oprefund = CASE WHEN v_cacr = 'O' THEN coalesce(rpn_oprefund, 0) + coalesce(NEW.rpn_netamt, 0) ELSE rpn_oprefund END
         WHERE rpc_slno = NEW.rpc_slno AND rpc_cnt = NEW.rpc_cnt;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER refundreceiptdetl_refunded AFTER INSERT OR DELETE OR UPDATE OF rfc_cancel, rpn_netamt, rpc_slno, rpc_cnt ON refundreceiptdetl
    FOR EACH ROW EXECUTE FUNCTION refundreceiptdetl_refunded();

CREATE OR REPLACE FUNCTION refundreceiptmast_refunded() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND coalesce(OLD.rfc_cancel, 'N') <> 'C' THEN
        UPDATE receiptmast SET rpn_refund = coalesce(rpn_refund, 0) - coalesce(OLD.rfn_netamt, 0),
                               rpn_refundop = CASE WHEN OLD.rfc_cacr = 'O' THEN coalesce(rpn_refundop, 0) - coalesce(OLD.rfn_netamt, 0) ELSE rpn_refundop END
         WHERE rpc_slno = OLD.rpc_slno;
    END IF;
    IF TG_OP <> 'DELETE' AND coalesce(NEW.rfc_cancel, 'N') <> 'C' THEN
        UPDATE receiptmast SET rpn_refund = coalesce(rpn_refund, 0) + coalesce(NEW.rfn_netamt, 0),
                               rpn_refundop = CASE WHEN NEW.rfc_cacr = 'O' THEN coalesce(rpn_refundop, 0) + coalesce(NEW.rfn_netamt, 0) ELSE rpn_refundop END
         WHERE rpc_slno = NEW.rpc_slno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER refundreceiptmast_refunded AFTER INSERT OR DELETE OR UPDATE OF rfc_cancel, rfn_netamt, rfc_cacr, rpc_slno ON refundreceiptmast
    FOR EACH ROW EXECUTE FUNCTION refundreceiptmast_refunded();

-- A refund of a lab bill with RFC_CACR 'O': the bill's line and the bill.
CREATE OR REPLACE FUNCTION refundbilldetl_refundedop() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND coalesce(OLD.rfc_cancel, 'N') <> 'C'
       AND EXISTS (SELECT 1 FROM refundbillmast WHERE rfc_slno = OLD.rfc_slno AND rfc_cacr = 'O') THEN
        UPDATE billdetl SET bdn_refundop = coalesce(bdn_refundop, 0) - coalesce(OLD.rfn_netamt, 0)
         WHERE bmc_slno = OLD.bmc_slno AND bmc_cnt = OLD.bmc_cnt AND pd_code = OLD.pd_code;
        UPDATE billmast SET bmn_refundop = coalesce(bmn_refundop, 0) - coalesce(OLD.rfn_netamt, 0) WHERE bmc_slno = OLD.bmc_slno;
    END IF;
    IF TG_OP <> 'DELETE' AND coalesce(NEW.rfc_cancel, 'N') <> 'C'
       AND EXISTS (SELECT 1 FROM refundbillmast WHERE rfc_slno = NEW.rfc_slno AND rfc_cacr = 'O') THEN
        UPDATE billdetl SET bdn_refundop = coalesce(bdn_refundop, 0) + coalesce(NEW.rfn_netamt, 0)
         WHERE bmc_slno = NEW.bmc_slno AND bmc_cnt = NEW.bmc_cnt AND pd_code = NEW.pd_code;
        UPDATE billmast SET bmn_refundop = coalesce(bmn_refundop, 0) + coalesce(NEW.rfn_netamt, 0) WHERE bmc_slno = NEW.bmc_slno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER refundbilldetl_refundedop AFTER INSERT OR DELETE
    OR UPDATE OF rfc_cancel, rfn_netamt, bmc_slno, bmc_cnt, pd_code ON refundbilldetl
    FOR EACH ROW EXECUTE FUNCTION refundbilldetl_refundedop();

-- An online payment, once paid, pays the request that links it.
CREATE OR REPLACE FUNCTION onlinepayments_paid() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND OLD.opc_paymentstatus = 'S' THEN
        UPDATE paymentrequest SET prn_paidamount = coalesce(prn_paidamount, 0) - coalesce(OLD.opn_amount, 0) WHERE opc_key = OLD.opc_key;
    END IF;
    IF TG_OP <> 'DELETE' AND NEW.opc_paymentstatus = 'S' THEN
        UPDATE paymentrequest SET prn_paidamount = coalesce(prn_paidamount, 0) + coalesce(NEW.opn_amount, 0) WHERE opc_key = NEW.opc_key;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER onlinepayments_paid AFTER INSERT OR DELETE OR UPDATE OF opc_paymentstatus, opn_amount, opc_key ON onlinepayments
    FOR EACH ROW EXECUTE FUNCTION onlinepayments_paid();
