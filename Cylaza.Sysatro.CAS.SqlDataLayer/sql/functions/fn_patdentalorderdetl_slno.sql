-- FN_PATDENTALORDERDETL_SLNO(year, hospital): the next PATDENTALORDERDETL.PO_SLNO, one per ordered
-- dental procedure (DentalOrderingDAL.SaveDentalOrder, which inserts each line before asking for the
-- next): year || a 6-digit running number, the form the caller falls back to (year || '000001').
-- The caller passes the year as a number; the text form is here too.
CREATE OR REPLACE FUNCTION fn_patdentalorderdetl_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patdentalorderdetl', 'po_slno', p_year) $$;

CREATE OR REPLACE FUNCTION fn_patdentalorderdetl_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fn_patdentalorderdetl_slno(p_year::integer::text, p_mhcode) $$;
