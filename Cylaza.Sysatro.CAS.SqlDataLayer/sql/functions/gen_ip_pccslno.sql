-- GEN_IP_PCCSLNO: the next IPPETTYCASH.PCC_SLNO (IPPettyCashDAL.GetSlNo, SavePettyCash), given the
-- year and the hospital: year || hospital || a 6-digit running number, so that the newest is the
-- largest.
CREATE OR REPLACE FUNCTION gen_ip_pccslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ippettycash', 'pcc_slno', p_year || coalesce(p_mhcode, '')) $$;
