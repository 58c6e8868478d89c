-- GEN_TOKEN(date, doctor, session, hospital): the next out-patient token of the doctor's session
-- on that day at the hospital (VisitDAL.SaveVisit/GenerateToken, ReferenceDAL, PatientDAL,
-- RegistrationDAL, CANewRegistrationDAL when the hospital books by token): one more than the
-- highest VISITDETL.VSN_TOKEN given so far, 1 for the first.
CREATE OR REPLACE FUNCTION gen_token(p_date timestamp, p_docode text, p_cscode text, p_mhcode text)
RETURNS numeric LANGUAGE sql AS $$
    SELECT coalesce(max(vsn_token), 0) + 1
      FROM visitdetl
     WHERE do_code = p_docode
       AND cs_code IS NOT DISTINCT FROM p_cscode
       AND mh_code IS NOT DISTINCT FROM p_mhcode
       AND vsd_date >= date_trunc('day', p_date) AND vsd_date < date_trunc('day', p_date) + interval '1 day'
$$;
