-- GEN_LEADMGMT_SLNO: the next MKLEAD.LDC_SLNO (LeadManagementDAL SaveLeadStatus), given the year
-- and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_leadmgmt_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(ldc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM mklead
     WHERE ldc_slno LIKE v_prefix || '%' AND length(ldc_slno) = length(v_prefix) + 6
       AND substr(ldc_slno, length(v_prefix) + 1) ~ '^[0-9]+$';
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
