-- FN_USERCASHSHIFT(date, hospital): the next USERCASHSHIFT.UCC_SLNO, the serial of the cash shift a
-- cashier opens (CollectionDAL.UserCashCloseShift_Open, which passes the shift's start date):
-- year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_usercashshift(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('usercashshift', 'ucc_slno', to_char(p_date, 'YYYY') || coalesce(p_mhcode, '')) $$;
