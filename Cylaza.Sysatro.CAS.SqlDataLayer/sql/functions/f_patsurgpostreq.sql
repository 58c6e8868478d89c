-- F_PATSURGPOSTREQ(year, hospital): the next PATSURGPOSTREQ.PSC_SLNO (PostponeSurgeryScheduleDAL.
-- PostponePreponeSurgSchedule), the year followed by the hospital's running number of that year
-- as 6 digits (year || '000001' for the first, the caller's own fallback).
CREATE OR REPLACE FUNCTION f_patsurgpostreq(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patsurgpostreq', 'psc_slno', p_year::text, 'mh_code', p_mhcode) $$;
