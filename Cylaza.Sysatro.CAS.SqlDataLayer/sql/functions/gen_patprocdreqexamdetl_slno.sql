-- GEN_PATPROCDREQEXAMDETL_SLNO: the next PATPROCDREQEXAMDETL.PE_SLNO (GraphicalRadiologyDAL.Save,
-- the radiology examinations ordered in a consultation), given the year (as a number) and the
-- hospital: year || a 6-digit running number, the form the caller falls back to (year || '000001').
CREATE OR REPLACE FUNCTION gen_patprocdreqexamdetl_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patprocdreqexamdetl', 'pe_slno', p_year::integer::text) $$;
