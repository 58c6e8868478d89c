-- Collected and received amounts the code reads on the bills and never moves (the Oracle side kept them as the
-- collection lines, receipts and payments were written):
--   what a collection line (RECPCOLLECTIONDETL) collects from its bill (MODULES, MODULESLNO): RCN_AMOUNT + RCN_DISPUT +
--     RDN_DISCOUNT + RSN_TDS, as InsuranceDAL.InvoiceSearchAndRejection.vb:115, InsuranceDAL.GetPendingBills.vb:442 and IpDischargeBillDAL.ReceiptsAndCustomerChange.vb:38 add it up,
--     for the collector of its receipt (RECPCOLLECTIONMAST.CU_CODE):
--       'OPC' OPBILLMAST.OPN_CRRECVD (OPN_COPAYDED_CRRECVD when the collector is the bill's OPC_COPAYDED_CUCODE)
--       'OPR' RECEIPTMAST.RPN_OUTCOLL, 'BIL' BILLMAST.BMN_OUTCOLL, 'PBL' PBILLMAST.BMN_OUTCOLL
--       'IPC' DISBILLMAST.DMN_CRRECVD (DMN_COPAYDED_CRRECVD when the collector is the bill's DMC_COPAYDED_CUCODE) and the
--             collector's DISBILLPAYEEALLOC.DPN_CRRECVD
--     written by InsuranceBLL (InsertAllReciept, InsertAllRecieptDetails, InsertRecieptDetails, InsertRecieptBillDetails,
--     UpdateBillFinalDetails) and EClaimBLL (SavePayment, SaveWriteoff); edited (the difference) by
--     InsuranceBLL.UpdateRecieptDetails and UpdateBillFinalDetails 'E'; cancelled (RCC_CANCEL 'C', taken back) by
--     InsuranceBLL.UpdateBillCancelDetails, UpdateBillFinalDetails 'D' and the bill cancels BillingDAL.BillCancel.vb:159
--     (BillingBLL.Bl_BillCancel), PharmacyDAL.BillCancelAndBarcode.vb:167 (PharmacyBLL.PB_BillCancel), OPBillDAL.DeleteOPConsoleBill.vb:603/616
--     (OPBillBLL.DeleteOPConsoleBill)
--   what the patient paid at the bill (cash + cheque + card) also counts in RECEIPTMAST.RPN_OUTCOLL and
--     BILLMAST/PBILLMAST.BMN_OUTCOLL: IPAdmissionDAL.PendingBillsAndCurrency.vb:55/106 take it off again for what was collected since, and the
--     dues and pending lists read the whole (OPBillDAL.DueAmountAndConsoleSplit GetDueAmountDetails, F_CHK_DUE, BillRefundDAL.vb:223,
--     InsuranceDAL.GetPendingBills GetPendingBills); written with the bill (BillingDAL.SaveBillingAndRefund, PharmacyDAL.TokenCallAndBillingSave, OPBillDAL.OPBillAndConsoleBillSave, ...) and by
--     the later cash collection (CollectionBLL.SaveCollectionEntry, the difference)
--   what a patient's in-patient receipt (IPRECEIPT, DMC_TYPE other than 'A') received against its discharge bill:
--     DISBILLMAST.DMN_CHRECVD (IRN_AMOUNT + cheque + card + NEFT - (balance + refunded cheque + card), as
--     ReceiptEntryDAL.vb:688 counts it) and its tax parts DMN_SALESTAXCHCOLL/DMN_CESSCHCOLL (IRN_SALETAXCOLL/IRN_CESSCOLL):
--     ReceiptEntryBLL.SaveIpReceipt, IPAdmissionBLL.savediscount (its edit, the difference); cancelled (IRC_CANCEL 'C',
--     taken back) by ReceiptEntryBLL.deleteIPreceipt, IPAdmissionBLL.deletedis; deleted (taken back) by OPBillDAL.DeleteOPConsoleBill.vb:572
--     (OPBillBLL.DeleteOPConsoleBill)
-- A line or receipt counts while its cancel flag is null or 'N', as the reads take it.

-- RECPCOLLECTION_MOVE(module, bill serial, receipt serial, amount): adds a collection line's amount to its bill.
CREATE OR REPLACE FUNCTION recpcollection_move(p_modules text, p_moduleslno text, p_rccslno text, p_amount numeric) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    v_cucode text := (SELECT max(cu_code) FROM recpcollectionmast WHERE rcc_slno = p_rccslno);
BEGIN
    IF p_modules = 'OPC' THEN
        UPDATE opbillmast SET opn_copayded_crrecvd = coalesce(opn_copayded_crrecvd, 0) + p_amount
         WHERE opc_slno = p_moduleslno AND opc_copayded_cucode = v_cucode;
        IF NOT FOUND THEN
            UPDATE opbillmast SET opn_crrecvd = coalesce(opn_crrecvd, 0) + p_amount WHERE opc_slno = p_moduleslno;
        END IF;
    ELSIF p_modules = 'OPR' THEN
        UPDATE receiptmast SET rpn_outcoll = coalesce(rpn_outcoll, 0) + p_amount WHERE rpc_slno = p_moduleslno;
    ELSIF p_modules = 'BIL' THEN
        UPDATE billmast SET bmn_outcoll = coalesce(bmn_outcoll, 0) + p_amount WHERE bmc_slno = p_moduleslno;
    ELSIF p_modules = 'PBL' THEN
        UPDATE pbillmast SET bmn_outcoll = coalesce(bmn_outcoll, 0) + p_amount WHERE bmc_slno = p_moduleslno;
    ELSIF p_modules = 'IPC' THEN
        UPDATE disbillmast SET dmn_copayded_crrecvd = coalesce(dmn_copayded_crrecvd, 0) + p_amount
         WHERE dmc_slno = p_moduleslno AND dmc_copayded_cucode = v_cucode;
        IF NOT FOUND THEN
            UPDATE disbillmast SET dmn_crrecvd = coalesce(dmn_crrecvd, 0) + p_amount WHERE dmc_slno = p_moduleslno;
        END IF;
        UPDATE disbillpayeealloc SET dpn_crrecvd = coalesce(dpn_crrecvd, 0) + p_amount
         WHERE dmc_slno = p_moduleslno AND cu_code = v_cucode AND coalesce(dpc_cancel, 'N') = 'N';
    END IF;
END $$;

-- A collection line collects from its bill while it is live; an edit moves the difference, a cancel takes it back.
CREATE OR REPLACE FUNCTION recpcollectiondetl_collected() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP = 'UPDATE' AND coalesce(OLD.rcc_cancel, 'N') = 'N' THEN
        PERFORM recpcollection_move(OLD.modules, OLD.moduleslno, OLD.rcc_slno,
                    -(coalesce(OLD.rcn_amount, 0) + coalesce(OLD.rcn_disput, 0) + coalesce(OLD.rdn_discount, 0) + coalesce(OLD.rsn_tds, 0)));
    END IF;
    IF coalesce(NEW.rcc_cancel, 'N') = 'N' THEN
        PERFORM recpcollection_move(NEW.modules, NEW.moduleslno, NEW.rcc_slno,
                    coalesce(NEW.rcn_amount, 0) + coalesce(NEW.rcn_disput, 0) + coalesce(NEW.rdn_discount, 0) + coalesce(NEW.rsn_tds, 0));
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER recpcollectiondetl_collected
    AFTER INSERT OR UPDATE OF rcc_slno, modules, moduleslno, rcn_amount, rcn_disput, rdn_discount, rsn_tds, rcc_cancel
    ON recpcollectiondetl FOR EACH ROW EXECUTE FUNCTION recpcollectiondetl_collected();

-- What the patient paid at a lab or pharmacy bill (or since, at the cash collection) counts as collected.
CREATE OR REPLACE FUNCTION bill_paid_collected() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.bmn_outcoll := coalesce(NEW.bmn_outcoll, 0) + coalesce(NEW.bmn_cash, 0) + coalesce(NEW.bmn_cheque, 0) + coalesce(NEW.bmn_card, 0);
    IF TG_OP = 'UPDATE' THEN
        NEW.bmn_outcoll := NEW.bmn_outcoll - (coalesce(OLD.bmn_cash, 0) + coalesce(OLD.bmn_cheque, 0) + coalesce(OLD.bmn_card, 0));
    END IF;
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER billmast_paid_collected BEFORE INSERT OR UPDATE OF bmn_cash, bmn_cheque, bmn_card
    ON billmast FOR EACH ROW EXECUTE FUNCTION bill_paid_collected();
CREATE OR REPLACE TRIGGER pbillmast_paid_collected BEFORE INSERT OR UPDATE OF bmn_cash, bmn_cheque, bmn_card
    ON pbillmast FOR EACH ROW EXECUTE FUNCTION bill_paid_collected();

-- The same for an OP receipt.
CREATE OR REPLACE FUNCTION receiptmast_paid_collected() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.rpn_outcoll := coalesce(NEW.rpn_outcoll, 0) + coalesce(NEW.rpn_cash, 0) + coalesce(NEW.rpn_cheque, 0) + coalesce(NEW.rpn_card, 0);
    IF TG_OP = 'UPDATE' THEN
        NEW.rpn_outcoll := NEW.rpn_outcoll - (coalesce(OLD.rpn_cash, 0) + coalesce(OLD.rpn_cheque, 0) + coalesce(OLD.rpn_card, 0));
    END IF;
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER receiptmast_paid_collected BEFORE INSERT OR UPDATE OF rpn_cash, rpn_cheque, rpn_card
    ON receiptmast FOR EACH ROW EXECUTE FUNCTION receiptmast_paid_collected();

-- IPRECEIPT_MOVE(receipt, +1 or -1): adds (or takes back) what a patient's receipt received to its discharge bill.
CREATE OR REPLACE FUNCTION ipreceipt_move(r ipreceipt, p_sign numeric) RETURNS void LANGUAGE sql AS $$
    UPDATE disbillmast
       SET dmn_chrecvd = coalesce(dmn_chrecvd, 0) + p_sign * (coalesce(r.irn_amount, 0) + coalesce(r.irn_cheque, 0) + coalesce(r.irn_card, 0)
                         + coalesce(r.irn_neft, 0) - (coalesce(r.irn_balance, 0) + coalesce(r.irn_refcheq, 0) + coalesce(r.irn_refcard, 0))),
           dmn_salestaxchcoll = coalesce(dmn_salestaxchcoll, 0) + p_sign * coalesce(r.irn_saletaxcoll, 0),
           dmn_cesschcoll = coalesce(dmn_cesschcoll, 0) + p_sign * coalesce(r.irn_cesscoll, 0)
     WHERE dmc_slno = r.dmc_slno
$$;

-- A patient's receipt against a discharge bill counts while it is live; an edit moves the difference, a cancel or
-- delete takes it back.
CREATE OR REPLACE FUNCTION ipreceipt_received() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' AND OLD.dmc_type <> 'A' AND coalesce(OLD.irc_cancel, 'N') = 'N' THEN
        PERFORM ipreceipt_move(OLD, -1);
    END IF;
    IF TG_OP <> 'DELETE' AND NEW.dmc_type <> 'A' AND coalesce(NEW.irc_cancel, 'N') = 'N' THEN
        PERFORM ipreceipt_move(NEW, 1);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER ipreceipt_received
    AFTER INSERT OR DELETE OR UPDATE OF dmc_slno, dmc_type, irc_cancel, irn_amount, irn_cheque, irn_card, irn_neft, irn_balance,
                                        irn_refcheq, irn_refcard, irn_saletaxcoll, irn_cesscoll
    ON ipreceipt FOR EACH ROW EXECUTE FUNCTION ipreceipt_received();
