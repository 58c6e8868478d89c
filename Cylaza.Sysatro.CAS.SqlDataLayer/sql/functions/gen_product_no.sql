-- GEN_PRODUCT_NO: the next PRODUCTIONMAST.PM_NO of an outlet (MedProductionDAL.GetProductNo/Save),
-- a 6-digit running number per outlet; the callers' own first number is '000001'.
CREATE OR REPLACE FUNCTION gen_product_no(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(pm_no::numeric), 0) + 1)::text, 6, '0')
      FROM productionmast
     WHERE ou_code = p_oucode AND pm_no ~ '^[0-9]+$'
$$;
