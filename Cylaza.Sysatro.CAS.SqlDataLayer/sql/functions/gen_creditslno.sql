-- GEN_CREDITSLNO: the next CRNOTEMAST.CR_SLNO of a supplier return statement
-- (PharmacyStoreDAL.SaveReturnStatement), given the year and the hospital: year || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_creditslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('crnotemast', 'cr_slno', p_year::text || coalesce(p_mhcode, '')) $$;
