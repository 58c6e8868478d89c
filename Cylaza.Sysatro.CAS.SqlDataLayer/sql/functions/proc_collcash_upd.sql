-- PROC_COLLCASH_UPD(admission, cash, mode, amount): the cash an in-patient has given during the
-- admission, IPADMISS.IPN_COLLCASH, which the hospital holds against its cash limits
-- (IPPARAM.IPN_CASHALERTLIMIT/IPN_CASHBLOCKLIMIT, IPAdmissionDAL.CheckCashLimit). Mode 'B' adds the
-- cash collected and takes off the amount: CollectionDAL.SaveCollectionEntry (a bill of the
-- admission collected, (ip, cash, 'B', 0)), ReceiptEntryDAL.deleteIPreceipt (a receipt cancelled:
-- (ip, 0, 'B', its amount), or its balance given back to the patient as (ip, balance, 'B', 0)).
-- Mode 'R' takes the cash off: BillingDAL/PharmacyDAL, a cash bill of the admission cancelled.
CREATE OR REPLACE PROCEDURE proc_collcash_upd(p_ipno text, p_cash numeric, p_mode text, p_amount numeric)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ipadmiss
       SET ipn_collcash = coalesce(ipn_collcash, 0)
                          + CASE WHEN p_mode = 'R' THEN -coalesce(p_cash, 0) ELSE coalesce(p_cash, 0) END
                          - coalesce(p_amount, 0)
     WHERE ip_no = p_ipno;
END $$;
