-- GEN_PHPCNO: the next PHPETTYCASH.PC_NO of a pharmacy outlet (PhPettyCashDAL GetPhPettyCashNo,
-- SavePettyCashPharmacy): the outlet's running number, 1 for its first entry.
CREATE OR REPLACE FUNCTION gen_phpcno(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(pc_no::numeric), 0) + 1)::text
      FROM phpettycash
     WHERE ou_code = p_oucode AND pc_no ~ '^[0-9]+$'
$$;
