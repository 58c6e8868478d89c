-- GEN_ISSUE_NO: the next department issue number DEPTISSUEMAST.IM_NO of an issuing outlet
-- (DepartmentIssueDAL.GenerateIssueNo), a running number per outlet.
CREATE OR REPLACE FUNCTION gen_issue_no(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(im_no::numeric), 0) + 1)::text
      FROM deptissuemast
     WHERE ou_code = p_oucode AND im_no ~ '^[0-9]+$'
$$;
