-- GEN_PCNO: the next OP petty cash voucher number OPPETTYCASH.PC_NO of the hospital
-- (OPPettyCashDAL.GePettyCashNo, SavePettyCash).
CREATE OR REPLACE FUNCTION gen_pcno(p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(pc_no::numeric), 0) + 1)::text
      FROM oppettycash
     WHERE pcc_mhcode = p_mhcode AND pc_no ~ '^[0-9]+$'
$$;
