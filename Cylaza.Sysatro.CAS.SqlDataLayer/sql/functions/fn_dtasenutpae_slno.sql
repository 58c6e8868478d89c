-- FN_DTASENUTPAE_SLNO: the next DTASSESSNUTRITIONPAEDIA.DNC_CODE
-- (DTNutritionAssesPaediatricsDAL.SaveNutritionAssessmentPaediatrics), given the year (a number)
-- and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_dtasenutpae_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dtassessnutritionpaedia', 'dnc_code', p_year::text || coalesce(p_mhcode, '')) $$;
