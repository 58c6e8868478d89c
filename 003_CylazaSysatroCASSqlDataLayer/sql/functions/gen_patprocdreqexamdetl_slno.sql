-- GEN_PATPROCDREQEXAMDETL_SLNO: the next PATPROCDREQEXAMDETL.PE_SLNO (GraphicalRadiologyDAL.Save,
-- the radiology examinations ordered in a consultation), given the year (as a number) and the
-- hospital: year || a 6-digit running number, the form the caller falls back to (year || '000001').
CREATE OR REPLACE FUNCTION gen_patprocdreqexamdetl_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::integer::text;
    v_last numeric;
BEGIN
    SELECT max(substr(pe_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patprocdreqexamdetl
     WHERE pe_slno LIKE v_prefix || '%' AND length(pe_slno) = length(v_prefix) + 6 AND substr(pe_slno, length(v_prefix) + 1) ~ '^[0-9]+$';
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
