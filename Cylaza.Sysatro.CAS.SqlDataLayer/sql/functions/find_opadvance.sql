-- FIND_OPADVANCE(hospital): the next OPADVANCE.AR_SLNO of the hospital for the current year, the
-- number GEN_OPADV_SLNO gives (BillingDAL.GetAdvSlNo, PharmacyDAL.GetAdvSlNo): year || hospital ||
-- a 6-digit running number.
CREATE OR REPLACE FUNCTION find_opadvance(p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('opadvance', 'ar_slno', to_char(localtimestamp, 'YYYY') || coalesce(p_mhcode, '')) $$;
