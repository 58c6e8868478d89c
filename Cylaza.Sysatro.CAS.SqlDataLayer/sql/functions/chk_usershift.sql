-- CHK_USERSHIFT(date, user, hospital): '0' when the user may take or cancel cash that day: the
-- hospital does not work in user cash shifts (MULTIHOSPITAL.MHC_USERCASHSHIFT not 'Y'), or the
-- user has a shift open there (USERCASHSHIFT 'O', opened by that day, as CashCloseDAL reads it);
-- else the message to show (ReceiptEntryDAL deleteIPreceipt returns it and cancels nothing;
-- BillingDAL CheckUserShift).
CREATE OR REPLACE FUNCTION chk_usershift(p_date timestamp, p_uscode text, p_mhcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN coalesce((SELECT mhc_usercashshift FROM multihospital WHERE mh_code = p_mhcode LIMIT 1), 'N') <> 'Y'
                  OR EXISTS (SELECT 1 FROM usercashshift WHERE us_code = p_uscode AND mh_code = p_mhcode AND ucc_status = 'O'
                                AND ucd_stdate < date_trunc('day', p_date) + interval '1 day') THEN '0'
                ELSE 'Shift not opened for the user' END
$$;
