-- FIND_VITAL_SLNO_CHECK(ip no, date): the serial (PATVITALSIGNS.VT_SLNO) of the admission's
-- uncancelled vital-signs reading taken at that date and time, so that a second one for the same
-- time is not entered; a single space when there is none, as FIND_PATIENTSTATUS answers (called as
-- a stored procedure with a return value by InPatientDAL.FindVitalSlNoCheck).
CREATE OR REPLACE FUNCTION find_vital_slno_check(p_ipno text, p_date timestamp) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT vt_slno FROM patvitalsigns
                      WHERE ip_no = p_ipno AND vtd_date = p_date AND coalesce(vtc_cancel, 'N') = 'N'
                      ORDER BY vt_slno DESC LIMIT 1), ' ')
$$;
