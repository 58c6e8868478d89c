-- GEN_LEADCOMM_NO(lead, hospital): the number of the next communication with a lead,
-- MKLEADCOMMU.LCC_NO (LeadManagementDAL SaveLeadCommunication, and GetFollowUpCnt, which shows it
-- as the follow-up count): one more than the lead's communications so far, 1 for the first.
CREATE OR REPLACE FUNCTION gen_leadcomm_no(p_ldcslno text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(lcc_no::numeric), 0) + 1)::text
      FROM mkleadcommu
     WHERE ldc_slno = p_ldcslno AND lcc_mhcode IS NOT DISTINCT FROM p_mhcode AND lcc_no ~ '^[0-9]+$'
$$;
