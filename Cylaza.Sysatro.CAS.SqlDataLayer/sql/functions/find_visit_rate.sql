-- FIND_VISIT_RATE(visit type, doctor, hospital): the doctor's first-visit fee for that in-patient
-- visit type at the hospital (VISIRATE.VSN_RATE, the FstVisitRate of DocVisitCharge); NULL when
-- none is set (InPatientVisitDAL.FindVisitRateSp, which reads NULL as 0).
CREATE OR REPLACE FUNCTION find_visit_rate(p_vscode text, p_docode text, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT max(vsn_rate) FROM visirate WHERE vs_code = p_vscode AND do_code = p_docode AND vsc_mhcode = p_mhcode
$$;
