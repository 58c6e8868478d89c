-- GEN_URCSLNO: the next URINEMICRO.URC_SLNO of a urine microscopy result (LabResultDAL
-- GetLastUrineMicroscopyResultSerial, which gives hospital || its last 8 characters for the save),
-- given the year and the hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_urcslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('urinemicro', 'urc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
