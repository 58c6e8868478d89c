-- GEN_BGSLNO: the next PATIENTGROUP.PTC_SLNO of a blood group / Rh result (LabResultDAL
-- SaveBloodGroupDetrmResult, which stores it as it is, and GetLastRHTypeResultSerial, which stores
-- hospital || its last 8 characters), given the year and the hospital: hospital || yy || a
-- 6-digit running number, a form both callers store alike.
CREATE OR REPLACE FUNCTION gen_bgslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patientgroup', 'ptc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
