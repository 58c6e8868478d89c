-- GEN_DIS_BILLNO: the next discharge bill number DISBILLMAST.DM_NO (IpDischargeBillDAL GET_DMNO /
-- Save_Disbill), given cash/credit (DMC_CACR 'C', 'R', ...), the patient and the hospital: the
-- bill type || a 6-digit running number of that type in the hospital ('C000001', 'R000001').
CREATE OR REPLACE FUNCTION gen_dis_billno(p_cacr text, p_ptno text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_cacr, '');
    v_last numeric;
BEGIN
    SELECT max(substr(dm_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM disbillmast
     WHERE dm_no LIKE v_prefix || '%' AND length(dm_no) = length(v_prefix) + 6
       AND substr(dm_no, length(v_prefix) + 1) ~ '^[0-9]+$'
       AND coalesce(mh_code, '') = coalesce(p_mhcode, '');
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
