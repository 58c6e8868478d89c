-- GEN_PURCHASENO: the next PURMAST.PU_NO of a store (PharmacyStoreDAL.GetPurchaseNO, HoldingGRN,
-- SaveGRN): the store's running number in 6 digits, as GEN_PORDERNO numbers purchase orders.
CREATE OR REPLACE FUNCTION gen_purchaseno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(pu_no::numeric), 0) + 1)::text, 6, '0')
      FROM purmast
     WHERE st_code = p_stcode AND pu_no ~ '^[0-9]+$'
$$;
