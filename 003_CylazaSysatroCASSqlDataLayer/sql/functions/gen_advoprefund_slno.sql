-- GEN_ADVOPREFUND_SLNO: the next OP advance refund serial REFUNDOPADVANCE.RFC_SLNO
-- (OpRefundDAL.GetRefSlNo, SaveRefundEntry), given the year and the hospital: year || hospital || a
-- 6-digit running number, as GEN_OPADV_SLNO numbers the advances.
CREATE OR REPLACE FUNCTION gen_advoprefund_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(rfc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM refundopadvance
     WHERE rfc_slno LIKE v_prefix || '%' AND length(rfc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
