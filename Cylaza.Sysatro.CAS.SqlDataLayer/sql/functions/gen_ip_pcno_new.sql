-- GEN_IP_PCNO_NEW: the next IPPETTYCASH.PC_NO of a hospital (IPPettyCashDAL.GePettyCashNo, which
-- SavePettyCash calls with the session's hospital code): its running number, 1 for its first entry.
CREATE OR REPLACE FUNCTION gen_ip_pcno_new(p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(pc_no::numeric), 0) + 1)::text
      FROM ippettycash
     WHERE itc_mhcode = p_mhcode AND pc_no ~ '^[0-9]+$'
$$;
