-- GEN_PST_STKADJ: the next store stock adjustment serial STKADJPST.ST_SLNO (PharmacyStoreDAL
-- SaveStockAdjustment, SaveMultipleStockAdjustment, and SaveStockVerification, which takes one for
-- a new item's document number and another for its adjustment row before inserting), given the
-- year and the hospital: year || hospital || a 6-digit running number, each call a new one
-- (NEXT_SERIAL_KEPT, counter 'PST'/'STA').
CREATE OR REPLACE FUNCTION gen_pst_stkadj(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT next_serial_kept('stkadjpst', 'st_slno', p_year::text || coalesce(p_mhcode, ''), 'PST', 'STA', p_year::text, p_mhcode)
$$;
