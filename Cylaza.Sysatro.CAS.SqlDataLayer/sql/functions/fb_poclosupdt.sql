-- FB_POCLOSUPDT(purchase order serial): recomputes whether the purchase order is closed after a
-- receipt against it is saved or cancelled (PharmacyStoreDAL SaveGRN and SaveTemporaryGRN,
-- PharmacyStoreDAL.GRNCancel purchase cancel, PharmacyStoreDAL.PendingPOAndRerequestQty, each in a PL/SQL block that ignores
-- the answer): PORDMAST.POC_CLOSE 'Y' when every ordered item (PORDDETL, quantity less the
-- cancelled) has come in on live purchase lines (PURDETL, PDC_TYPE 'P') and temporary GRN lines
-- (GRNDETL, GRC_TYPE 'P') that name the order, else 'N'. Returns 1 when closed, else 0.
CREATE OR REPLACE FUNCTION fb_poclosupdt(p_pocslno text) RETURNS numeric LANGUAGE plpgsql AS $$
DECLARE
    v_close text;
BEGIN
    SELECT CASE WHEN bool_and(coalesce(o.pdn_qty, 0) - coalesce(o.pon_canqty, 0)
                              <= coalesce((SELECT sum(p.pdn_qty) FROM purdetl p WHERE p.pdc_type = 'P' AND p.pdc_docno = p_pocslno
                                              AND p.it_code = o.it_code AND coalesce(p.pdc_cancel, 'N') = 'N'), 0)
                               + coalesce((SELECT sum(g.grn_qty) FROM grndetl g WHERE g.grc_type = 'P' AND g.grc_docno = p_pocslno
                                              AND g.it_code = o.it_code AND coalesce(g.grc_cancel, 'N') = 'N'), 0))
                THEN 'Y' ELSE 'N' END
      INTO v_close FROM porddetl o WHERE o.poc_slno = p_pocslno AND coalesce(o.poc_cancel, 'N') = 'N';
    UPDATE pordmast SET poc_close = v_close WHERE poc_slno = p_pocslno;
    RETURN CASE v_close WHEN 'Y' THEN 1 ELSE 0 END;
END $$;
