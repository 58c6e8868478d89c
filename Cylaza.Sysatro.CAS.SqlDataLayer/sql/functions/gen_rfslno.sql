-- GEN_RFSLNO: the next lab/procedure bill refund serial REFUNDBILLMAST.RFC_SLNO (BillingDAL
-- GetLabRefundSlNo and SaveRefundEntry, OPBillDAL), given the year (or financial year: its last
-- two digits count) and the hospital: hospital || yy || a 6-digit running number (SaveRefundEntry
-- puts the hospital code again over the first two characters).
CREATE OR REPLACE FUNCTION gen_rfslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('refundbillmast', 'rfc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
