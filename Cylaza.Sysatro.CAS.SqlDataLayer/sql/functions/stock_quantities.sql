-- Purchase and stock quantities the code reads and never moves (the Oracle side kept them as the rows were written):
--   PORDDETL.PON_ACTQTY/PON_ACTFREE (what a line orders): PharmacyStoreDAL.PurchaseOrderSave/.PurchaseOrderMarkingSave/.IndentConversionUpdate/.POConversionSave purchase orders
--   PORDDETL.PDN_SUPQTY/PDN_SUPFRQTY (what receipts supplied) and the store's stock (PSTMEDSTOCK batch row
--     ITC_DOCTYPE 'P', ITC_DOCNO = PUC_SLNO, ITC_SLNO; PSTMEDDETL.ITN_QOH): PURDETL, PharmacyStoreDAL.StoreIssueGRNAndClaimSaves SaveGRN,
--     .PendingTransferredStockSave SavePendingTranferredStock
--   out of the store and, once received (SIC_MARK 'Y'), into an outlet that keeps stock (OUC_STOCK 'Y';
--     PHAMEDSTOCK batch row under the same keys, PHAMEDDETL.ITN_QOH): SISMEDDETL, PharmacyStoreDAL.StoreIssueGRNAndClaimSaves
--     SaveStoreIssue, .GRNToDirectStoreIssue/.GRNToStoreToStoreIssue; marked by SRMarkingDAL, IndentDAL.IssueMarkingAndMedLookups, CAIssueMarkingDAL
--   out of the outlet: PBILLDETL, PharmacyDAL.TokenCallAndBillingSave SaveBilling, IPIssuetoPatientsDAL.SaveIssueToPatient SaveIssueToPatient
--   back into the outlet (and out of a department that keeps stock), DEPTISSUEDETL.IDN_RETQTY raised: DEPTRETDETL
--     (ITC_SLNO kept in DRC_NO), PharmacyDAL.TokenCallAndBillingSave SaveDepartmentReturn; cancelled by PharmacyDAL.IssuesAndDepartmentReturns DeleteDeptReturn
-- Quantities are in units: a purchase line's quantity is boxes ('B', pack x strip units), packs ('P', strip
-- units) or units ('N'), as the code's reads convert it (PharmacyStoreDAL.PendingPurchaseOrdersForGRN/.ReorderForPOAndAlternateMedicines); a null or 0 pack or strip is 1.
CREATE OR REPLACE FUNCTION stock_units(p_qty numeric, p_type text, p_pack numeric, p_strip numeric) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$
    SELECT coalesce(p_qty, 0) * CASE coalesce(p_type, 'N') WHEN 'B' THEN coalesce(nullif(p_pack, 0), 1) * coalesce(nullif(p_strip, 0), 1)
                                                           WHEN 'P' THEN coalesce(nullif(p_strip, 0), 1) ELSE 1 END
$$;

-- LOOSE_ADD: whole units and loose pieces (p_break pieces a unit) after adding some; with loose pieces moved,
-- the loose count borrows from or carries into the units, as the outlet shows them (PharmacyDAL.MedicineByBatchAndBillNo GetMedicineList).
CREATE OR REPLACE FUNCTION loose_add(p_qty numeric, p_loose numeric, p_addqty numeric, p_addloose numeric, p_break numeric,
                                     OUT qty numeric, OUT loose numeric) LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    v_break numeric := coalesce(nullif(p_break, 0), 1);
    v_pieces numeric := (coalesce(p_qty, 0) + p_addqty) * v_break + coalesce(p_loose, 0) + coalesce(p_addloose, 0);
BEGIN
    IF coalesce(p_addloose, 0) = 0 THEN
        qty := coalesce(p_qty, 0) + p_addqty;
        loose := p_loose;
    ELSE
        qty := floor(v_pieces / v_break);
        loose := v_pieces - qty * v_break;
    END IF;
END $$;

-- PSTMEDSTOCK_MOVE / PHAMEDSTOCK_MOVE(batch row as jsonb, quantity, [loose, pieces a unit,] whether it comes in):
-- moves the batch row (store or outlet, item, ITC_DOCTYPE, ITC_DOCNO, ITC_SLNO) and the item's quantity on hand;
-- what comes in creates the rows it does not find, their loose pieces 0 where none come (the code reads them without NVL).
CREATE OR REPLACE FUNCTION pstmedstock_move(p_batch jsonb, p_qty numeric, p_in boolean) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    b pstmedstock := jsonb_populate_record(NULL::pstmedstock, p_batch);
BEGIN
    UPDATE pstmedstock SET itn_qty = coalesce(itn_qty, 0) + p_qty
     WHERE st_code = b.st_code AND it_code = b.it_code AND itc_doctype = b.itc_doctype AND itc_docno = b.itc_docno AND itc_slno = b.itc_slno;
    IF NOT FOUND AND p_in THEN
        b.itn_qty := p_qty;
        INSERT INTO pstmedstock VALUES (b.*);
    END IF;
    UPDATE pstmeddetl SET itn_qoh = coalesce(itn_qoh, 0) + p_qty WHERE st_code = b.st_code AND it_code = b.it_code;
    IF NOT FOUND AND p_in THEN
        INSERT INTO pstmeddetl (st_code, it_code, psc_mhcode, itn_qoh) VALUES (b.st_code, b.it_code, b.psc_mhcode, p_qty);
    END IF;
END $$;

CREATE OR REPLACE FUNCTION phamedstock_move(p_batch jsonb, p_qty numeric, p_loose numeric, p_break numeric, p_in boolean) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    b phamedstock := jsonb_populate_record(NULL::phamedstock, p_batch);
BEGIN
    UPDATE phamedstock SET (itn_qty, itn_loose) = (SELECT * FROM loose_add(itn_qty, itn_loose, p_qty, p_loose, p_break))
     WHERE ou_code = b.ou_code AND it_code = b.it_code AND itc_doctype = b.itc_doctype AND itc_docno = b.itc_docno AND itc_slno = b.itc_slno;
    IF NOT FOUND AND p_in THEN
        b.itn_qty := p_qty;
        b.itn_loose := coalesce(p_loose, 0);
        INSERT INTO phamedstock VALUES (b.*);
    END IF;
    UPDATE phameddetl SET (itn_qoh, itn_losse) = (SELECT * FROM loose_add(itn_qoh, itn_losse, p_qty, p_loose, p_break))
     WHERE ou_code = b.ou_code AND it_code = b.it_code;
    IF NOT FOUND AND p_in THEN
        INSERT INTO phameddetl (ou_code, it_code, phc_mhcode, itn_qoh, itn_losse) VALUES (b.ou_code, b.it_code, b.phc_mhcode, p_qty, coalesce(p_loose, 0));
    END IF;
END $$;

-- A purchase order line orders its quantity and free quantity in units.
CREATE OR REPLACE FUNCTION porddetl_ordered() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.pon_actqty := stock_units(NEW.pdn_qty, NEW.itc_purtype, NEW.pon_pack, NEW.itn_strip);
    NEW.pon_actfree := stock_units(NEW.pdn_free, NEW.itc_fretype, NEW.pon_pack, NEW.itn_strip);
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER porddetl_ordered BEFORE INSERT OR UPDATE OF pdn_qty, pdn_free, itc_purtype, itc_fretype, pon_pack, itn_strip
    ON porddetl FOR EACH ROW EXECUTE FUNCTION porddetl_ordered();

-- A receipt line supplies the order it names (PDC_TYPE 'P') and, unless it receives a temporary GRN's
-- line ('G', whose stock is keyed by the GRN), comes into the store as its own batch; its cancellation
-- (PDC_CANCEL 'Y') takes both back.
CREATE OR REPLACE FUNCTION purdetl_received() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign numeric := CASE TG_OP WHEN 'INSERT' THEN 1 ELSE -1 END;
    v_qty numeric := v_sign * stock_units(NEW.pdn_qty, NEW.itc_purtype, NEW.itn_pack, NEW.itn_strip);
    v_free numeric := v_sign * stock_units(NEW.pdn_free, NEW.itc_fretype, NEW.itn_pack, NEW.itn_strip);
BEGIN
    IF NEW.pdc_type = 'P' THEN
        UPDATE porddetl SET pdn_supqty = coalesce(pdn_supqty, 0) + v_qty, pdn_supfrqty = coalesce(pdn_supfrqty, 0) + v_free
         WHERE poc_slno = NEW.pdc_docno AND it_code = NEW.it_code AND coalesce(poc_cancel, 'N') = 'N';
    END IF;
    IF coalesce(NEW.pdc_type, ' ') <> 'G' THEN
        PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.puc_mhcode, 'it_code', NEW.it_code,
                    'itc_doctype', 'P', 'itc_docno', NEW.puc_slno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.pud_date,
                    'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                    'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.pdn_rate, 'itn_pack', NEW.itn_pack,
                    'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode),
                v_qty + v_free, v_sign > 0);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER purdetl_received AFTER INSERT ON purdetl
    FOR EACH ROW WHEN (coalesce(NEW.pdc_cancel, 'N') = 'N') EXECUTE FUNCTION purdetl_received();
CREATE OR REPLACE TRIGGER purdetl_cancelled AFTER UPDATE OF pdc_cancel ON purdetl
    FOR EACH ROW WHEN (NEW.pdc_cancel = 'Y' AND OLD.pdc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION purdetl_received();

-- An issue line leaves the store as it is written, and comes into the outlet when it is received.
CREATE OR REPLACE FUNCTION sismeddetl_issued() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP = 'INSERT' THEN
        PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                    'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno), -coalesce(NEW.sin_qty, 0), false);
    END IF;
    IF NEW.ouc_stock = 'Y' AND NEW.sic_mark = 'Y' AND (TG_OP = 'INSERT' OR OLD.sic_mark IS DISTINCT FROM 'Y') THEN
        PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', coalesce(NEW.sic_destmhcode, NEW.sic_mhcode),
                    'phc_stcode', NEW.st_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno,
                    'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt, 'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate,
                    'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp, 'itc_mrptype', NEW.itc_mrptype,
                    'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack, 'itn_strip', NEW.itn_strip,
                    'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode),
                coalesce(NEW.sin_qty, 0), 0, 1, true);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER sismeddetl_issued AFTER INSERT OR UPDATE OF sic_mark ON sismeddetl
    FOR EACH ROW WHEN (coalesce(NEW.sic_cancel, 'N') = 'N') EXECUTE FUNCTION sismeddetl_issued();

-- A bill line leaves the outlet (units and loose pieces).
CREATE OR REPLACE FUNCTION pbilldetl_sold() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno),
            -coalesce(NEW.bdn_qty, 0), -coalesce(NEW.bdn_loose, 0), NEW.pbn_itn_breakqty, false);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER pbilldetl_sold AFTER INSERT ON pbilldetl
    FOR EACH ROW WHEN (coalesce(NEW.bdc_cancel, 'N') = 'N') EXECUTE FUNCTION pbilldetl_sold();

-- A department's return comes back into the outlet's batch and, from a department that keeps stock
-- (OUC_STOCK 'Y'), out of the department's own batch (DRC_OUCODE, the issue's keys), and raises the
-- returned quantity of the issue line it came from (DEPTISSUEDETL.IDN_RETQTY; PharmacyDAL.IssuesAndDepartmentReturns
-- GetIssueDetails shows IDN_QTY less it). Its cancellation (deptretdetl_cancelled, below) moves it all back.
CREATE OR REPLACE FUNCTION deptretdetl_returned() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := CASE TG_OP WHEN 'INSERT' THEN 1 ELSE -1 END * coalesce(NEW.drn_qty, 0);
    v_batch jsonb := jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.ddc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.drc_no, 'itc_batchno', NEW.drc_batchno,
                'itd_expdate', NEW.drd_expdate, 'itn_mrp', NEW.drn_mrp, 'itn_originalmrp', NEW.itn_originalmrp, 'itc_mrptype', NEW.drc_mrptype,
                'itc_purtype', NEW.drc_purtype, 'itn_prate', NEW.drn_prate, 'itn_pack', NEW.drn_pack, 'itn_strip', NEW.drn_strip,
                'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode);
BEGIN
    PERFORM phamedstock_move(v_batch, v_qty, 0, 1, v_qty > 0);
    IF NEW.ouc_stock = 'Y' THEN
        PERFORM phamedstock_move(v_batch || jsonb_build_object('ou_code', NEW.drc_oucode), -v_qty, 0, 1, v_qty < 0);
    END IF;
    UPDATE deptissuedetl SET idn_retqty = coalesce(idn_retqty, 0) + v_qty
     WHERE imc_slno = NEW.imc_slno AND it_code = NEW.it_code AND itc_docno = NEW.itc_docno AND itc_doctype = NEW.itc_doctype AND itc_slno = NEW.drc_no;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER deptretdetl_returned AFTER INSERT ON deptretdetl
    FOR EACH ROW WHEN (coalesce(NEW.drc_cancel, 'N') = 'N') EXECUTE FUNCTION deptretdetl_returned();

-- Store returns to the supplier, adjustments and damage, out of and into the store's batch
-- (PSTMEDSTOCK under the store, item, ITC_DOCTYPE, ITC_DOCNO and ITC_SLNO the line names, as the code's
-- reads key it) and PSTMEDDETL.ITN_QOH, in units; a cancellation (its flag going to 'Y') makes the
-- reverse move once:
--   PURETDETL (PRN_QTY + PRN_FREE out, as the return statement reads them): PharmacyStoreDAL.PurchaseReturnSave
--     SavePurchaseReturn; back on PRC_CANCEL, PharmacyStoreDAL.PurchaseReturnCancel CancelPurchaseReturn
--   STKADJPST (ITN_QTY, ITC_TYPE 'S' short out, 'E' excess in; an ITC_NEW 'N' line creates its batch
--     row): PharmacyStoreDAL.QuotationLinkingAndStockAdjustment SaveStockAdjustment, .MultipleStockAdjustment SaveMultipleStockAdjustment, .StockVerification
--     SaveStockVerification (STOCKVERIFICATIONST moves nothing); back on STC_CANCEL, .StockAdjustmentCancelAndBatches CancelStockAdjustment
--   PSTDADETL (DAN_QTY out): PharmacyStoreDAL.DamageEntrySave SaveDamageEntry; back on DMC_CANCEL, .DamageEntriesAndPurchaseDetails deleteDamageEntry
CREATE OR REPLACE FUNCTION puretdetl_returned() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := coalesce(NEW.prn_qty, 0) + coalesce(NEW.prn_free, 0);
BEGIN
    IF TG_OP = 'UPDATE' THEN
        v_qty := -v_qty;
    END IF;
    PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.prc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack,
                'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode),
            -v_qty, TG_OP = 'UPDATE');
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER puretdetl_returned AFTER INSERT ON puretdetl
    FOR EACH ROW WHEN (coalesce(NEW.prc_cancel, 'N') <> 'Y') EXECUTE FUNCTION puretdetl_returned();
CREATE OR REPLACE TRIGGER puretdetl_cancelled AFTER UPDATE OF prc_cancel ON puretdetl
    FOR EACH ROW WHEN (NEW.prc_cancel = 'Y' AND OLD.prc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION puretdetl_returned();

CREATE OR REPLACE FUNCTION stkadjpst_adjusted() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := coalesce(NEW.itn_qty, 0) * CASE NEW.itc_type WHEN 'E' THEN 1 WHEN 'S' THEN -1 ELSE 0 END;
BEGIN
    IF TG_OP = 'UPDATE' THEN
        v_qty := -v_qty;
    END IF;
    PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.stc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack,
                'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code),
            v_qty, v_qty > 0);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER stkadjpst_adjusted AFTER INSERT ON stkadjpst
    FOR EACH ROW WHEN (coalesce(NEW.stc_cancel, 'N') <> 'Y') EXECUTE FUNCTION stkadjpst_adjusted();
CREATE OR REPLACE TRIGGER stkadjpst_cancelled AFTER UPDATE OF stc_cancel ON stkadjpst
    FOR EACH ROW WHEN (NEW.stc_cancel = 'Y' AND OLD.stc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION stkadjpst_adjusted();

CREATE OR REPLACE FUNCTION pstdadetl_damaged() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := coalesce(NEW.dan_qty, 0);
BEGIN
    IF TG_OP = 'UPDATE' THEN
        v_qty := -v_qty;
    END IF;
    PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.dmc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itc_mrptype', NEW.itc_mrptype,
                'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack, 'itn_strip', NEW.itn_strip,
                'su_code', NEW.su_code, 'tx_code', NEW.tx_code),
            -v_qty, TG_OP = 'UPDATE');
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER pstdadetl_damaged AFTER INSERT ON pstdadetl
    FOR EACH ROW WHEN (coalesce(NEW.dmc_cancel, 'N') <> 'Y') EXECUTE FUNCTION pstdadetl_damaged();
CREATE OR REPLACE TRIGGER pstdadetl_cancelled AFTER UPDATE OF dmc_cancel ON pstdadetl
    FOR EACH ROW WHEN (NEW.dmc_cancel = 'Y' AND OLD.dmc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION pstdadetl_damaged();

-- Outlet adjustments, damage, patients' returns and bill cancellations (the Oracle side kept these too):
--   STKADJPH (IndentDAL.SaveStockAdj SaveStockAdj, IndentDAL.OutletStockAdjSave SaveOutletStockAdj): ITC_TYPE 'S' short out of the outlet batch,
--     'E' excess into it (an ITC_NEW 'N' line is a new batch, ITC_DOCNO = its ST_SLNO), ITN_QTY units and ITN_LOOSE
--     pieces (STN_ITN_BREAKQTY a unit); reversed by STC_CANCEL 'Y' (IndentDAL.StockAdjAndDeptIssueHistory CancelStkAdj, IndentDAL.StockAdjCancelAndReagents CancelStockAdj)
--   PHADADETL (DamageDAL InsertDamageEntryForOutLet, IndentDAL.DamageMedicine SaveDamageMedicine): DAN_QTY out of the outlet batch;
--     back on DMC_CANCEL 'Y' (DamageDAL / IndentDAL.DamageMedicine CancelDamageEntry)
--   MRETDETL (MedicineReturnDAL.SaveMedReturnDetails SaveMedReturnDetails): MRN_QTY/MRN_LOOSE back into the batch it was sold from (pieces
--     a unit as the bill line sold them); out again on MRC_CANCEL 'Y' (MedicineReturnDAL DeleteMedicineReturn)
--   PBILLDETL cancelled (BDC_CANCEL 'Y': PharmacyDAL.BillCancelAndBarcode PB_BillCancel, IPIssuetoPatientsDAL DeleteIssueToPatient) or
--     deleted (IPIssuetoPatientsDAL UpdateIssueToPatient): what was not returned (BDN_QTY - BDN_RETQTY, BDN_LOOSE -
--     BDN_RETLOS) back into the batch
CREATE OR REPLACE FUNCTION stkadjph_adjusted() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign numeric := CASE WHEN NEW.itc_type = 'E' THEN 1 ELSE -1 END * CASE WHEN TG_OP = 'INSERT' THEN 1 ELSE -1 END;
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.stc_mhcode, 'phc_stcode', NEW.stk_stcode,
                'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno,
                'itd_docdt', NEW.itd_docdt, 'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate,
                'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp, 'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype,
                'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack, 'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code,
                'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode),
            v_sign * coalesce(NEW.itn_qty, 0), v_sign * coalesce(NEW.itn_loose, 0), NEW.stn_itn_breakqty, v_sign > 0);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER stkadjph_adjusted AFTER INSERT ON stkadjph
    FOR EACH ROW WHEN (coalesce(NEW.stc_cancel, 'N') = 'N') EXECUTE FUNCTION stkadjph_adjusted();
CREATE OR REPLACE TRIGGER stkadjph_cancelled AFTER UPDATE OF stc_cancel ON stkadjph
    FOR EACH ROW WHEN (NEW.stc_cancel = 'Y' AND OLD.stc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION stkadjph_adjusted();

CREATE OR REPLACE FUNCTION phadadetl_damaged() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno),
            CASE WHEN TG_OP = 'INSERT' THEN -1 ELSE 1 END * coalesce(NEW.dan_qty, 0), 0, 1, false);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER phadadetl_damaged AFTER INSERT ON phadadetl
    FOR EACH ROW WHEN (coalesce(NEW.dmc_cancel, 'N') = 'N') EXECUTE FUNCTION phadadetl_damaged();
CREATE OR REPLACE TRIGGER phadadetl_cancelled AFTER UPDATE OF dmc_cancel ON phadadetl
    FOR EACH ROW WHEN (NEW.dmc_cancel = 'Y' AND OLD.dmc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION phadadetl_damaged();

CREATE OR REPLACE FUNCTION mretdetl_returned() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign numeric := CASE WHEN TG_OP = 'INSERT' THEN 1 ELSE -1 END;
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.mh_code, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack,
                'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code),
            v_sign * coalesce(NEW.mrn_qty, 0), v_sign * coalesce(NEW.mrn_loose, 0),
            (SELECT max(pbn_itn_breakqty) FROM pbilldetl WHERE bmc_slno = NEW.bmc_slno AND it_code = NEW.it_code
                AND itc_doctype = NEW.itc_doctype AND itc_slno = NEW.itc_slno AND itc_docno = NEW.itc_docno), v_sign > 0);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER mretdetl_returned AFTER INSERT ON mretdetl
    FOR EACH ROW WHEN (coalesce(NEW.mrc_cancel, 'N') = 'N') EXECUTE FUNCTION mretdetl_returned();
CREATE OR REPLACE TRIGGER mretdetl_cancelled AFTER UPDATE OF mrc_cancel ON mretdetl
    FOR EACH ROW WHEN (NEW.mrc_cancel = 'Y' AND OLD.mrc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION mretdetl_returned();

CREATE OR REPLACE FUNCTION pbilldetl_cancelled() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', OLD.ou_code, 'it_code', OLD.it_code, 'itc_doctype', OLD.itc_doctype,
                'itc_docno', OLD.itc_docno, 'itc_slno', OLD.itc_slno),
            coalesce(OLD.bdn_qty, 0) - coalesce(OLD.bdn_retqty, 0), coalesce(OLD.bdn_loose, 0) - coalesce(OLD.bdn_retlos, 0),
            OLD.pbn_itn_breakqty, false);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER pbilldetl_cancelled AFTER UPDATE OF bdc_cancel ON pbilldetl
    FOR EACH ROW WHEN (NEW.bdc_cancel = 'Y' AND OLD.bdc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION pbilldetl_cancelled();
CREATE OR REPLACE TRIGGER pbilldetl_deleted AFTER DELETE ON pbilldetl
    FOR EACH ROW WHEN (OLD.bdc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION pbilldetl_cancelled();

-- ---------------------------------------------------------------------------------------------------------
-- Department documents: the outlets' stock (PHAMEDSTOCK batch rows, PHAMEDDETL.ITN_QOH) and the
-- store's (PSTMEDSTOCK, PSTMEDDETL.ITN_QOH) as departments are issued to, consume, produce and return:
--   department issue, DEPTISSUEDETL: out of the issuing outlet (OU_CODE) when written; into the department
--     (IMC_OUCODE, same keys; CssdDAL.RecallEditAndStockConsumption reads it there) once marked (IDC_MARK 'Y') where the department keeps
--     stock (OUTLET.OUC_STOCK 'Y'); back on cancel (IMC_CANCEL 'Y'). DepartmentIssueDAL SaveDepatmentIssue /
--     DeleteDepartmentIssue, IndentDAL.RequisitionAndDeptIssueSave SaveDeptWiseIssue, CssdDAL.ConsumedKitReturns SaveReturnMarkedItems (marked as written
--     on a direct issue); marked by IndentDAL.IssueMarkingAndMedLookups SaveDeptIssueMarkingData; cancelled by IndentDAL.StockAdjAndDeptIssueHistory CancelDeptIssue
--   department consumption, DEPTCONSUMPTIONDETL: out of the consuming outlet; back on cancel (DCC_CANCEL 'Y').
--     IndentDAL.StockConsumptionSave InsertStockConsum, .InsertReagentItemConsumption, MedProductionDAL SaveReturn; cancelled by
--     IndentDAL.OutletStockAdjSave DeleteConsumption
--   return to the store, STORERETDETL: out of the outlet when written where it keeps stock (OUC_STOCK 'Y'); into
--     the store's batch (ST_CODE, same keys) once marked (SMC_MARK 'Y'); back on cancel (SMC_CANCEL 'Y').
--     IndentDAL.ReturnAndRequisitionSave InsertReturnRequest, PharmacyStoreDAL.StoreReturnSave SaveStoreReturn, .CanteenReturnAndMailData SaveCanteenReturn; marked by
--     PharmacyStoreDAL.DashboardTopItemsAndStoreReturns UpdateStoreDetails; cancelled by IndentDAL.StoreReturns CancelReturnRequest
--   production, PRODUCTIONDETL / PRODUCTIONMAST: the ingredient batches out of the outlet; the product into
--     PRODUCTIONMAST.OU_CODE as a batch with ITC_DOCNO = PM_SLNO (MedProductionDAL GetCSSDKitDetails and
--     DepartmentIssueDAL GeCSSDBatchDetailsForMedicine read it so; its ITC_DOCTYPE 'M' and ITC_SLNO '1' are this
--     project's choice). MedProductionDAL Save
--   department return cancelled, DEPTRETDETL (DRC_CANCEL 'Y'): deptretdetl_returned reversed. PharmacyDAL.IssuesAndDepartmentReturns
--     DeleteDeptReturn
-- Quantities are units, with loose pieces where the line has them (pieces a unit from MEDDESC.ITN_BREAKQTY).

-- A department issue line leaves the issuing outlet as it is written, comes into a stock-keeping department
-- once marked, and goes back on its cancellation.
CREATE OR REPLACE FUNCTION deptissuedetl_issued() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_out numeric := 0;
    v_dept numeric := 0;
    v_break numeric := coalesce(nullif(NEW.dpn_itn_breakqty, 0), (SELECT itn_breakqty FROM meddesc WHERE it_code = NEW.it_code));
    v_batch jsonb := jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.idc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack,
                'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode);
BEGIN
    IF TG_OP = 'INSERT' THEN
        IF coalesce(NEW.imc_cancel, 'N') = 'Y' THEN RETURN NULL; END IF;
        v_out := -1;
        v_dept := CASE WHEN NEW.idc_mark = 'Y' THEN 1 ELSE 0 END;
    ELSIF NEW.imc_cancel = 'Y' AND OLD.imc_cancel IS DISTINCT FROM 'Y' THEN
        v_out := 1;
        v_dept := CASE WHEN OLD.idc_mark = 'Y' THEN -1 ELSE 0 END;
    ELSIF coalesce(NEW.imc_cancel, 'N') = 'N' AND NEW.idc_mark = 'Y' AND OLD.idc_mark IS DISTINCT FROM 'Y' THEN
        v_dept := 1;
    END IF;
    IF v_out <> 0 THEN
        PERFORM phamedstock_move(v_batch, v_out * coalesce(NEW.idn_qty, 0), v_out * coalesce(NEW.idn_loose, 0), v_break, v_out > 0);
    END IF;
    IF v_dept <> 0 AND EXISTS (SELECT 1 FROM outlet WHERE ou_code = NEW.imc_oucode AND ouc_stock = 'Y') THEN
        PERFORM phamedstock_move(v_batch || jsonb_build_object('ou_code', NEW.imc_oucode, 'phc_mhcode',
                    coalesce((SELECT coalesce(imc_destmhcode, imc_mhcode) FROM deptissuemast WHERE imc_slno = NEW.imc_slno), NEW.idc_mhcode)),
                v_dept * coalesce(NEW.idn_qty, 0), v_dept * coalesce(NEW.idn_loose, 0), v_break, v_dept > 0);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER deptissuedetl_issued AFTER INSERT OR UPDATE OF idc_mark, imc_cancel ON deptissuedetl
    FOR EACH ROW EXECUTE FUNCTION deptissuedetl_issued();

-- A consumption line leaves the consuming outlet, and comes back on its cancellation.
CREATE OR REPLACE FUNCTION deptconsumptiondetl_consumed() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign numeric := CASE TG_OP WHEN 'INSERT' THEN -1 ELSE 1 END;
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno),
            v_sign * coalesce(NEW.dcn_qty, 0), v_sign * coalesce(NEW.dcn_loose, 0),
            (SELECT itn_breakqty FROM meddesc WHERE it_code = NEW.it_code), false);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER deptconsumptiondetl_consumed AFTER INSERT ON deptconsumptiondetl
    FOR EACH ROW WHEN (coalesce(NEW.dcc_cancel, 'N') = 'N') EXECUTE FUNCTION deptconsumptiondetl_consumed();
CREATE OR REPLACE TRIGGER deptconsumptiondetl_cancelled AFTER UPDATE OF dcc_cancel ON deptconsumptiondetl
    FOR EACH ROW WHEN (NEW.dcc_cancel = 'Y' AND OLD.dcc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION deptconsumptiondetl_consumed();

-- A return to the store leaves a stock-keeping outlet as it is written and comes into the store once marked;
-- its cancellation puts it back in the outlet (and takes it out of the store, had it been marked).
CREATE OR REPLACE FUNCTION storeretdetl_returned() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := coalesce(NEW.sdn_qty, 0);
    v_outlet jsonb := jsonb_build_object('ou_code', NEW.ou_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno);
    v_store jsonb := jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.sdc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack,
                'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode);
BEGIN
    IF TG_OP = 'INSERT' THEN
        IF coalesce(NEW.smc_cancel, 'N') = 'Y' THEN RETURN NULL; END IF;
        IF NEW.ouc_stock = 'Y' THEN
            PERFORM phamedstock_move(v_outlet, -v_qty, 0, 1, false);
        END IF;
    ELSIF NEW.smc_cancel = 'Y' AND OLD.smc_cancel IS DISTINCT FROM 'Y' THEN
        IF NEW.ouc_stock = 'Y' THEN
            PERFORM phamedstock_move(v_outlet, v_qty, 0, 1, false);
        END IF;
        IF OLD.smc_mark = 'Y' THEN
            PERFORM pstmedstock_move(v_store, -v_qty, false);
        END IF;
        RETURN NULL;
    END IF;
    IF NEW.smc_mark = 'Y' AND coalesce(NEW.smc_cancel, 'N') = 'N' AND (TG_OP = 'INSERT' OR OLD.smc_mark IS DISTINCT FROM 'Y') THEN
        PERFORM pstmedstock_move(v_store, v_qty, true);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER storeretdetl_returned AFTER INSERT OR UPDATE OF smc_mark, smc_cancel ON storeretdetl
    FOR EACH ROW EXECUTE FUNCTION storeretdetl_returned();

-- A production takes its ingredient batches out of the outlet and brings the product into it as a batch of its own.
CREATE OR REPLACE FUNCTION productiondetl_taken() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno),
            -coalesce(NEW.pdn_qty, 0), -coalesce(NEW.pdn_loose, 0), (SELECT itn_breakqty FROM meddesc WHERE it_code = NEW.it_code), false);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER productiondetl_taken AFTER INSERT ON productiondetl
    FOR EACH ROW WHEN (coalesce(NEW.pmc_cancel, 'N') = 'N') EXECUTE FUNCTION productiondetl_taken();

CREATE OR REPLACE FUNCTION productionmast_produced() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.pmc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', 'M', 'itc_docno', NEW.pm_slno, 'itc_slno', '1', 'itd_docdt', NEW.pmd_date, 'itc_batchno', NEW.pmc_batchno,
                'itd_expdate', NEW.pmd_expdate, 'itn_mrp', NEW.pmn_mrp, 'itn_originalmrp', NEW.itn_originalmrp, 'itc_mrptype', NEW.pmc_mrptype,
                'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack, 'itn_strip', NEW.itn_strip, 'tx_code', NEW.tx_code),
            coalesce(NEW.pmn_qty, 0), 0, 1, true);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER productionmast_produced AFTER INSERT ON productionmast
    FOR EACH ROW WHEN (coalesce(NEW.pmc_cancel, 'N') = 'N') EXECUTE FUNCTION productionmast_produced();

-- A department return's cancellation reverses deptretdetl_returned.
CREATE OR REPLACE TRIGGER deptretdetl_cancelled AFTER UPDATE OF drc_cancel ON deptretdetl
    FOR EACH ROW WHEN (NEW.drc_cancel = 'Y' AND OLD.drc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION deptretdetl_returned();

-- ---------------------------------------------------------------- opening stock, temporary GRNs, cancellations
-- Opening stock comes into its own batch (ITC_DOCTYPE 'O', ITC_DOCNO, ITC_SLNO) as the line is written; an edit
-- (the code allows it while the batch still holds the opening) moves the difference, a deleted line takes it out:
--   PSTMEDSTOP into the store (PSTMEDSTOCK, PSTMEDDETL.ITN_QOH): PharmacyStoreDAL.OpeningStock SaveOpeningStock
--   PHAMEDSTOP into the outlet (PHAMEDSTOCK, PHAMEDDETL.ITN_QOH; units and loose pieces, MEDDESC.ITN_BREAKQTY
--     pieces a unit): IndentDAL.SaveOpeningStock SaveOpeningStock
-- A temporary GRN line (GRNDETL, PharmacyStoreDAL.StoreIssueGRNAndClaimSaves SaveTemporaryGRN) holds GRN_ACTQTY/GRN_ACTFREE in units and
--   comes into the store as the batch ITC_DOCTYPE 'G', ITC_DOCNO = GRC_SLNO, ITC_SLNO (PharmacyStoreDAL.TemporaryGRNMasterAndBarcode
--   GenerateBarcode reads it); out again when cancelled (GRC_CANCEL 'Y', PharmacyStoreDAL.TemporaryGRNCancel CancelTemporaryGRN).
-- GRNDETL.GRN_MRKQTY/GRN_MRKFREE: what final GRN lines took of it (PURDETL PDC_TYPE 'G', PDC_DOCNO = GRC_SLNO,
--   PDC_DOCSLNO = ITC_SLNO, as PharmacyStoreDAL.ReturnDetailsAndSupplierOffers reads them), in units: PharmacyStoreDAL.StoreIssueGRNAndClaimSaves SaveGRN; given back
--   when the GRN line is cancelled.
-- A cancelled GRN line (PDC_CANCEL 'Y', PharmacyStoreDAL.GRNCancel CancelGRN) reverses purdetl_received: the order's
--   supplied quantity and the store batch.
-- A cancelled store issue line (SIC_CANCEL 'Y', PharmacyStoreDAL.StoreIssueCancelAndReturnList CancelIssuetoStore, .DirectIssueCancelAndQuotations CancelDirectIssuetoOutlet)
--   comes back into the store batch and, where it had been received (SIC_MARK 'Y', OUC_STOCK 'Y'), leaves the outlet.
CREATE OR REPLACE FUNCTION pstmedstop_opened() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' THEN
        PERFORM pstmedstock_move(jsonb_build_object('st_code', OLD.st_code, 'it_code', OLD.it_code, 'itc_doctype', OLD.itc_doctype,
                    'itc_docno', OLD.itc_docno, 'itc_slno', OLD.itc_slno), -coalesce(OLD.itn_qty, 0), false);
    END IF;
    IF TG_OP <> 'DELETE' THEN
        PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.stc_mhcode, 'it_code', NEW.it_code,
                    'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.itd_docdt,
                    'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                    'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack,
                    'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code),
                coalesce(NEW.itn_qty, 0), true);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER pstmedstop_opened AFTER INSERT OR UPDATE OR DELETE ON pstmedstop
    FOR EACH ROW EXECUTE FUNCTION pstmedstop_opened();

CREATE OR REPLACE FUNCTION phamedstop_opened() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    IF TG_OP <> 'INSERT' THEN
        PERFORM phamedstock_move(jsonb_build_object('ou_code', OLD.ou_code, 'it_code', OLD.it_code, 'itc_doctype', OLD.itc_doctype,
                    'itc_docno', OLD.itc_docno, 'itc_slno', OLD.itc_slno), -coalesce(OLD.itn_qty, 0), -coalesce(OLD.itn_loose, 0),
                (SELECT itn_breakqty FROM meddesc WHERE it_code = OLD.it_code), false);
    END IF;
    IF TG_OP <> 'DELETE' THEN
        PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.phc_mhcode, 'phc_stcode', NEW.psc_stcode,
                    'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno,
                    'itd_docdt', NEW.itd_docdt, 'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp,
                    'itn_originalmrp', NEW.itn_originalmrp, 'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype,
                    'itn_prate', NEW.itn_prate, 'itn_pack', NEW.itn_pack, 'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code,
                    'tx_code', NEW.tx_code),
                coalesce(NEW.itn_qty, 0), coalesce(NEW.itn_loose, 0), (SELECT itn_breakqty FROM meddesc WHERE it_code = NEW.it_code), true);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER phamedstop_opened AFTER INSERT OR UPDATE OR DELETE ON phamedstop
    FOR EACH ROW EXECUTE FUNCTION phamedstop_opened();

-- A temporary GRN line holds its quantity and free quantity in units.
CREATE OR REPLACE FUNCTION grndetl_units() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.grn_actqty := stock_units(NEW.grn_qty, NEW.itc_purtype, NEW.itn_pack, NEW.itn_strip);
    NEW.grn_actfree := stock_units(NEW.grn_free, NEW.itc_fretype, NEW.itn_pack, NEW.itn_strip);
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER grndetl_units BEFORE INSERT ON grndetl FOR EACH ROW EXECUTE FUNCTION grndetl_units();

-- ... comes into the store as it is written, and leaves when it is cancelled.
CREATE OR REPLACE FUNCTION grndetl_received() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := coalesce(NEW.grn_actqty, 0) + coalesce(NEW.grn_actfree, 0);
BEGIN
    PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'psc_mhcode', NEW.grc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', 'G', 'itc_docno', NEW.grc_slno, 'itc_slno', NEW.itc_slno, 'itd_docdt', NEW.grd_date,
                'itc_batchno', NEW.itc_batchno, 'itd_expdate', NEW.itd_expdate, 'itn_mrp', NEW.itn_mrp, 'itn_originalmrp', NEW.itn_originalmrp,
                'itc_mrptype', NEW.itc_mrptype, 'itc_purtype', NEW.itc_purtype, 'itn_prate', NEW.grn_rate, 'itn_pack', NEW.itn_pack,
                'itn_strip', NEW.itn_strip, 'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode),
            CASE TG_OP WHEN 'INSERT' THEN v_qty ELSE -v_qty END, TG_OP = 'INSERT');
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER grndetl_received AFTER INSERT ON grndetl
    FOR EACH ROW WHEN (coalesce(NEW.grc_cancel, 'N') = 'N') EXECUTE FUNCTION grndetl_received();
CREATE OR REPLACE TRIGGER grndetl_cancelled AFTER UPDATE OF grc_cancel ON grndetl
    FOR EACH ROW WHEN (NEW.grc_cancel = 'Y' AND OLD.grc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION grndetl_received();

-- A final GRN line that takes a temporary GRN's line marks it taken, and gives it back when cancelled.
CREATE OR REPLACE FUNCTION purdetl_grn_marked() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_sign numeric := CASE TG_OP WHEN 'INSERT' THEN 1 ELSE -1 END;
BEGIN
    UPDATE grndetl SET grn_mrkqty = coalesce(grn_mrkqty, 0) + v_sign * stock_units(NEW.pdn_qty, NEW.itc_purtype, NEW.itn_pack, NEW.itn_strip),
                       grn_mrkfree = coalesce(grn_mrkfree, 0) + v_sign * stock_units(NEW.pdn_free, NEW.itc_fretype, NEW.itn_pack, NEW.itn_strip)
     WHERE grc_slno = NEW.pdc_docno AND itc_slno = NEW.pdc_docslno AND it_code = NEW.it_code;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER purdetl_grn_marked AFTER INSERT ON purdetl
    FOR EACH ROW WHEN (NEW.pdc_type = 'G' AND coalesce(NEW.pdc_cancel, 'N') = 'N') EXECUTE FUNCTION purdetl_grn_marked();
CREATE OR REPLACE TRIGGER purdetl_grn_unmarked AFTER UPDATE OF pdc_cancel ON purdetl
    FOR EACH ROW WHEN (NEW.pdc_type = 'G' AND NEW.pdc_cancel = 'Y' AND OLD.pdc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION purdetl_grn_marked();

-- A cancelled issue line comes back into the store, and out of the outlet that had received it.
CREATE OR REPLACE FUNCTION sismeddetl_cancelled() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno), coalesce(NEW.sin_qty, 0), false);
    IF NEW.ouc_stock = 'Y' AND NEW.sic_mark = 'Y' THEN
        PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'it_code', NEW.it_code, 'itc_doctype', NEW.itc_doctype,
                    'itc_docno', NEW.itc_docno, 'itc_slno', NEW.itc_slno), -coalesce(NEW.sin_qty, 0), 0, 1, false);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER sismeddetl_cancelled AFTER UPDATE OF sic_cancel ON sismeddetl
    FOR EACH ROW WHEN (NEW.sic_cancel = 'Y' AND OLD.sic_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION sismeddetl_cancelled();
