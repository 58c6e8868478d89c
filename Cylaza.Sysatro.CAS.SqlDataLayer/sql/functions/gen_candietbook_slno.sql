-- GEN_CANDIETBOOK_SLNO: the next DIETBOOKINGMAST.DB_SLNO of an inpatient diet booking
-- (InPatDietBookingDAL.InsertDietRequest), given the year and the hospital: year || hospital || a
-- 6-digit running number, so that the newest is the largest (the DAL takes MAX(DB_SLNO) as the
-- latest booking).
CREATE OR REPLACE FUNCTION gen_candietbook_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dietbookingmast', 'db_slno', p_year || coalesce(p_mhcode, '')) $$;

-- The year as a number (DiatryDAL saveorupdatedietbookmast sends the current year, saveorupdatedietdetl 2015).
CREATE OR REPLACE FUNCTION gen_candietbook_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_candietbook_slno(p_year::text, p_mhcode) $$;
