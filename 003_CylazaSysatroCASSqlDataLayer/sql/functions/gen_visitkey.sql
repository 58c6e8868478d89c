-- GEN_VISITKEY: the next VISITKEY.VSC_SLNO for a visit date and hospital (OP billing, registration,
-- theatre, lab portal): hospital || yy of the visit date || a 6-digit running number. Callers put
-- the hospital code over the first two characters again.
CREATE OR REPLACE FUNCTION gen_visitkey(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || to_char(coalesce(p_date, localtimestamp), 'YY');
    v_last numeric;
BEGIN
    SELECT max(substr(vsc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM visitkey
     WHERE vsc_slno LIKE v_prefix || '%' AND length(vsc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
