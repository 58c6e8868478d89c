-- GEN_QUOTATIONNO: the next quotation number QUOTATIONMAST.QU_NO of a store (PharmacyStoreDAL
-- GetQuotationNo and SaveQuotationConversion, which counts on from it), a 6-digit running number
-- per store (QUC_STCODE), '000001' for the first as the callers' fallback.
CREATE OR REPLACE FUNCTION gen_quotationno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(qu_no::numeric), 0) + 1)::text, 6, '0')
      FROM quotationmast
     WHERE quc_stcode = p_stcode AND qu_no ~ '^[0-9]+$'
$$;
