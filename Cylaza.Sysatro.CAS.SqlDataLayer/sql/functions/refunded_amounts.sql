-- Refunded, settled, returned and credited amounts and quantities the code reads and never moves (the
-- Oracle side kept them as the documents that refer to them were written): each moves when its document
-- is written, back when the document is cancelled (its flag set) or deleted.
--   OPADVANCE.ARN_REFUND: REFUNDOPADVANCE.RFN_AMT by AR_SLNO, unless RFC_CANCEL is 'Y': OpRefundDAL.SaveRefundEntry
--     SaveRefundEntry (OPRefundBLL; mode "C" cancels)
--   OPADVANCE.ARD_SETTLED: OPBILLADV.OAC_AMOUNT by AR_SLNO while OAC_CANCEL is 'N', written by OPBillDAL.OPBillAndConsoleBillSave
--     SaveOPBill ('OPR') / SaveOPConsoleBill ('OPC'), RegistrationDAL.SaveVisitAndKioskRegistration SaveRegistrationVisit (RegistrationBLL
--     SaveRevisit), BillingDAL.SaveBillingAndRefund SaveBilling ('BIL'), PharmacyDAL.TokenCallAndBillingSave SaveBilling ('PBL'), IpDischargeBillDAL.SaveDischargeBill
--     Save_Disbill / .UpdateDischargeBill and BedshiftListDAL.DischargeBillPayeeAllocation SaveDisbillPayeeAlloc ('IPC'); released by
--     OAC_CANCEL 'Y' (OPBillDAL.OPBillAndConsoleBillSave mode "C", OPBillDAL.DeleteOPConsoleBill DeleteOPConsoleBill, RegistrationDAL.DeletePatientDetails
--     DeletePatientDetails, BillingDAL.BillCancel Bl_BillCancel, PharmacyDAL.BillCancelAndBarcode PB_BillCancel, IpDischargeBillDAL.BillCancelAndCashClose
--     Bl_BillCancel) or by deleting the link (OPBillDAL.OPBillAndConsoleBillSave mode "E", IpDischargeBillDAL.UpdateDischargeBill, BedshiftListDAL
--     DeleteDisbillPayeeAlloc). An edit of the advance (OPAdvanceDAL.SaveAdvanceEntry SaveAdvanceEntry mode "E") keeps
--     ARN_REFUND and ARD_SETTLED as they are.
--   IPADVANCE.DMC_SLNO: the discharge bill (OPC_SLNO) of a standing OPBILLADV 'IPC' link to the advance,
--     cleared when the link is cancelled or deleted (the same callers)
--   IPADVANCE.ARN_REFUND: the advance's refunds, IPRECEIPT rows with DMC_TYPE 'A' and DMC_SLNO = AR_SLNO
--     (IRN_BALANCE + IRN_REFCHEQ + IRN_REFCARD) while IRC_CANCEL is not set: ReceiptEntryDAL.SaveIpReceipt SaveIpReceipt;
--     cancelled (IRC_CANCEL 'C') by ReceiptEntryDAL deleteIPreceipt, IPAdmissionDAL.DiscountEntry deletedis
--   RECEIPTDETL.RPN_REFUND (and RPN_OPREFUND): REFUNDRECEIPTDETL.RPN_NETAMT by RPC_SLNO + RPC_CNT;
--   RECEIPTMAST.RPN_REFUND (and RPN_REFUNDOP): REFUNDRECEIPTMAST.RFN_NETAMT by RPC_SLNO; the OP-refund columns
--     for a refund with RFC_CACR 'O'; unless RFC_CANCEL is 'C': BillRefundDAL SaveRecieptBillRefund (mode "D"
--     cancels), CAProcedureRefundDAL SaveProcedureBillRefund (CA_RefundBillCancel cancels),
--     OPConsolidateRefundDAL (cancels)
--   BILLDETL.BDN_REFUNDOP / BILLMAST.BMN_REFUNDOP: REFUNDBILLDETL.RFN_NETAMT by BMC_SLNO + BMC_CNT + PD_CODE
--     (the bill by BMC_SLNO) for a refund with RFC_CACR 'O', unless RFC_CANCEL is 'C': BillingDAL.SaveBillingAndRefund
--     SaveRefundEntry (BillingBLL/OPBillBLL; mode "D" cancels), which moves BDN_REFUND/BMN_REFUND itself
--   PAYMENTREQUEST.PRN_PAIDAMOUNT: ONLINEPAYMENTS.OPN_AMOUNT of the payment the request links by OPC_KEY,
--     once it is paid (OPC_PAYMENTSTATUS 'S'): OnlinePaymentDAL SavePayment, UpdatePaymentStatus
--   PBILLMAST.BMN_MRETAMT (all returns of the bill), BMN_MRETAMTIP/BMN_MRETAMTOP (returns of MRC_CACR
--     'I'/'O'), PBILLDETL.BDN_REFUNDOP (the line's 'O' returns, by its batch keys; OPBillDAL.PharmacyDetailsAndOPNo.vb:51-92
--     reads it beside the line's 'O' returns): MRETDETL MRN_AMOUNT - MRN_DISAMT, MedicineReturnDAL.SaveMedReturnDetails
--     SaveMedReturnDetails; back on MRC_CANCEL 'Y', MedicineReturnDAL DeleteMedicineReturn
--   MRETREQMAST.MRC_CLOSE 'Y' (read as completed by DischargeEntryDAL.vb:2074, open while null by
--     NSMedRefundReqDAL, PharmacyDAL.PendingMedicinesAndERXUpdate): a ward's return request closed when a medicine return is linked
--     to it by MRC_SLNO, MedicineReturnDAL.SaveMedReturnDetails SaveMedReturnDetails
--   the IP credit note's lines (IPREFUNDITEMDETL RIN_QTY and RIN_NETAMT, IPcreditnoteDAL savetomaster; back
--     on RIC_CANCEL 'C', IPcreditnoteDAL Billcancel), by RIC_TYPE as IPcreditnoteDAL's reads join them:
--     'SVR' PATSERVICE.SVN_REFQTY/SVN_REFNETAMT by SV_SLNO; 'IPV' PATVISIT.VSN_REFQTY/VSN_REFNETAMT by
--     VS_SLNO; 'ROM' DISRMRENTDETL.RDN_REFDAYS/RDN_REFNETAMT by DMC_SLNO, RM_SLNO, RMC_OCCUPBY, RT_CODE,
--     PC_CODE; 'BIL' BILLDETL.BMN_IPCRNOTEAMT by BMC_SLNO, BMC_CNT; 'PHY' PBILLDETL.BMN_IPCRNOTEAMT by
--     BMC_SLNO, item (PD_CODE) and batch; 'SUG' by SR_FEE: 'OP'/'TH' PATSURGERY.SRN_OPERATIONREF/
--     SRN_THEATERREF, 'DT' PATSURDETL.SRN_REFUND by PC_CODE, 'OT' PATSUROTHER.SON_REFUND by PD_CODE
--     (the surgery's SR_SLNO in RIN_MODULESLNO; read by FetchSurgeryDetailstop/FetchSurgeryDetailsBottom)
--   SISMEDDETL.SIN_RETQTY: STORERETDETL.SDN_QTY against the issue line (SIC_SLNO, item, batch keys),
--     IndentDAL.ReturnAndRequisitionSave InsertReturnRequest, PharmacyStoreDAL.StoreReturnSave SaveStoreReturn, .CanteenReturnAndMailData SaveCanteenReturn; back
--     on SMC_CANCEL 'Y', IndentDAL.StoreReturns CancelReturnRequest
--   PURCLAIDETL.PDN_SETTQTY (CRC_TYPE 'C', PCC_SLNO in CRC_DOCSLNO), PURETDETL.PRN_SETTQTY ('R', PRC_SLNO):
--     the supplier's return statement, CRNOTEDETL CRN_QTY + RPN_QTY + RJN_QTY by the line's item and batch
--     (CRC_ITCDOCNO, CRC_DOCTYPE, CRC_ITCSLNO, as PharmacyStoreBLL.GetPendingPOForReturnStatement fills
--     them), PharmacyStoreDAL.ReturnStatementSave SaveReturnStatement; back on CRC_CANCEL 'Y', PharmacyStoreDAL.ReturnStatementsAndSavedGRN
--     DeleteReturnStatement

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

-- A medicine return line takes its amount off the bill and, for an OP credit return, off the bill line.
CREATE OR REPLACE FUNCTION mretdetl_refunded() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign int := (coalesce(NEW.mrc_cancel, 'N') <> 'Y')::int - (TG_OP = 'UPDATE' AND coalesce(OLD.mrc_cancel, 'N') <> 'Y')::int;
    v_amt numeric := v_sign * (coalesce(NEW.mrn_amount, 0) - coalesce(NEW.mrn_disamt, 0));
BEGIN
    IF v_sign = 0 THEN
        RETURN NULL;
    END IF;
    UPDATE pbillmast SET bmn_mretamt = coalesce(bmn_mretamt, 0) + v_amt,
                         bmn_mretamtip = coalesce(bmn_mretamtip, 0) + CASE WHEN NEW.mrc_cacr = 'I' THEN v_amt ELSE 0 END,
                         bmn_mretamtop = coalesce(bmn_mretamtop, 0) + CASE WHEN NEW.mrc_cacr = 'O' THEN v_amt ELSE 0 END
     WHERE bmc_slno = NEW.bmc_slno;
    IF NEW.mrc_cacr = 'O' THEN
        UPDATE pbilldetl SET bdn_refundop = coalesce(bdn_refundop, 0) + v_amt
         WHERE bmc_slno = NEW.bmc_slno AND it_code = NEW.it_code AND itc_doctype = NEW.itc_doctype AND itc_slno = NEW.itc_slno AND itc_docno = NEW.itc_docno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER mretdetl_refunded AFTER INSERT OR UPDATE OF mrc_cancel ON mretdetl
    FOR EACH ROW EXECUTE FUNCTION mretdetl_refunded();

-- A ward's return request is closed once a medicine return is linked to it.
CREATE OR REPLACE FUNCTION mretreqmast_closed() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.mrc_close := 'Y';
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER mretreqmast_closed BEFORE UPDATE OF mrc_slno ON mretreqmast
    FOR EACH ROW WHEN (NEW.mrc_slno IS NOT NULL) EXECUTE FUNCTION mretreqmast_closed();

-- An IP credit note line credits what it refunds on the discharge bill's service, visit, room, bill or surgery line.
CREATE OR REPLACE FUNCTION iprefunditemdetl_credited() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign int := (coalesce(NEW.ric_cancel, 'N') <> 'C')::int - (TG_OP = 'UPDATE' AND coalesce(OLD.ric_cancel, 'N') <> 'C')::int;
    v_qty numeric := v_sign * coalesce(NEW.rin_qty, 0);
    v_amt numeric := v_sign * coalesce(NEW.rin_netamt, 0);
BEGIN
    IF v_sign = 0 THEN
        RETURN NULL;
    END IF;
    IF NEW.ric_type = 'SVR' THEN
        UPDATE patservice SET svn_refqty = coalesce(svn_refqty, 0) + v_qty, svn_refnetamt = coalesce(svn_refnetamt, 0) + v_amt
         WHERE sv_slno = NEW.rin_moduleslno;
    ELSIF NEW.ric_type = 'IPV' THEN
        UPDATE patvisit SET vsn_refqty = coalesce(vsn_refqty, 0) + v_qty, vsn_refnetamt = coalesce(vsn_refnetamt, 0) + v_amt
         WHERE vs_slno = NEW.rin_moduleslno;
    ELSIF NEW.ric_type = 'ROM' THEN
        UPDATE disrmrentdetl SET rdn_refdays = coalesce(rdn_refdays, 0) + v_qty, rdn_refnetamt = coalesce(rdn_refnetamt, 0) + v_amt
         WHERE dmc_slno = NEW.dmc_slno AND rm_slno = NEW.rin_moduleslno AND rmc_occupby = NEW.rmc_occupby AND rt_code = NEW.rt_code AND pc_code = NEW.pc_code;
    ELSIF NEW.ric_type = 'BIL' THEN
        UPDATE billdetl SET bmn_ipcrnoteamt = coalesce(bmn_ipcrnoteamt, 0) + v_amt
         WHERE bmc_slno = NEW.rin_moduleslno AND bmc_cnt = NEW.bmc_cnt;
    ELSIF NEW.ric_type = 'PHY' THEN
        UPDATE pbilldetl SET bmn_ipcrnoteamt = coalesce(bmn_ipcrnoteamt, 0) + v_amt
         WHERE bmc_slno = NEW.rin_moduleslno AND it_code = NEW.pd_code AND itc_docno = NEW.itc_docno AND itc_doctype = NEW.itc_doctype;
    ELSIF NEW.ric_type = 'SUG' AND NEW.sr_fee = 'OP' THEN
        UPDATE patsurgery SET srn_operationref = coalesce(srn_operationref, 0) + v_amt WHERE sr_slno = NEW.rin_moduleslno;
    ELSIF NEW.ric_type = 'SUG' AND NEW.sr_fee = 'TH' THEN
        UPDATE patsurgery SET srn_theaterref = coalesce(srn_theaterref, 0) + v_amt WHERE sr_slno = NEW.rin_moduleslno;
    ELSIF NEW.ric_type = 'SUG' AND NEW.sr_fee = 'DT' THEN
        UPDATE patsurdetl SET srn_refund = coalesce(srn_refund, 0) + v_amt WHERE sr_slno = NEW.rin_moduleslno AND pc_code = NEW.pc_code;
    ELSIF NEW.ric_type = 'SUG' AND NEW.sr_fee = 'OT' THEN
        UPDATE patsurother SET son_refund = coalesce(son_refund, 0) + v_amt WHERE sr_slno = NEW.rin_moduleslno AND pd_code = NEW.pd_code;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER iprefunditemdetl_credited AFTER INSERT OR UPDATE OF ric_cancel ON iprefunditemdetl
    FOR EACH ROW EXECUTE FUNCTION iprefunditemdetl_credited();

-- A return to the store counts as returned on the issue line it names.
CREATE OR REPLACE FUNCTION storeretdetl_issue_returned() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign int := (coalesce(NEW.smc_cancel, 'N') <> 'Y')::int - (TG_OP = 'UPDATE' AND coalesce(OLD.smc_cancel, 'N') <> 'Y')::int;
BEGIN
    IF v_sign <> 0 THEN
        UPDATE sismeddetl SET sin_retqty = coalesce(sin_retqty, 0) + v_sign * coalesce(NEW.sdn_qty, 0)
         WHERE sic_slno = NEW.sic_slno AND it_code = NEW.it_code AND itc_doctype = NEW.itc_doctype AND itc_docno = NEW.itc_docno AND itc_slno = NEW.itc_slno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER storeretdetl_issue_returned AFTER INSERT OR UPDATE OF smc_cancel ON storeretdetl
    FOR EACH ROW EXECUTE FUNCTION storeretdetl_issue_returned();

-- A supplier's return statement line settles what it credits, replaces or rejects of the claim or return line.
CREATE OR REPLACE FUNCTION crnotedetl_settled() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign int := (coalesce(NEW.crc_cancel, 'N') <> 'Y')::int - (TG_OP = 'UPDATE' AND coalesce(OLD.crc_cancel, 'N') <> 'Y')::int;
    v_qty numeric := v_sign * (coalesce(NEW.crn_qty, 0) + coalesce(NEW.rpn_qty, 0) + coalesce(NEW.rjn_qty, 0));
BEGIN
    IF v_sign = 0 THEN
        RETURN NULL;
    END IF;
    IF NEW.crc_type = 'C' THEN
        UPDATE purclaidetl SET pdn_settqty = coalesce(pdn_settqty, 0) + v_qty
         WHERE pcc_slno = NEW.crc_docslno AND it_code = NEW.it_code AND itc_docno = NEW.crc_itcdocno AND itc_doctype = NEW.crc_doctype AND itc_slno = NEW.crc_itcslno;
    ELSIF NEW.crc_type = 'R' THEN
        UPDATE puretdetl SET prn_settqty = coalesce(prn_settqty, 0) + v_qty
         WHERE prc_slno = NEW.crc_docslno AND it_code = NEW.it_code AND itc_docno = NEW.crc_itcdocno AND itc_doctype = NEW.crc_doctype AND itc_slno = NEW.crc_itcslno;
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER crnotedetl_settled AFTER INSERT OR UPDATE OF crc_cancel ON crnotedetl
    FOR EACH ROW EXECUTE FUNCTION crnotedetl_settled();
