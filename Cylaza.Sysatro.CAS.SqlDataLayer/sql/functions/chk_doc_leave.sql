-- CHK_DOC_LEAVE(date, doctor, session, hospital): 'Y' when the doctor is on leave that day at the
-- hospital for the session (a DOCLEAVE row, OutPatientDAL SaveDoctorLeave, for the session or for
-- the whole day), else 'N' (DoctorDAL CheckDoctorLeave, column LeaveStatus).
CREATE OR REPLACE FUNCTION chk_doc_leave(p_date timestamp, p_docode text, p_cscode text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM docleave
                              WHERE do_code = p_docode AND date_trunc('day', do_date) = date_trunc('day', p_date)
                                AND doc_mhcode IS NOT DISTINCT FROM p_mhcode
                                AND (cs_code IS NULL OR p_cscode IS NULL OR cs_code = p_cscode)) THEN 'Y' ELSE 'N' END
$$;
