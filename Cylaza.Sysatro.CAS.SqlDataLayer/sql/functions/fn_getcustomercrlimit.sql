-- FN_GETCUSTOMERCRLIMIT(customer, date, amount, hospital) and PROC_CUSTOMERCRLIMIT_UPD: a credit
-- customer's limit at a hospital (CUSTOMER_MULTI.CUN_LIMIT, with the credit given so far in
-- CUN_AMTGIVEN, as RegistrationDAL/BillingDAL read them).
-- The function answers "flag,fits,limit,balance": flag 'Y' when the customer has a limit there
-- (the callers then book the amount with the procedure; 'N,Y,0,0' otherwise), fits 'Y' when the
-- amount is within the balance (limit less given), the limit, and that balance, whose 4th field
-- InvestigationDAL.GetCustomerCreditLimit reads (OPBillDAL, BillingDAL, BillRefundDAL, PharmacyDAL,
-- RegistrationDAL, MedicineReturnDAL, InvestigationDAL). The date is the visit's; the limit does
-- not depend on it.
CREATE OR REPLACE FUNCTION fn_getcustomercrlimit(p_cucode text, p_date timestamp, p_amount numeric, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT 'Y,' || CASE WHEN coalesce(p_amount, 0) <= cun_limit - coalesce(cun_amtgiven, 0) THEN 'Y' ELSE 'N' END
                            || ',' || trim_scale(cun_limit) || ',' || trim_scale(cun_limit - coalesce(cun_amtgiven, 0))
                       FROM customer_multi
                      WHERE cu_code = p_cucode AND mh_code = p_mhcode AND coalesce(cun_limit, 0) > 0 LIMIT 1), 'N,Y,0,0')
$$;

-- PROC_CUSTOMERCRLIMIT_UPD(customer, date, amount given, amount taken back, hospital, mode): books
-- credit on the customer's limit: CUN_AMTGIVEN rises by the first amount and falls by the second.
-- The callers pass mode 1 with a credit given (a bill, a cancelled refund) and 2 with one taken
-- back (a cancelled bill, a refund); the amounts already say which.
CREATE OR REPLACE PROCEDURE proc_customercrlimit_upd(p_cucode text, p_date timestamp, p_add numeric, p_sub numeric, p_mhcode text, p_mode numeric)
LANGUAGE sql AS $$
    UPDATE customer_multi SET cun_amtgiven = coalesce(cun_amtgiven, 0) + coalesce(p_add, 0) - coalesce(p_sub, 0)
     WHERE cu_code = p_cucode AND mh_code = p_mhcode;
$$;
