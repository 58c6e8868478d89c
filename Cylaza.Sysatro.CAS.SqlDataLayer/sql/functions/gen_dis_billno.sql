-- GEN_DIS_BILLNO: the next discharge bill number DISBILLMAST.DM_NO (IpDischargeBillDAL GET_DMNO /
-- Save_Disbill), given cash/credit (DMC_CACR 'C', 'R', ...), the patient and the hospital: the
-- bill type || a 6-digit running number of that type in the hospital ('C000001', 'R000001').
CREATE OR REPLACE FUNCTION gen_dis_billno(p_cacr text, p_ptno text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('disbillmast', 'dm_no', coalesce(p_cacr, ''), 'mh_code', p_mhcode) $$;
