-- GEN_ISSUE_SLNO: the next DEPTISSUEMAST.IMC_SLNO (DepartmentIssueDAL.SaveDepatmentIssue), given the
-- year (a number) and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_issue_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year::text, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(imc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM deptissuemast
     WHERE imc_slno LIKE v_prefix || '%' AND length(imc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
