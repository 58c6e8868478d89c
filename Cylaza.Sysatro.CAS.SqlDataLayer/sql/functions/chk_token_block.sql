-- CHK_TOKEN_BLOCK(date, doctor, session, token, pt_no, hospital): 'Y' when the doctor's token of
-- that session and day cannot be given: it lies in a live token block (APPBLOCK, AppBlockDAL) or
-- another patient holds it by advance booking (ADVBOOKBLCK); else 'N' (VisitDAL and
-- CANewRegistrationDAL CheckTokenBlock; OnlinePaymentBLL GenerateToken moves on while 'Y').
CREATE OR REPLACE FUNCTION chk_token_block(p_date timestamp, p_docode text, p_cscode text, p_token numeric, p_ptno text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM appblock
                              WHERE do_code = p_docode AND date_trunc('day', apd_date) = date_trunc('day', p_date)
                                AND coalesce(apc_canceled, 'N') = 'N' AND lh_code IS NOT DISTINCT FROM p_mhcode
                                AND (cs_code IS NULL OR cs_code = p_cscode)
                                AND p_token BETWEEN apn_fromtoken AND apn_totoken)
                  OR EXISTS (SELECT 1 FROM advbookblck
                              WHERE do_code = p_docode AND date_trunc('day', ptd_date) = date_trunc('day', p_date)
                                AND coalesce(adc_cancel, 'N') = 'N' AND mh_code IS NOT DISTINCT FROM p_mhcode
                                AND cs_code IS NOT DISTINCT FROM p_cscode AND don_token = p_token
                                AND pt_no IS DISTINCT FROM p_ptno) THEN 'Y' ELSE 'N' END
$$;
