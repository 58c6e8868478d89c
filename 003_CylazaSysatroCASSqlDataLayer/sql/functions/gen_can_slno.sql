-- GEN_CAN_SLNO: the next canteen bill serial CANBILLMAST.CMC_SLNO (DietMarkDAL, DietaryBillingDAL),
-- given the year (a number) and the hospital: hospital || yy || a 6-digit running number, the form
-- the callers fall back to (hoCode & yy & "000001").
CREATE OR REPLACE FUNCTION gen_can_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(cmc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM canbillmast
     WHERE cmc_slno LIKE v_prefix || '%' AND length(cmc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
