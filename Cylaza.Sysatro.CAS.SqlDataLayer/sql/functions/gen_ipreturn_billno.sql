-- GEN_IPRETURN_BILLNO: the next IPREFUNDMAST.RI_NO, the credit note's bill number
-- (IPcreditnoteDAL.GET_RINO), given its type (RIC_CACR: C cash, R credit) and the hospital: the
-- type letter || a 6-digit number running per type and hospital.
CREATE OR REPLACE FUNCTION gen_ipreturn_billno(p_type text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_type, '');
    v_last numeric;
BEGIN
    SELECT max(substr(ri_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM iprefundmast
     WHERE ri_no LIKE v_prefix || '%' AND length(ri_no) = length(v_prefix) + 6
       AND substr(ri_no, length(v_prefix) + 1) ~ '^[0-9]+$'
       AND ric_cacr IS NOT DISTINCT FROM p_type AND mh_code IS NOT DISTINCT FROM p_mhcode;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
