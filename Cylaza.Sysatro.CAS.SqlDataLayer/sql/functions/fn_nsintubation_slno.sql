-- FN_NSINTUBATION_SLNO: the next INTUBATIONDETAILS.ITC_SLNO (IntubationDetailsDAL
-- SaveIntubationDetails), given the year and the hospital: year || hospital || a 6-digit running
-- number.
CREATE OR REPLACE FUNCTION fn_nsintubation_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('intubationdetails', 'itc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
