-- GEN_RECEIPT_REFUND_NO: the next REFUNDRECEIPTMAST.RF_NO (the refund number shown and printed)
-- of a bill series, cash/credit type and hospital (BillRefundDAL GetReceiptRefundNo,
-- CAProcedureBillingDAL GetProcedurRefundno): that series' running number, 1 for its first.
CREATE OR REPLACE FUNCTION gen_receipt_refund_no(p_blcode text, p_cacr text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(rf_no::numeric), 0) + 1)::text
      FROM refundreceiptmast
     WHERE bl_code = p_blcode AND rfc_cacr = p_cacr AND mh_code = p_mhcode AND rf_no ~ '^[0-9]+$'
$$;
