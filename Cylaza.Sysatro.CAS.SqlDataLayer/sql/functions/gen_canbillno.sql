-- GEN_CANBILLNO: the next canteen bill number CANBILLMAST.CM_NO of an outlet (DietMarkDAL,
-- DietaryBillingDAL.GetBillno), six digits as the callers' fallback "000001".
CREATE OR REPLACE FUNCTION gen_canbillno(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(cm_no::numeric), 0) + 1)::text, 6, '0')
      FROM canbillmast
     WHERE ou_code IS NOT DISTINCT FROM p_oucode AND cm_no ~ '^[0-9]+$'
$$;
