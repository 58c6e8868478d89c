-- GEN_DR_SLNO: the next DEATHREGMAST.DR_SLNO (DeathDetailsDAL.SaveDeath, DischargeEntryDAL,
-- IPAdmissionDAL), given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_dr_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('deathregmast', 'dr_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
