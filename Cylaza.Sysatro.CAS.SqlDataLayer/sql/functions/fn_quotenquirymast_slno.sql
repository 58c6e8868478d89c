-- FN_QUOTENQUIRYMAST_SLNO(date, hospital): the next QUOTENQUIRYMAST.QEC_SLNO, the serial of a
-- store's quotation enquiry (PharmacyStoreDAL.SaveQuotationEnquiry, which passes SYSDATE): year ||
-- hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_quotenquirymast_slno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('quotenquirymast', 'qec_slno', to_char(p_date, 'YYYY') || coalesce(p_mhcode, '')) $$;
