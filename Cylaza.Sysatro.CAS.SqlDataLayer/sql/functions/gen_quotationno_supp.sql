-- GEN_QUOTATIONNO_SUPP: the next supplier/manufacturer quotation number QUOTATIONMASTSUPP.QU_NO of
-- a store (PharmacyStoreDAL.GetQuotationNoSupplierAndManufType), a 6-digit running number per store
-- (QUC_STCODE), as GEN_QUOTATIONNO numbers QUOTATIONMAST.
CREATE OR REPLACE FUNCTION gen_quotationno_supp(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(qu_no::numeric), 0) + 1)::text, 6, '0')
      FROM quotationmastsupp
     WHERE quc_stcode = p_stcode AND qu_no ~ '^[0-9]+$'
$$;
