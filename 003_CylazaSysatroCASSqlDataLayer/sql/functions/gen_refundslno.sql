-- GEN_REFUNDSLNO: the next consolidated OP bill refund serial OPBILLREFUNDMAST.ROC_SLNO
-- (OPConsolidateRefundDAL.GetOPRefundSlNo, SaveOPBillRefund), given the year and the hospital:
-- hospital || two-digit year || a 6-digit running number, as GEN_RPCSLNO numbers receipts.
CREATE OR REPLACE FUNCTION gen_refundslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(roc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM opbillrefundmast
     WHERE roc_slno LIKE v_prefix || '%' AND length(roc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
