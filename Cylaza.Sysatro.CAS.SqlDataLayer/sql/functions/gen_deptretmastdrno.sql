-- GEN_DEPTRETMASTDRNO: the next department return number DEPTRETMAST.DR_NO of an outlet
-- (PharmacyDAL.GetDeptRetMastDrNo, SaveDepartmentReturn), a running number per outlet.
CREATE OR REPLACE FUNCTION gen_deptretmastdrno(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(dr_no::numeric), 0) + 1)::text
      FROM deptretmast
     WHERE ou_code = p_oucode AND dr_no ~ '^[0-9]+$'
$$;
