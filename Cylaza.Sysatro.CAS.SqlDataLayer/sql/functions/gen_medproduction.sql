-- GEN_MEDPRODUCTION: the next PRODUCTIONMAST.PM_SLNO (MedProductionDAL.Save, which writes it on the
-- master and every PRODUCTIONDETL row), given the year: year || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_medproduction(p_year text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('productionmast', 'pm_slno', p_year) $$;
