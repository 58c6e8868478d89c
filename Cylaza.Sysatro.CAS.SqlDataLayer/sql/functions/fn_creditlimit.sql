-- FN_CREDITLIMIT(mode, ip no, insurance serial, hospital, covered, previously covered): the check a
-- service entry page runs before saving an insured amount (ServiceEntryDAL.CreditLimit): whether
-- the admission's credit given (IPCREDITLIMIT.CREDIT_GIVEN, which the saves raise by the insured
-- net) less what the edited entry covered before plus what it covers now stays within its
-- CREDIT_LIMIT. NULL (the caller's "") when it does or the admission has no limit, else the message
-- to show. The entry's mode and insurance serial do not change the check.
CREATE OR REPLACE FUNCTION fn_creditlimit(p_mode text, p_ipno text, p_insslno text, p_mhcode text, p_covered numeric, p_precovered numeric)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT 'Credit limit exceeded: limit Rs. ' || trim_scale(credit_limit) || ', given Rs. ' || trim_scale(coalesce(credit_given, 0))
           || ', available Rs. ' || trim_scale(greatest(credit_limit - coalesce(credit_given, 0) + coalesce(p_precovered, 0), 0))
      FROM ipcreditlimit
     WHERE ip_no = p_ipno AND coalesce(credit_limit, 0) > 0
       AND coalesce(credit_given, 0) - coalesce(p_precovered, 0) + coalesce(p_covered, 0) > credit_limit
     LIMIT 1
$$;
