-- FB_GRNCLOSUPDT(temporary GRN serial): recomputes whether the temporary GRN is closed after a
-- purchase against it is saved or cancelled (PharmacyStoreDAL SaveGRN, PharmacyStoreDAL.GRNCancel
-- purchase cancel, each in a PL/SQL block that ignores the answer): GRNMAST.GRC_CLOSED 'Y' when
-- every item of its live lines (GRNDETL) has come in on live purchase lines (PURDETL, PDC_TYPE
-- 'G') that name the GRN, else 'N'. Returns 1 when closed, else 0.
CREATE OR REPLACE FUNCTION fb_grnclosupdt(p_grcslno text) RETURNS numeric LANGUAGE plpgsql AS $$
DECLARE
    v_close text;
BEGIN
    SELECT CASE WHEN bool_and(coalesce(g.grn_qty, 0)
                              <= coalesce((SELECT sum(p.pdn_qty) FROM purdetl p WHERE p.pdc_type = 'G' AND p.pdc_docno = p_grcslno
                                              AND p.it_code = g.it_code AND coalesce(p.pdc_cancel, 'N') = 'N'), 0))
                THEN 'Y' ELSE 'N' END
      INTO v_close FROM grndetl g WHERE g.grc_slno = p_grcslno AND coalesce(g.grc_cancel, 'N') = 'N';
    UPDATE grnmast SET grc_closed = v_close WHERE grc_slno = p_grcslno;
    RETURN CASE v_close WHEN 'Y' THEN 1 ELSE 0 END;
END $$;
