-- GEN_HKCLEANING_SLNO: the next HK_CLEANING.REQ_NO (HouseKeepingDAL InsertNewRequest and
-- updateCompleteClRequest), given the year and the hospital: hospital || yy || a 6-digit running
-- number.
CREATE OR REPLACE FUNCTION gen_hkcleaning_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(req_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM hk_cleaning
     WHERE req_no LIKE v_prefix || '%' AND length(req_no) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
