-- FN_WASHREQSLNO(year, hospital): the next LL_WASHINGREQMAST.WRC_SLNO, the serial of a laundry
-- washing request (LaundryDAL.SaveWashingRequest, which passes the year as a number): year ||
-- hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_washreqslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ll_washingreqmast', 'wrc_slno', p_year::integer::text || coalesce(p_mhcode, '')) $$;
