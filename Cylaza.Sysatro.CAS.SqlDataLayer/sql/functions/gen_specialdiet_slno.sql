-- GEN_SPECIALDIET_SLNO: the next SPECIALDIET.SD_SLNO of an NPO / diet restart order
-- (InPatDietBookingDAL InsertDietRequest, SaveRestart, SaveNpo), given the year only: year || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_specialdiet_slno(p_year numeric)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('specialdiet', 'sd_slno', p_year::text) $$;
