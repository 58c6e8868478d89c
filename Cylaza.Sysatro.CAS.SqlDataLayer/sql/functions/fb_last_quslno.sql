-- FB_LAST_QUSLNO: the next QUOTATIONMAST.QUC_SLNO (PharmacyStoreDAL.RateEditingAndQuotationSave quotation save,
-- PharmacyStoreDAL.QuotationConversionSave quotations from an enquiry), given the year (a number, or text) and the
-- hospital: hospital || yy || a 6-digit running number, the form PharmacyStoreDAL.QuotationConversionSave falls back
-- to and counts on (a 4-character head, the running number in the last six).
CREATE OR REPLACE FUNCTION fb_last_quslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('quotationmast', 'quc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;

CREATE OR REPLACE FUNCTION fb_last_quslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_quslno(p_year::numeric, p_mhcode) $$;
