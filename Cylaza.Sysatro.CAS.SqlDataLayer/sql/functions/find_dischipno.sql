-- FIND_DISCHIPNO(pt_no): the IP number of the patient's latest admission whose discharge bill is
-- not made yet (IPADMISS.DMC_SLNO empty: still in, or discharged and awaiting the bill), the one
-- the discharge bill and the discharge entry work on (IpDischargeBillDAL.GET_IPNO,
-- DischargeEntryDAL.GettingDischargeIpNo, BillingDAL.BL_FindDisIpNo); NULL when there is none.
CREATE OR REPLACE FUNCTION find_dischipno(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT ip_no FROM ipadmiss
     WHERE pt_no = p_ptno AND coalesce(trim(dmc_slno), '') = ''
     ORDER BY ipd_date DESC NULLS LAST LIMIT 1
$$;
