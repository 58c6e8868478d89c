-- GEN_RECEIPT_NO_JJ(flag, counter): the next in-patient receipt number IPRECEIPT.IR_NO of a cash
-- counter (ReceiptEntryDAL GEN_RECEIPT_NO and SaveIpReceipt, IPAdmissionDAL getreceipt), six
-- digits. Every caller passes '' as the flag; it does not change the number.
CREATE OR REPLACE FUNCTION gen_receipt_no_jj(p_flag text, p_cncode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(ir_no::numeric), 0) + 1)::text, 6, '0')
      FROM ipreceipt
     WHERE cn_code IS NOT DISTINCT FROM p_cncode AND ir_no ~ '^[0-9]+$'
$$;
