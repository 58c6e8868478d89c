-- GEN_SPECIALCARE_SLNO(year, hospital): the next SPECIALCAREDETL.SCC_SLNO, one special care
-- instruction ordered for an in-patient (SpecialCareInstructionsDAL): the year followed by a
-- 6-digit running number of the year, the form of the caller's own fallback (year || '000001').
-- The hospital is passed by the caller; the number runs across hospitals so that it stays unique.
CREATE OR REPLACE FUNCTION gen_specialcare_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('specialcaredetl', 'scc_slno', p_year::text) $$;
