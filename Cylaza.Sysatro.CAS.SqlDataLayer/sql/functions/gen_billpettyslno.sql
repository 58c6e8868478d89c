-- GEN_BILLPETTYSLNO: the next BILLPETTYCASH.PCC_SLNO (BillPettyCashDAL GenerateBillPettySlno,
-- BillSavePettyCash), given the year and the hospital: year || hospital || a 6-digit running
-- number, so that the newest is the largest (day close compares PCC_SLNO ranges).
CREATE OR REPLACE FUNCTION gen_billpettyslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('billpettycash', 'pcc_slno', p_year || coalesce(p_mhcode, '')) $$;
