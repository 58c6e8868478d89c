-- GEN_OPADVANCE_NO: the next advance receipt number OPADVANCE.AR_NO of the hospital
-- (OPAdvanceDAL/BillingDAL/PharmacyDAL GetAdvNo, OPAdvanceDAL.SaveAdvanceEntry).
CREATE OR REPLACE FUNCTION gen_opadvance_no(p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(ar_no::numeric), 0) + 1)::text
      FROM opadvance
     WHERE mh_code = p_mhcode AND ar_no ~ '^[0-9]+$'
$$;
