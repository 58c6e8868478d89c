-- CHK_DOCSESSION_SEP(doctor, session, date, cancel flag, hospital): 'Y' when the doctor has a
-- separate schedule for that date at the hospital (a DOCAPPSCHEDULEDETL row of the day with
-- DOC_CANCEL as the flag, 'N', under a schedule DOCAPPSCHEDULEMAST of the hospital not cancelled,
-- as RegistrationDAL counts them); else 'N' (RegistrationDAL GetDoctorSessionDetails, when the
-- doctor has no regular session that day: CHK_DOCSESSION). Schedules are not kept per session.
CREATE OR REPLACE FUNCTION chk_docsession_sep(p_docode text, p_cscode text, p_date timestamp, p_cancel text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM docappscheduledetl d, docappschedulemast m
                              WHERE d.doc_slno = m.doc_slno AND d.do_code = p_docode
                                AND date_trunc('day', d.dod_date) = date_trunc('day', p_date)
                                AND coalesce(d.doc_cancel, 'N') = p_cancel AND coalesce(m.doc_cancel, 'N') = 'N'
                                AND m.mh_code IS NOT DISTINCT FROM p_mhcode) THEN 'Y' ELSE 'N' END
$$;
