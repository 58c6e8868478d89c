-- FN_INCIDENTREPORT_SLNO: the next INCIDENTREPORT.IRC_SLNO (IncidentReportDAL.IncidentEntry), given
-- the incident's year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_incidentreport_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(irc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM incidentreport
     WHERE irc_slno LIKE v_prefix || '%' AND length(irc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
