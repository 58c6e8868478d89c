-- CHK_RENW(renewal date, date, period, type): 1 when the patient's registration, last renewed on
-- the renewal date (PATIENT.PTD_RENW), has run out by the date, so that renewal is due (the
-- renewal fee row of AppointmentDAL GetFeesForPatient, AppointmentDAL CheckRenewal;
-- RegistrationDAL CheckRenewalOfPatient and GettingRenewalDate, CANewRegistrationDAL: above zero
-- is "True"); else 0. The registration runs for the period (VW_OPPARAM.OPN_RENPRD) in the type's
-- unit (OPC_RENTYPE: 'M' months, 'Y' years, else days); no period set (0) never runs out.
CREATE OR REPLACE FUNCTION chk_renw(p_renw timestamp, p_date timestamp, p_period numeric, p_type text)
RETURNS numeric LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN coalesce(p_period, 0) > 0
                 AND date_trunc('day', p_date) >= date_trunc('day', p_renw)
                     + p_period * CASE upper(p_type) WHEN 'M' THEN interval '1 month' WHEN 'Y' THEN interval '1 year' ELSE interval '1 day' END
                THEN 1 ELSE 0 END
$$;
