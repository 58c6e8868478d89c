-- F_BLOODBAGRETMAST_SLNO: the next BLOODBAGRETMAST.BRC_SLNO (NSBloodReturnDAL.SaveBloodReturn),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_bloodbagretmast_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(brc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM bloodbagretmast
     WHERE brc_slno LIKE v_prefix || '%' AND length(brc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
