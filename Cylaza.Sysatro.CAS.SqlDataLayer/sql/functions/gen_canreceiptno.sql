-- GEN_CANRECEIPTNO: the next canteen credit-collection receipt number CANRECPMAST.PR_NO of an outlet
-- (DietaryCrBillCollectionDAL.GetReceiptNo, SaveCrBillColl), six digits as the callers' fallback
-- "000001".
CREATE OR REPLACE FUNCTION gen_canreceiptno(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(pr_no::numeric), 0) + 1)::text, 6, '0')
      FROM canrecpmast
     WHERE ou_code IS NOT DISTINCT FROM p_oucode AND pr_no ~ '^[0-9]+$'
$$;
