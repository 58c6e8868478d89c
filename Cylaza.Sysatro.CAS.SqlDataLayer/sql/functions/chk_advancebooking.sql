-- CHK_ADVANCEBOOKING(date, pt_no, hospital): how many advance bookings (ADVBOOKBLCK, not
-- cancelled) the patient holds at the hospital for that day, 0 for none (RegistrationDAL
-- CheckAdvanceBookingOfPatient and CheckAdvanceBook, CANewRegistrationDAL
-- CheckAdvanceBookingOfPatient; "0" is the callers' answer when nothing comes back).
CREATE OR REPLACE FUNCTION chk_advancebooking(p_date timestamp, p_ptno text, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT count(*)::numeric FROM advbookblck
     WHERE pt_no = p_ptno AND mh_code IS NOT DISTINCT FROM p_mhcode
       AND ptd_date >= date_trunc('day', p_date) AND ptd_date < date_trunc('day', p_date) + interval '1 day'
       AND coalesce(adc_cancel, 'N') = 'N'
$$;
