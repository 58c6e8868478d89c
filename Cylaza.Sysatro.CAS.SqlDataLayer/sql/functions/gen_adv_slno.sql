-- GEN_ADV_SLNO(year, hospital): the next IPADVANCE.AR_SLNO (IPAdmissionDAL GetAdvSlNo and
-- SaveAdvanceEntry): year || hospital || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_adv_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ipadvance', 'ar_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
