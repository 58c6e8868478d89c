-- CHK_DOCTOR_GROUP(doctor, other doctor): 'Y' when the two are different doctors of one active
-- unit (DOCUNITDETL with DUC_STATUS 'Y', as DischargeSummaryDAL groups them), else 'N'
-- (InPatientVisitDAL DoctorGroupCheck, against each doctor who visited the inpatient today).
CREATE OR REPLACE FUNCTION chk_doctor_group(p_docode text, p_other text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN p_docode <> p_other AND EXISTS (SELECT 1 FROM docunitdetl a, docunitdetl b
                              WHERE a.ut_code = b.ut_code AND a.do_code = p_docode AND b.do_code = p_other
                                AND a.duc_status = 'Y' AND b.duc_status = 'Y') THEN 'Y' ELSE 'N' END
$$;
