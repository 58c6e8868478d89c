-- GEN_PHPETTYSLNO: the next PHPETTYCASH.PCC_SLNO (PhPettyCashDAL GeneratePhPettySlno,
-- SavePettyCashPharmacy), given the year and the hospital: year || hospital || a 6-digit running
-- number, so that the newest is the largest (day close compares PCC_SLNO ranges).
CREATE OR REPLACE FUNCTION gen_phpettyslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('phpettycash', 'pcc_slno', p_year || coalesce(p_mhcode, '')) $$;
