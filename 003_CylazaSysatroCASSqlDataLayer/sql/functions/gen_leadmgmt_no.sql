-- GEN_LEADMGMT_NO: the next lead number MKLEAD.LDC_NO (LeadManagementDAL SaveLeadStatus), given
-- the financial year ('2627', sent as a number) and the hospital: the financial year || a 6-digit
-- running number within it for the hospital.
CREATE OR REPLACE FUNCTION gen_leadmgmt_no(p_finyear numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_finyear::text;
    v_last numeric;
BEGIN
    SELECT max(substr(ldc_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM mklead
     WHERE ldc_no LIKE v_prefix || '%' AND length(ldc_no) = length(v_prefix) + 6
       AND substr(ldc_no, length(v_prefix) + 1) ~ '^[0-9]+$'
       AND coalesce(ldc_mhcode, '') = coalesce(p_mhcode, '');
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
