-- GEN_ADVANCEOPREF_NO: the next OP advance refund number REFUNDOPADVANCE.RF_NO of the hospital
-- (OpRefundDAL.GetRefNo, SaveRefundEntry).
CREATE OR REPLACE FUNCTION gen_advanceopref_no(p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(rf_no::numeric), 0) + 1)::text
      FROM refundopadvance
     WHERE mh_code = p_mhcode AND rf_no ~ '^[0-9]+$'
$$;
