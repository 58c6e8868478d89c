-- GEN_VSCSLNO: the next VISITMAST.VSC_SLNO (registration, care desk new registration and
-- revisit), given the year and the hospital: hospital || yy || a 6-digit running number (the
-- first-commit callers put the hospital code over the first two characters again).
CREATE OR REPLACE FUNCTION gen_vscslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(vsc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM visitmast
     WHERE vsc_slno LIKE v_prefix || '%' AND length(vsc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
