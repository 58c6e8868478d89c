-- GEN_REFUND_NO(cash/credit, counter, bill series): the next lab/procedure bill refund number
-- REFUNDBILLMAST.RF_NO of that kind (cash or credit) at that counter (BillingDAL GetLabRefundNo and
-- SaveRefundEntry, OPBillDAL), a 6-digit running number as GEN_BILLNO gives bill numbers. The bill
-- series is not kept on the refund and does not narrow the count.
CREATE OR REPLACE FUNCTION gen_refund_no(p_cacr text, p_cncode text, p_blcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(rf_no::numeric), 0) + 1)::text, 6, '0')
      FROM refundbillmast
     WHERE rfc_cacr IS NOT DISTINCT FROM p_cacr AND cn_code IS NOT DISTINCT FROM p_cncode AND rf_no ~ '^[0-9]+$'
$$;
