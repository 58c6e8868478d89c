-- F_PATSURGPOSTREQ(year, hospital): the next PATSURGPOSTREQ.PSC_SLNO (PostponeSurgeryScheduleDAL.
-- PostponePreponeSurgSchedule), the year followed by the hospital's running number of that year
-- as 6 digits (year || '000001' for the first, the caller's own fallback).
CREATE OR REPLACE FUNCTION f_patsurgpostreq(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT p_year::text || lpad((coalesce(max(substr(psc_slno, 5)::numeric), 0) + 1)::text, 6, '0')
      FROM patsurgpostreq
     WHERE psc_slno LIKE p_year::text || '%' AND length(psc_slno) = 10 AND mh_code = p_mhcode
$$;
