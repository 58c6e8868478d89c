-- GEN_DEATH_REG_NO: the next death register number DEATHREGMAST.DR_NO, a running number per
-- hospital (IPAdmissionDAL passes the hospital); DeathDetailsDAL.SaveDeath calls it without an
-- argument (counted over all hospitals then).
CREATE OR REPLACE FUNCTION gen_death_reg_no(p_mhcode text DEFAULT NULL)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(dr_no::numeric) INTO v_last
      FROM deathregmast
     WHERE (p_mhcode IS NULL OR drc_mhcode = p_mhcode) AND dr_no ~ '^[0-9]+$';
    RETURN (coalesce(v_last, 0) + 1)::text;
END $$;
