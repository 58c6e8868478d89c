-- FN_INCIDENTREPORT_NO: the next INCIDENTREPORT.IRC_INCIDNO, the incident number shown to users
-- (IncidentReportDAL.GetInicdNo), given the current year and the hospital: hospital || yy || a
-- 6-digit number running per hospital and year.
CREATE OR REPLACE FUNCTION fn_incidentreport_no(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(irc_incidno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM incidentreport
     WHERE irc_incidno LIKE v_prefix || '%' AND length(irc_incidno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
