-- GEN_STRET_SLNO: the next STORERETMAST.SMC_SLNO of a store return (IndentDAL.InsertReturnRequest,
-- PharmacyStoreDAL SaveStoreReturn and SaveCanteenReturn), given the year and the hospital (which
-- IndentDAL leaves out unless the database is a central hospital's): year [|| hospital] || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_stret_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('storeretmast', 'smc_slno', p_year::text || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION gen_stret_slno(p_year numeric)
RETURNS text LANGUAGE sql AS $$ SELECT gen_stret_slno(p_year, NULL) $$;
