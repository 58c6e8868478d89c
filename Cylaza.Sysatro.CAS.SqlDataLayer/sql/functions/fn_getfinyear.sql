-- FN_GETFINYEAR(date): the financial year of a date, as SettingsDAL.GetFinancialYear works it
-- out from the hospital's starting month (HOSPITAL.HON_FMONTH, 4 when not set): the year itself
-- when the year starts in January, else yy of its first year || yy of its second ('2425').
-- Called by RegistrationDAL, AppointmentDAL, PharmacyDAL, PharmacyStoreDAL, IpDischargeBillDAL, ...
CREATE OR REPLACE FUNCTION fn_getfinyear(p_date timestamp)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
    v_month integer := coalesce((SELECT hon_fmonth FROM hospital WHERE hon_fmonth IS NOT NULL LIMIT 1), 4);
    v_date timestamp := coalesce(p_date, localtimestamp);
BEGIN
    IF v_month = 1 THEN
        RETURN to_char(v_date, 'YYYY');
    ELSIF extract(month FROM v_date) >= v_month THEN
        RETURN to_char(v_date, 'YY') || to_char(v_date + interval '1 year', 'YY');
    ELSE
        RETURN to_char(v_date - interval '1 year', 'YY') || to_char(v_date, 'YY');
    END IF;
END $$;
