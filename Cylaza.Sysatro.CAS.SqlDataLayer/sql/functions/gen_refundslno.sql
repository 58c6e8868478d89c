-- GEN_REFUNDSLNO: the next consolidated OP bill refund serial OPBILLREFUNDMAST.ROC_SLNO
-- (OPConsolidateRefundDAL.GetOPRefundSlNo, SaveOPBillRefund), given the year and the hospital:
-- hospital || two-digit year || a 6-digit running number, as GEN_RPCSLNO numbers receipts.
CREATE OR REPLACE FUNCTION gen_refundslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('opbillrefundmast', 'roc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
