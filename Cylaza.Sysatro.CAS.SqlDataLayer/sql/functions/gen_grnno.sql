-- GEN_GRNNO: the next temporary GRN number GRNMAST.GR_NO of a store (PharmacyStoreDAL.getGrnNo,
-- SaveTemporaryGRN): the store's running number in 6 digits, as GEN_PORDERNO numbers purchase
-- orders.
CREATE OR REPLACE FUNCTION gen_grnno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(gr_no::numeric), 0) + 1)::text, 6, '0')
      FROM grnmast
     WHERE st_code = p_stcode AND gr_no ~ '^[0-9]+$'
$$;
