-- GEN_PCCSLNO: the next OP petty cash serial OPPETTYCASH.PCC_SLNO (OPPettyCashDAL.GetSlNo,
-- SavePettyCash), given the year and the hospital: hospital || two-digit year || a 6-digit running
-- number (the caller puts the session's hospital code over the first two characters).
CREATE OR REPLACE FUNCTION gen_pccslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || right(p_year, 2);
    v_last numeric;
BEGIN
    SELECT max(substr(pcc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM oppettycash
     WHERE pcc_slno LIKE v_prefix || '%' AND length(pcc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
