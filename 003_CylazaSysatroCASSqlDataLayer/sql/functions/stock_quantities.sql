-- Purchase and stock quantities the code reads and never moves (the Oracle side kept them as the rows were written):
--   PORDDETL.PON_ACTQTY/PON_ACTFREE (what a line orders): PharmacyStoreDAL.17/.39/.53/.67 purchase orders
--   PORDDETL.PDN_SUPQTY/PDN_SUPFRQTY (what receipts supplied) and the store's stock (PSTMEDSTOCK batch row
--     ITC_DOCTYPE 'P', ITC_DOCNO = PUC_SLNO, ITC_SLNO; PSTMEDDETL.ITN_QOH): PURDETL, PharmacyStoreDAL.94 SaveGRN,
--     .76 SavePendingTranferredStock
--   out of the store and, once received (SIC_MARK 'Y'), into an outlet that keeps stock (OUC_STOCK 'Y';
--     PHAMEDSTOCK batch row under the same keys, PHAMEDDETL.ITN_QOH): SISMEDDETL, PharmacyStoreDAL.94
--     SaveStoreIssue, .58/.77; marked by SRMarkingDAL, IndentDAL.12, CAIssueMarkingDAL
--   out of the outlet: PBILLDETL, PharmacyDAL.31 SaveBilling, IPIssuetoPatientsDAL.2 SaveIssueToPatient
--   back into the outlet (and out of a department that keeps stock), DEPTISSUEDETL.IDN_RETQTY raised: DEPTRETDETL
--     (ITC_SLNO kept in DRC_NO), PharmacyDAL.31 SaveDepartmentReturn; cancelled by PharmacyDAL.18 DeleteDeptReturn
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
        INSERT INTO phameddetl (ou_code, it_code, phc_mhcode, itn_qoh) VALUES (b.ou_code, b.it_code, b.phc_mhcode, p_qty);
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

-- A department's return comes back into the outlet's batch and, from a department that keeps stock
-- (OUC_STOCK 'Y'), out of the department's own batch (DRC_OUCODE, the issue's keys), and raises the
-- returned quantity of the issue line it came from (DEPTISSUEDETL.IDN_RETQTY; PharmacyDAL.18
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

