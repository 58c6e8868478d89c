-- GEN_SRCSLNO: the next STOOLR.SRC_SLNO of a stool result (LabResultDAL.SaveStoolResultEntry),
-- given the year and the hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_srcslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('stoolr', 'src_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
