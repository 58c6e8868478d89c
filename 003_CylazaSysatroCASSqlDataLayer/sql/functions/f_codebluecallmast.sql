-- F_CODEBLUECALLMAST: the next CODEBLUECALLMAST.CBC_SLNO (CACodeBlueDAL SaveCodeBlueCall), given
-- the year and the hospital: hospital || yy || a 6-digit running number, the form of the caller's
-- own fallback (hoCode || yy || '000001').
CREATE OR REPLACE FUNCTION f_codebluecallmast(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(cbc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM codebluecallmast
     WHERE cbc_slno LIKE v_prefix || '%' AND length(cbc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
