-- GEN_PHADAMAGE_SLNO: the next PHADAMAST.DMC_SLNO (DamageDAL.InsertDamageEntryForOutLet), given the
-- year of the entry and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_phadamage_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(dmc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM phadamast
     WHERE dmc_slno LIKE v_prefix || '%' AND length(dmc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
