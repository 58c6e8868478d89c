-- GEN_IPADMISSION_NO: the next IPADMISS.IP_NO (IPAdmissionDAL.SaveAdmission, FindInPatientNo),
-- given the year (as text) and the hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_ipadmission_no(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year::integer % 100)::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(ip_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM ipadmiss
     WHERE ip_no LIKE v_prefix || '%' AND length(ip_no) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
