-- GEN_CAN_SLNO: the next canteen bill serial CANBILLMAST.CMC_SLNO (DietMarkDAL, DietaryBillingDAL),
-- given the year (a number) and the hospital: hospital || yy || a 6-digit running number, the form
-- the callers fall back to (hoCode & yy & "000001").
CREATE OR REPLACE FUNCTION gen_can_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('canbillmast', 'cmc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
