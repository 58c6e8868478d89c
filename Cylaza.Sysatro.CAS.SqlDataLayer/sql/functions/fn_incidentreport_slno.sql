-- FN_INCIDENTREPORT_SLNO: the next INCIDENTREPORT.IRC_SLNO (IncidentReportDAL.IncidentEntry), given
-- the incident's year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_incidentreport_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('incidentreport', 'irc_slno', p_year || coalesce(p_mhcode, '')) $$;
