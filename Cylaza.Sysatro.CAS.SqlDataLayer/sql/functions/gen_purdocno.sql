-- GEN_PURDOCNO: the next purchase claim number PURCLAIMAST.PC_NO of a store
-- (PharmacyStoreDAL.GetPurchaseClaimNumber, SavePurchaseClaim, which take '000001' when it gives
-- none): the store's running number in 6 digits.
CREATE OR REPLACE FUNCTION gen_purdocno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(pc_no::numeric), 0) + 1)::text, 6, '0')
      FROM purclaimast
     WHERE st_code = p_stcode AND pc_no ~ '^[0-9]+$'
$$;
