-- GEN_HKCLEANING_SLNO: the next HK_CLEANING.REQ_NO (HouseKeepingDAL InsertNewRequest and
-- updateCompleteClRequest), given the year and the hospital: hospital || yy || a 6-digit running
-- number.
CREATE OR REPLACE FUNCTION gen_hkcleaning_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('hk_cleaning', 'req_no', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
