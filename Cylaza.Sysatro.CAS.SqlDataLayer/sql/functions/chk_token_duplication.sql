-- CHK_TOKEN_DUPLICATION(date, doctor, session, token, pt_no, hospital): 'Y' when another patient's
-- visit (VISITDETL, not cancelled) of that day already holds the doctor's token in the session at
-- the hospital, else 'N' (RegistrationDAL, ReferenceDAL and CANewRegistrationDAL
-- CheckTokenDuplicate, column TokenStatus; OnlinePaymentBLL GenerateToken moves on while 'Y').
CREATE OR REPLACE FUNCTION chk_token_duplication(p_date timestamp, p_docode text, p_cscode text, p_token numeric, p_ptno text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM visitdetl
                              WHERE do_code = p_docode AND cs_code IS NOT DISTINCT FROM p_cscode
                                AND mh_code IS NOT DISTINCT FROM p_mhcode AND vsn_token = p_token
                                AND vsd_date >= date_trunc('day', p_date) AND vsd_date < date_trunc('day', p_date) + interval '1 day'
                                AND coalesce(vsc_cancel, 'N') = 'N' AND pt_no IS DISTINCT FROM p_ptno) THEN 'Y' ELSE 'N' END
$$;
