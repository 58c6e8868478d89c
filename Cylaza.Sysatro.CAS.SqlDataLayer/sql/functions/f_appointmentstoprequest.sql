-- F_APPOINTMENTSTOPREQUEST(date, hospital): the next APPOINTMENTSTOPREQUEST.ASC_SLNO of a doctor's
-- stop request (OpConsultDAL.StopAppointment, whose own fallback is yyyy || '000001'): the
-- date's year || a 6-digit running number, over all hospitals, so that two requests never share
-- a key.
CREATE OR REPLACE FUNCTION f_appointmentstoprequest(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('appointmentstoprequest', 'asc_slno', to_char(p_date, 'YYYY')) $$;
