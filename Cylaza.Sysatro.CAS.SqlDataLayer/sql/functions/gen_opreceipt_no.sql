-- GEN_OPRECEIPT_NO(hospital): the next collection receipt number RECPCOLLECTIONMAST.RC_NO of the
-- hospital (InsuranceDAL GenerateReceiptNo and InsertReceiptMaster), a running number.
CREATE OR REPLACE FUNCTION gen_opreceipt_no(p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(rc_no::numeric), 0) + 1)::text
      FROM recpcollectionmast
     WHERE mh_code IS NOT DISTINCT FROM p_mhcode AND rc_no ~ '^[0-9]+$'
$$;
