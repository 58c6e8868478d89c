-- FN_SUBGLOBASSES_SLNO: the next SUBGLOBALASSESSSCORE.SAC_SLNO (SubGlobalAssessScoreDAL.Save),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_subglobasses_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('subglobalassessscore', 'sac_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
