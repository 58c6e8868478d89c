-- Purchase and stock quantities the code reads and never moves (the Oracle side kept them as the rows were written):
--   PORDDETL.PON_ACTQTY/PON_ACTFREE (what a line orders): PharmacyStoreDAL.17/.39/.53/.67 purchase orders
--   PORDDETL.PDN_SUPQTY/PDN_SUPFRQTY (what receipts supplied) and the store's stock (PSTMEDSTOCK batch row
--     ITC_DOCTYPE 'P', ITC_DOCNO = PUC_SLNO, ITC_SLNO; PSTMEDDETL.ITN_QOH): PURDETL, PharmacyStoreDAL.94 SaveGRN,
--     .76 SavePendingTranferredStock
--   out of the store and, once received (SIC_MARK 'Y'), into an outlet that keeps stock (OUC_STOCK 'Y';
--     PHAMEDSTOCK batch row under the same keys, PHAMEDDETL.ITN_QOH): SISMEDDETL, PharmacyStoreDAL.94
--     SaveStoreIssue, .58/.77; marked by SRMarkingDAL, IndentDAL.12, CAIssueMarkingDAL
--   out of the outlet: PBILLDETL, PharmacyDAL.31 SaveBilling, IPIssuetoPatientsDAL.2 SaveIssueToPatient
--   back into the outlet: DEPTRETDETL (ITC_SLNO kept in DRC_NO), PharmacyDAL.31 SaveDepartmentReturn
-- Quantities are in units: a purchase line's quantity is boxes ('B', pack x strip units), packs ('P', strip
-- units) or units ('N'), as the code's reads convert it (PharmacyStoreDAL.26/.88); a null or 0 pack or strip is 1.
CREATE OR REPLACE FUNCTION stock_units(p_qty numeric, p_type text, p_pack numeric, p_strip numeric) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$
    SELECT coalesce(p_qty, 0) * CASE coalesce(p_type, 'N') WHEN 'B' THEN coalesce(nullif(p_pack, 0), 1) * coalesce(nullif(p_strip, 0), 1)
                                                           WHEN 'P' THEN coalesce(nullif(p_strip, 0), 1) ELSE 1 END
$$;

-- LOOSE_ADD: whole units and loose pieces (p_break pieces a unit) after adding some; with loose pieces moved,
-- the loose count borrows from or carries into the units, as the outlet shows them (PharmacyDAL.7 GetMedicineList).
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
-- what comes in creates the rows it does not find.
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
        INSERT INTO phamedstock VALUES (b.*);
    END IF;
    UPDATE phameddetl SET (itn_qoh, itn_losse) = (SELECT * FROM loose_add(itn_qoh, itn_losse, p_qty, p_loose, p_break))
     WHERE ou_code = b.ou_code AND it_code = b.it_code;
    IF NOT FOUND AND p_in THEN
        INSERT INTO phameddetl (ou_code, it_code, phc_mhcode, itn_qoh, itn_losse) VALUES (b.ou_code, b.it_code, b.phc_mhcode, p_qty, p_loose);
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
-- line ('G', whose stock is keyed by the GRN), comes into the store as its own batch.
CREATE OR REPLACE FUNCTION purdetl_received() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := stock_units(NEW.pdn_qty, NEW.itc_purtype, NEW.itn_pack, NEW.itn_strip);
    v_free numeric := stock_units(NEW.pdn_free, NEW.itc_fretype, NEW.itn_pack, NEW.itn_strip);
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
                v_qty + v_free, true);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER purdetl_received AFTER INSERT ON purdetl
    FOR EACH ROW WHEN (coalesce(NEW.pdc_cancel, 'N') = 'N') EXECUTE FUNCTION purdetl_received();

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

-- A department's return comes back into the outlet's batch.
CREATE OR REPLACE FUNCTION deptretdetl_returned() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM phamedstock_move(jsonb_build_object('ou_code', NEW.ou_code, 'phc_mhcode', NEW.ddc_mhcode, 'it_code', NEW.it_code,
                'itc_doctype', NEW.itc_doctype, 'itc_docno', NEW.itc_docno, 'itc_slno', NEW.drc_no, 'itc_batchno', NEW.drc_batchno,
                'itd_expdate', NEW.drd_expdate, 'itn_mrp', NEW.drn_mrp, 'itn_originalmrp', NEW.itn_originalmrp, 'itc_mrptype', NEW.drc_mrptype,
                'itc_purtype', NEW.drc_purtype, 'itn_prate', NEW.drn_prate, 'itn_pack', NEW.drn_pack, 'itn_strip', NEW.drn_strip,
                'su_code', NEW.su_code, 'tx_code', NEW.tx_code, 'pdn_barcode', NEW.pdn_barcode),
            coalesce(NEW.drn_qty, 0), 0, 1, true);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER deptretdetl_returned AFTER INSERT ON deptretdetl
    FOR EACH ROW WHEN (coalesce(NEW.drc_cancel, 'N') = 'N') EXECUTE FUNCTION deptretdetl_returned();

-- ---------------------------------------------------------------- opening stock, temporary GRNs, cancellations (issue 28)
-- Opening stock comes into its own batch (ITC_DOCTYPE 'O', ITC_DOCNO, ITC_SLNO) as the line is written; an edit
-- (the code allows it while the batch still holds the opening) moves the difference, a deleted line takes it out:
--   PSTMEDSTOP into the store (PSTMEDSTOCK, PSTMEDDETL.ITN_QOH): PharmacyStoreDAL.10 SaveOpeningStock
--   PHAMEDSTOP into the outlet (PHAMEDSTOCK, PHAMEDDETL.ITN_QOH; units and loose pieces, MEDDESC.ITN_BREAKQTY
--     pieces a unit): IndentDAL.29 SaveOpeningStock
-- A temporary GRN line (GRNDETL, PharmacyStoreDAL.94 SaveTemporaryGRN) holds GRN_ACTQTY/GRN_ACTFREE in units and
--   comes into the store as the batch ITC_DOCTYPE 'G', ITC_DOCNO = GRC_SLNO, ITC_SLNO (PharmacyStoreDAL.31
--   GenerateBarcode reads it); out again when cancelled (GRC_CANCEL 'Y', PharmacyStoreDAL.32 CancelTemporaryGRN).
-- GRNDETL.GRN_MRKQTY/GRN_MRKFREE: what final GRN lines took of it (PURDETL PDC_TYPE 'G', PDC_DOCNO = GRC_SLNO,
--   PDC_DOCSLNO = ITC_SLNO, as PharmacyStoreDAL.82 reads them), in units: PharmacyStoreDAL.94 SaveGRN; given back
--   when the GRN line is cancelled.
-- A cancelled GRN line (PDC_CANCEL 'Y', PharmacyStoreDAL.33 CancelGRN) reverses purdetl_received: the order's
--   supplied quantity and the store batch.
-- A cancelled store issue line (SIC_CANCEL 'Y', PharmacyStoreDAL.24 CancelIssuetoStore, .34 CancelDirectIssuetoOutlet)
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
                    'tx_code', NEW.tx_code, 'itn_loose', coalesce(NEW.itn_loose, 0)),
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

-- A cancelled receipt line takes back what purdetl_received moved.
CREATE OR REPLACE FUNCTION purdetl_cancelled() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_qty numeric := stock_units(NEW.pdn_qty, NEW.itc_purtype, NEW.itn_pack, NEW.itn_strip);
    v_free numeric := stock_units(NEW.pdn_free, NEW.itc_fretype, NEW.itn_pack, NEW.itn_strip);
BEGIN
    IF NEW.pdc_type = 'P' THEN
        UPDATE porddetl SET pdn_supqty = coalesce(pdn_supqty, 0) - v_qty, pdn_supfrqty = coalesce(pdn_supfrqty, 0) - v_free
         WHERE poc_slno = NEW.pdc_docno AND it_code = NEW.it_code AND coalesce(poc_cancel, 'N') = 'N';
    END IF;
    IF coalesce(NEW.pdc_type, ' ') <> 'G' THEN
        PERFORM pstmedstock_move(jsonb_build_object('st_code', NEW.st_code, 'it_code', NEW.it_code, 'itc_doctype', 'P',
                    'itc_docno', NEW.puc_slno, 'itc_slno', NEW.itc_slno), -(v_qty + v_free), false);
    END IF;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER purdetl_cancelled AFTER UPDATE OF pdc_cancel ON purdetl
    FOR EACH ROW WHEN (NEW.pdc_cancel = 'Y' AND OLD.pdc_cancel IS DISTINCT FROM 'Y') EXECUTE FUNCTION purdetl_cancelled();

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
