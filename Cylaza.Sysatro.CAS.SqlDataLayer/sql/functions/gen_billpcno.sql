-- GEN_BILLPCNO: the next BILLPETTYCASH.PC_NO of a billing outlet (BillPettyCashDAL
-- GetBillPettyCashNo, BillSavePettyCash): the outlet's running number, 1 for its first entry.
CREATE OR REPLACE FUNCTION gen_billpcno(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(pc_no::numeric), 0) + 1)::text
      FROM billpettycash
     WHERE ou_code = p_oucode AND pc_no ~ '^[0-9]+$'
$$;
