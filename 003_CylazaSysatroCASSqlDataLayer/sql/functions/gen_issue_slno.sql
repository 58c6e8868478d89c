-- GEN_ISSUE_SLNO: the next DEPTISSUEMAST.IMC_SLNO (DepartmentIssueDAL.SaveDepatmentIssue), given the
-- year (a number) and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_issue_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('deptissuemast', 'imc_slno', coalesce(p_year::text, '') || coalesce(p_mhcode, '')) $$;
