-- GEN_PSTDAM_NO: the next store damage entry number PSTDAMAST.DM_NO of a store (PharmacyStoreDAL
-- GetSlNo, for the session's store counter), a running number per store.
CREATE OR REPLACE FUNCTION gen_pstdam_no(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(dm_no::numeric), 0) + 1)::text
      FROM pstdamast
     WHERE st_code = p_stcode AND dm_no ~ '^[0-9]+$'
$$;
