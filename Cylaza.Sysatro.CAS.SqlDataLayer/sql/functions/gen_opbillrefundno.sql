-- GEN_OPBILLREFUNDNO: the next consolidated OP bill refund number OPBILLREFUNDMAST.RO_NO of a bill
-- series and cash/credit kind (OPConsolidateRefundDAL.GetRefundNo, SaveOPBillRefund).
CREATE OR REPLACE FUNCTION gen_opbillrefundno(p_blcode text, p_cacr text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(ro_no::numeric), 0) + 1)::text
      FROM opbillrefundmast
     WHERE bl_code IS NOT DISTINCT FROM p_blcode AND roc_cacr IS NOT DISTINCT FROM p_cacr AND ro_no ~ '^[0-9]+$'
$$;
