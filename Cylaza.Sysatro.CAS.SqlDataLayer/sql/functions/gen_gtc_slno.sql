-- GEN_GTC_SLNO: the next GTTREPORT.GTC_SLNO of a glucose tolerance test reading
-- (LabResultDAL.SaveGTTResultEntry, one per new reading, each inserted before the next is taken),
-- given the year and the hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_gtc_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('gttreport', 'gtc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
