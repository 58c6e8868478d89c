-- GEN_IPREFUND_SLNO: the next IPREFUNDMAST.RIC_SLNO of an IP credit note (IPcreditnoteDAL.GET_RICSLNO),
-- given the year and the hospital: year || hospital || a 6-digit running number, so that the
-- newest is the largest.
CREATE OR REPLACE FUNCTION gen_iprefund_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::integer::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(ric_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM iprefundmast
     WHERE ric_slno LIKE v_prefix || '%' AND length(ric_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
