-- GEN_CANBILLNO: the next canteen bill number CANBILLMAST.CM_NO of an outlet (DietMarkDAL,
-- DietaryBillingDAL.GetBillno), six digits as the callers' fallback "000001".
CREATE OR REPLACE FUNCTION gen_canbillno(p_oucode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(cm_no::numeric) INTO v_last
      FROM canbillmast
     WHERE ou_code IS NOT DISTINCT FROM p_oucode AND cm_no ~ '^[0-9]+$';
    RETURN lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
