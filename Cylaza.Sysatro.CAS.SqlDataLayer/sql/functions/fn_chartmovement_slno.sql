-- FN_CHARTMOVEMENT_SLNO: the next CHARTMOVEMENT.CMC_SLNO (ChartmovementDAL/MRDChartInDAL/MRDChartInListDAL
-- GetSLNO), given the year and the hospital: year || hospital || a 6-digit running number, so that
-- MAX(cmc_slno) is the newest one.
CREATE OR REPLACE FUNCTION fn_chartmovement_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('chartmovement', 'cmc_slno', p_year || coalesce(p_mhcode, '')) $$;
