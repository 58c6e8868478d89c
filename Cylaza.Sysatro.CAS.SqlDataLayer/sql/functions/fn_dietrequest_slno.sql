-- FN_DIETREQUEST_SLNO: the next DIETREQUEST.DRC_SLNO (DietRequestDAL.Save), given the year (a number)
-- and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_dietrequest_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dietrequest', 'drc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
