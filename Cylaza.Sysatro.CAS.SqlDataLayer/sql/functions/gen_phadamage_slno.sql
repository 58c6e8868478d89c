-- GEN_PHADAMAGE_SLNO: the next PHADAMAST.DMC_SLNO (DamageDAL.InsertDamageEntryForOutLet; IndentDAL.DamageMedicine
-- SaveDamageMedicine, which passes the hospital only on a central-hospital database), given the year
-- of the entry [and the hospital]: year [|| hospital] || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_phadamage_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('phadamast', 'dmc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION gen_phadamage_slno(p_year text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_phadamage_slno(p_year, NULL) $$;
