-- FN_CHARTMOVEMENT_SLNO: the next CHARTMOVEMENT.CMC_SLNO (ChartmovementDAL/MRDChartInDAL/MRDChartInListDAL
-- GetSLNO), given the year and the hospital: year || hospital || a 6-digit running number, so that
-- MAX(cmc_slno) is the newest one.
CREATE OR REPLACE FUNCTION fn_chartmovement_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(cmc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM chartmovement
     WHERE cmc_slno LIKE v_prefix || '%' AND length(cmc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
