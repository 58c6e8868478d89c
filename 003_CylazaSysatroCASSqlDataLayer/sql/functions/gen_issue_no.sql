-- GEN_ISSUE_NO: the next department issue number DEPTISSUEMAST.IM_NO of an issuing outlet
-- (DepartmentIssueDAL.GenerateIssueNo), a running number per outlet.
CREATE OR REPLACE FUNCTION gen_issue_no(p_oucode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(im_no::numeric) INTO v_last
      FROM deptissuemast
     WHERE ou_code = p_oucode AND im_no ~ '^[0-9]+$';
    RETURN (coalesce(v_last, 0) + 1)::text;
END $$;
