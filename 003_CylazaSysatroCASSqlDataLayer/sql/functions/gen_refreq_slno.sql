-- GEN_REFREQ_SLNO(year, hospital): the next refund request number REFUNDREQMAST.RRC_SLNO
-- (RefundRequestDAL.SaveRefundRequest): year || hospital || a 6-digit running number, so that the
-- newest is the largest.
CREATE OR REPLACE FUNCTION gen_refreq_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(rrc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM refundreqmast
     WHERE rrc_slno LIKE v_prefix || '%' AND length(rrc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
