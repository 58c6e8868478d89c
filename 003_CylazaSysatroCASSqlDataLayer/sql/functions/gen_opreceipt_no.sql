-- GEN_OPRECEIPT_NO(hospital): the next collection receipt number RECPCOLLECTIONMAST.RC_NO of the
-- hospital (InsuranceDAL GenerateReceiptNo and InsertReceiptMaster), a running number.
CREATE OR REPLACE FUNCTION gen_opreceipt_no(p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(rc_no::numeric) INTO v_last
      FROM recpcollectionmast
     WHERE mh_code IS NOT DISTINCT FROM p_mhcode AND rc_no ~ '^[0-9]+$';
    RETURN (coalesce(v_last, 0) + 1)::text;
END $$;
