-- GEN_OPSLNO: the next consolidated OP bill serial OPBILLMAST.OPC_SLNO (OPBillDAL GetOPCSlNo and
-- SaveOPConsoleBill), given the (financial) year and the hospital: hospital || yy || a 6-digit
-- running number, as GEN_RPCSLNO numbers the receipt bills it takes in.
CREATE OR REPLACE FUNCTION gen_opslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(opc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM opbillmast
     WHERE opc_slno LIKE v_prefix || '%' AND length(opc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
