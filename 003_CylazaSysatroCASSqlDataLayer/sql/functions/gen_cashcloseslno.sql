-- GEN_CASHCLOSESLNO(date, hospital): the next CASHCLOSEMAST.CMC_SLNO (CashCloseDAL.Save, which
-- passes SYSDATE and the closing's hospital): year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_cashcloseslno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := to_char(p_date, 'YYYY') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(cmc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM cashclosemast
     WHERE cmc_slno LIKE v_prefix || '%' AND length(cmc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
