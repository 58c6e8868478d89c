-- GEN_ISSUE_SLNO: the next DEPTISSUEMAST.IMC_SLNO (DepartmentIssueDAL.SaveDepatmentIssue,
-- IndentDAL.SaveDeptWiseIssue, CssdDAL.SaveReturnMarkedItems), given the year (a number) and the
-- hospital: year || hospital || a 6-digit running number; CssdDAL.SaveReturnMarkedItems leaves the
-- hospital out unless the database is a central hospital's (it then writes no IMC_MHCODE either):
-- year || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_issue_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('deptissuemast', 'imc_slno', coalesce(p_year::text, '') || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION gen_issue_slno(p_year numeric)
RETURNS text LANGUAGE sql AS $$ SELECT gen_issue_slno(p_year, NULL) $$;
