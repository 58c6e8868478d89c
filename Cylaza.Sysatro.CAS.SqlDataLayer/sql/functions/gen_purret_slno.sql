-- GEN_PURRET_SLNO: the next PURETMAST.PRC_SLNO of a purchase return
-- (PharmacyStoreDAL.SavePurchaseReturn), given the year and the hospital: year || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_purret_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('puretmast', 'prc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
