-- FN_SUBGLOBASSES_SLNO: the next SUBGLOBALASSESSSCORE.SAC_SLNO (SubGlobalAssessScoreDAL.Save),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_subglobasses_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(sac_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM subglobalassessscore
     WHERE sac_slno LIKE v_prefix || '%' AND length(sac_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
