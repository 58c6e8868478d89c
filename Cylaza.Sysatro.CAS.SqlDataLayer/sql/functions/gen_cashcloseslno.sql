-- GEN_CASHCLOSESLNO(date, hospital): the next CASHCLOSEMAST.CMC_SLNO (CashCloseDAL.Save, which
-- passes SYSDATE and the closing's hospital): year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_cashcloseslno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('cashclosemast', 'cmc_slno', to_char(p_date, 'YYYY') || coalesce(p_mhcode, '')) $$;
