-- CHK_DOCSESSION(doctor, session, date, hospital): 'Y' when the doctor consults in that session at
-- the hospital on that date: a DOCSESSION row, and the date's weekday among the doctor's
-- DOCSESSIONDAYWISE days for the session when it has any (as VisitDAL reads them); else 'N'
-- (RegistrationDAL and CANewRegistrationDAL GetDoctorSessionDetails, which try
-- CHK_DOCSESSION_SEP when not 'Y').
CREATE OR REPLACE FUNCTION chk_docsession(p_docode text, p_cscode text, p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM docsession s
                              WHERE s.do_code = p_docode AND s.cs_code = p_cscode AND s.ssc_mhcode IS NOT DISTINCT FROM p_mhcode
                                AND (NOT EXISTS (SELECT 1 FROM docsessiondaywise d
                                                  WHERE d.do_code = s.do_code AND d.cs_code = s.cs_code AND d.ssc_mhcode IS NOT DISTINCT FROM s.ssc_mhcode)
                                     OR EXISTS (SELECT 1 FROM docsessiondaywise d
                                                 WHERE d.do_code = s.do_code AND d.cs_code = s.cs_code AND d.ssc_mhcode IS NOT DISTINCT FROM s.ssc_mhcode
                                                   AND upper(d.ddc_day) = upper(to_char(p_date, 'Dy'))))) THEN 'Y' ELSE 'N' END
$$;
