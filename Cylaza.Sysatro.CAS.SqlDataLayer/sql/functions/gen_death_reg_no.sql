-- GEN_DEATH_REG_NO: the next death register number DEATHREGMAST.DR_NO, a running number per
-- hospital (IPAdmissionDAL passes the hospital); DeathDetailsDAL.SaveDeath calls it without an
-- argument (counted over all hospitals then).
CREATE OR REPLACE FUNCTION gen_death_reg_no(p_mhcode text DEFAULT NULL)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(dr_no::numeric), 0) + 1)::text
      FROM deathregmast
     WHERE (p_mhcode IS NULL OR drc_mhcode = p_mhcode) AND dr_no ~ '^[0-9]+$'
$$;
