-- GEN_PURRET_NO: the next purchase return number PURETMAST.PR_NO of a store (PharmacyStoreDAL
-- GetPurchaseRetNumber and SavePurchaseReturn), a 6-digit running number per store ('000001' for
-- the first, the callers' own fallback).
CREATE OR REPLACE FUNCTION gen_purret_no(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(pr_no::numeric), 0) + 1)::text, 6, '0')
      FROM puretmast
     WHERE st_code = p_stcode AND pr_no ~ '^[0-9]+$'
$$;
