-- GEN_DIETMARK_SLNO: the next DIETMARKING.DM_SLNO (DietMarkDAL), given the year (a number) and the
-- hospital: hospital || yy || a 6-digit running number, the form the caller falls back to.
CREATE OR REPLACE FUNCTION gen_dietmark_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(dm_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM dietmarking
     WHERE dm_slno LIKE v_prefix || '%' AND length(dm_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
