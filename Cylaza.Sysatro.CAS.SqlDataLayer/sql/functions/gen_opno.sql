-- GEN_OPNO(bill series, cash/credit, patient flag): the next consolidated OP bill number
-- OPBILLMAST.OP_NO of that series and type (OPBillDAL GetOPNO and SaveOPConsoleBill), 1 for its
-- first, as GEN_RPNO numbers the receipt bills.
CREATE OR REPLACE FUNCTION gen_opno(p_blcode text, p_cacr text, p_patient text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(op_no::numeric), 0) + 1)::text
      FROM opbillmast
     WHERE bl_code IS NOT DISTINCT FROM p_blcode AND opc_cacr = p_cacr AND op_no ~ '^[0-9]+$'
$$;
