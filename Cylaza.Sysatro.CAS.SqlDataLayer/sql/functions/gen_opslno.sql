-- GEN_OPSLNO: the next consolidated OP bill serial OPBILLMAST.OPC_SLNO (OPBillDAL GetOPCSlNo and
-- SaveOPConsoleBill), given the (financial) year and the hospital: hospital || yy || a 6-digit
-- running number, as GEN_RPCSLNO numbers the receipt bills it takes in.
CREATE OR REPLACE FUNCTION gen_opslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('opbillmast', 'opc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
