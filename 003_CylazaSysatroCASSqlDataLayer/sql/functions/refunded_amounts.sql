-- Returned, credited and settled amounts and quantities the code reads and never moves (the Oracle side
-- kept them as the documents were written): each moves when its line is written and back once when the
-- line's cancel flag is set.
--   PBILLMAST.BMN_MRETAMT (all returns of the bill), BMN_MRETAMTIP/BMN_MRETAMTOP (returns of MRC_CACR
--     'I'/'O'), PBILLDETL.BDN_REFUNDOP (the line's 'O' returns, by its batch keys; OPBillDAL.6.vb:51-92
--     reads it beside the line's 'O' returns): MRETDETL MRN_AMOUNT - MRN_DISAMT, MedicineReturnDAL.2
--     SaveMedReturnDetails; back on MRC_CANCEL 'Y', MedicineReturnDAL DeleteMedicineReturn
--   MRETREQMAST.MRC_CLOSE 'Y' (read as completed by DischargeEntryDAL.vb:2074, open while null by
--     NSMedRefundReqDAL, PharmacyDAL.17): a ward's return request closed when a medicine return is linked
--     to it by MRC_SLNO, MedicineReturnDAL.2 SaveMedReturnDetails
--   the IP credit note's lines (IPREFUNDITEMDETL RIN_QTY and RIN_NETAMT, IPcreditnoteDAL savetomaster; back
--     on RIC_CANCEL 'C', IPcreditnoteDAL Billcancel), by RIC_TYPE as IPcreditnoteDAL's reads join them:
--     'SVR' PATSERVICE.SVN_REFQTY/SVN_REFNETAMT by SV_SLNO; 'IPV' PATVISIT.VSN_REFQTY/VSN_REFNETAMT by
--     VS_SLNO; 'ROM' DISRMRENTDETL.RDN_REFDAYS/RDN_REFNETAMT by DMC_SLNO, RM_SLNO, RMC_OCCUPBY, RT_CODE,
--     PC_CODE; 'BIL' BILLDETL.BMN_IPCRNOTEAMT by BMC_SLNO, BMC_CNT; 'PHY' PBILLDETL.BMN_IPCRNOTEAMT by
--     BMC_SLNO, item (PD_CODE) and batch; 'SUG' by SR_FEE: 'OP'/'TH' PATSURGERY.SRN_OPERATIONREF/
--     SRN_THEATERREF, 'DT' PATSURDETL.SRN_REFUND by PC_CODE, 'OT' PATSUROTHER.SON_REFUND by PD_CODE
--     (the surgery's SR_SLNO in RIN_MODULESLNO; read by FetchSurgeryDetailstop/FetchSurgeryDetailsBottom)
--   SISMEDDETL.SIN_RETQTY: STORERETDETL.SDN_QTY against the issue line (SIC_SLNO, item, batch keys),
--     IndentDAL.6 InsertReturnRequest, PharmacyStoreDAL.22 SaveStoreReturn, .92 SaveCanteenReturn; back
--     on SMC_CANCEL 'Y', IndentDAL.7 CancelReturnRequest
--   PURCLAIDETL.PDN_SETTQTY (CRC_TYPE 'C', PCC_SLNO in CRC_DOCSLNO), PURETDETL.PRN_SETTQTY ('R', PRC_SLNO):
--     the supplier's return statement, CRNOTEDETL CRN_QTY + RPN_QTY + RJN_QTY by the line's item and batch
--     (CRC_ITCDOCNO, CRC_DOCTYPE, CRC_ITCSLNO, as PharmacyStoreBLL.GetPendingPOForReturnStatement fills
--     them), PharmacyStoreDAL.50 SaveReturnStatement; back on CRC_CANCEL 'Y', PharmacyStoreDAL.51
--     DeleteReturnStatement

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
