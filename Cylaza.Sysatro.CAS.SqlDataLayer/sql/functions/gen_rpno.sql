-- GEN_RPNO(bill series, cash/credit, patient flag, hospital): the next RECEIPTMAST.RP_NO (the
-- receipt number shown and printed) of that series and type in the hospital, 1 for its first.
CREATE OR REPLACE FUNCTION gen_rpno(p_blcode text, p_cacr text, p_patient text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(rp_no::numeric), 0) + 1)::text
      FROM receiptmast
     WHERE bl_code = p_blcode AND rpc_cacr = p_cacr AND mh_code = p_mhcode AND rp_no ~ '^[0-9]+$'
$$;
