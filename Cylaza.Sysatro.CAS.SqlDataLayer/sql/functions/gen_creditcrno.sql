-- GEN_CREDITCRNO: the next credit note number CRNOTEMAST.CR_NO of a store
-- (PharmacyStoreDAL GetDocNoForReturnStatement, for SaveReturnStatement), a running number per store.
CREATE OR REPLACE FUNCTION gen_creditcrno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(cr_no::numeric), 0) + 1)::text
      FROM crnotemast
     WHERE st_code = p_stcode AND cr_no ~ '^[0-9]+$'
$$;
