-- GEN_MEDPRODUCTION: the next PRODUCTIONMAST.PM_SLNO (MedProductionDAL.Save, which writes it on the
-- master and every PRODUCTIONDETL row), given the year: year || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_medproduction(p_year text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(substr(pm_slno, length(p_year) + 1)::numeric) INTO v_last
      FROM productionmast
     WHERE pm_slno LIKE p_year || '%' AND length(pm_slno) = length(p_year) + 6;
    RETURN p_year || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
