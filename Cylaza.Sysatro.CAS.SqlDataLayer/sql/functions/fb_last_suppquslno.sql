-- FB_LAST_SUPPQUSLNO: the next QUOTATIONMASTSUPP.QUC_SLNO of a supplier/manufacturer quotation
-- (PharmacyStoreDAL.ManufAndSupplierQuotationSave), given the year and the hospital: hospital || yy || a 6-digit running
-- number, as FB_LAST_QUSLNO numbers the quotations.
CREATE OR REPLACE FUNCTION fb_last_suppquslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('quotationmastsupp', 'quc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
