-- FN_STOCKVERIFICATIONST(year, hospital): the next STOCKVERIFICATIONST.STC_SLNO, one per verified
-- batch (PharmacyStoreDAL.SaveStockVerification, which inserts each batch's row before asking for
-- the next): year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_stockverificationst(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('stockverificationst', 'stc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
