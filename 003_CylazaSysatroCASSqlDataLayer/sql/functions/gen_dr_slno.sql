-- GEN_DR_SLNO: the next DEATHREGMAST.DR_SLNO (DeathDetailsDAL.SaveDeath, DischargeEntryDAL,
-- IPAdmissionDAL), given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_dr_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(dr_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM deathregmast
     WHERE dr_slno LIKE v_prefix || '%' AND length(dr_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
