-- F_BLOODBULKSALEMAST_SLNO: the next BLOODBULKSALEMAST.BSC_SLNO of a blood bulk sale (BloodBankDAL
-- SaveBulkSale), given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_bloodbulksalemast_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('bloodbulksalemast', 'bsc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
