-- FN_GETAGECODE(test, sex, years, months, days): the age group (AG_CODE) whose normal range of the
-- test applies to a patient of that age (LabResultDAL.GetAgeCategory; GetNormalRange then reads
-- NORMVALUE by test and this code). A test's NORMVALUE rows each cover ages up to AGC_LIMIT in the
-- unit AGC_AGETYPE (D days, M months, Y years), read in the order LabResultDAL lists them (type,
-- then limit): the first whose limit the age, in completed units of that type, does not pass.
-- A row holds both sexes' ranges, so the sex does not pick the group. NULL when none fits.
CREATE OR REPLACE FUNCTION fn_getagecode(p_pdcode text, p_sex text, p_years numeric, p_months numeric, p_days numeric)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT ag_code FROM normvalue
     WHERE pd_code = p_pdcode AND agc_limit ~ '^\s*[0-9]+(\.[0-9]+)?\s*$'
       AND agc_limit::numeric >= CASE upper(agc_agetype)
                                   WHEN 'D' THEN p_years * 365 + p_months * 30 + p_days
                                   WHEN 'M' THEN p_years * 12 + p_months
                                   ELSE p_years END
     ORDER BY agc_agetype, agc_limit::numeric LIMIT 1
$$;
