-- GEN_IPADMISSION_NO: the next IPADMISS.IP_NO (IPAdmissionDAL.SaveAdmission, FindInPatientNo),
-- given the year (as text) and the hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_ipadmission_no(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ipadmiss', 'ip_no', coalesce(p_mhcode, '') || lpad((p_year::integer % 100)::text, 2, '0')) $$;
