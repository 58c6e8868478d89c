-- FIND_OUBILLNO(bill no, outlet): the serial (BILLMAST.BMC_SLNO) of the outlet's bill with that
-- number (GEN_BILLNO numbers bills per outlet), the latest if several; NULL when none
-- (BillingDAL.GetPrevBmcSlNo, whose serial GetRefundAmount then reads).
CREATE OR REPLACE FUNCTION find_oubillno(p_billno text, p_oucode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT bmc_slno FROM billmast WHERE bm_no = p_billno AND ou_code = p_oucode
     ORDER BY bmd_date DESC NULLS LAST LIMIT 1
$$;
