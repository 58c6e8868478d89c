-- GEN_STRET_NO: the next store return number STORERETMAST.SM_NO of a store (IndentDAL
-- InsertReturnRequest and getStoreReturnNo, PharmacyStoreDAL GetStoreRetNumber, SaveStoreReturn
-- and SaveCanteenReturn), a running number per store.
CREATE OR REPLACE FUNCTION gen_stret_no(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(sm_no::numeric), 0) + 1)::text
      FROM storeretmast
     WHERE st_code = p_stcode AND sm_no ~ '^[0-9]+$'
$$;
