-- GEN_PORDERNO: the next PORDMAST.PO_NO of a store (PharmacyStoreDAL.SavePurchaseOrder,
-- GetPurChaseOrderNo): the store's running number in 6 digits, as the save's retry counts on
-- (Val(PO_NO) + 1 padded to 6).
CREATE OR REPLACE FUNCTION gen_porderno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(po_no::numeric), 0) + 1)::text, 6, '0')
      FROM pordmast
     WHERE st_code = p_stcode AND po_no ~ '^[0-9]+$'
$$;
