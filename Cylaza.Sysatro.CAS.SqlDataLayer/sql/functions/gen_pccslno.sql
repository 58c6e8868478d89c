-- GEN_PCCSLNO: the next OP petty cash serial OPPETTYCASH.PCC_SLNO (OPPettyCashDAL.GetSlNo,
-- SavePettyCash), given the year and the hospital: hospital || two-digit year || a 6-digit running
-- number (the caller puts the session's hospital code over the first two characters).
CREATE OR REPLACE FUNCTION gen_pccslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('oppettycash', 'pcc_slno', coalesce(p_mhcode, '') || right(p_year, 2)) $$;
