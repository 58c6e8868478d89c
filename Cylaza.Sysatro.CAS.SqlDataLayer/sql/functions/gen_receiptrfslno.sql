-- GEN_RECEIPTRFSLNO: the next REFUNDRECEIPTMAST.RFC_SLNO (BillRefundDAL GetReceiptRefundslNo and
-- SaveRecieptBillRefund, CAProcedureBillingDAL GetProcedurRefundSlno), given the year and the
-- hospital: hospital || yy || a 6-digit running number (SaveRecieptBillRefund puts the hospital
-- code again over the first two characters).
CREATE OR REPLACE FUNCTION gen_receiptrfslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('refundreceiptmast', 'rfc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
