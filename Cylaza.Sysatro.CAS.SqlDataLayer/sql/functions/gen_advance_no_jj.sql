-- GEN_ADVANCE_NO_JJ(counter): the next in-patient advance receipt number IPADVANCE.AR_NO of a
-- cash counter (IPAdmissionDAL GetAdvNo and SaveAdvanceEntry), six digits.
CREATE OR REPLACE FUNCTION gen_advance_no_jj(p_cncode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(ar_no::numeric), 0) + 1)::text, 6, '0')
      FROM ipadvance
     WHERE cn_code IS NOT DISTINCT FROM p_cncode AND ar_no ~ '^[0-9]+$'
$$;
