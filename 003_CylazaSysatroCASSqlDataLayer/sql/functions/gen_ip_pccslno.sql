-- GEN_IP_PCCSLNO: the next IPPETTYCASH.PCC_SLNO (IPPettyCashDAL.GetSlNo, SavePettyCash), given the
-- year and the hospital: year || hospital || a 6-digit running number, so that the newest is the
-- largest.
CREATE OR REPLACE FUNCTION gen_ip_pccslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(pcc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM ippettycash
     WHERE pcc_slno LIKE v_prefix || '%' AND length(pcc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
