-- FN_INCIDENTREPORT_NO: the next INCIDENTREPORT.IRC_INCIDNO, the incident number shown to users
-- (IncidentReportDAL.GetInicdNo), given the current year and the hospital: hospital || yy || a
-- 6-digit number running per hospital and year.
CREATE OR REPLACE FUNCTION fn_incidentreport_no(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('incidentreport', 'irc_incidno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
