-- GEN_PRODUCT_NO: the next PRODUCTIONMAST.PM_NO of an outlet (MedProductionDAL.GetProductNo/Save),
-- a 6-digit running number per outlet; the callers' own first number is '000001'.
CREATE OR REPLACE FUNCTION gen_product_no(p_oucode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(pm_no::numeric) INTO v_last
      FROM productionmast
     WHERE ou_code = p_oucode AND pm_no ~ '^[0-9]+$';
    RETURN lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
