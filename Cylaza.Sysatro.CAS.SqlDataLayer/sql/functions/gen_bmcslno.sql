-- GEN_BMCSLNO: the next BILLMAST.BMC_SLNO (BillingDAL SaveBilling, LabPortalDAL), given the year
-- and the hospital: hospital || yy || a 6-digit running number (callers put the hospital code
-- over the first two characters again).
CREATE OR REPLACE FUNCTION gen_bmcslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('billmast', 'bmc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
