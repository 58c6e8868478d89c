-- GEN_CRMTICKETS: the next CRMTICKETS.CT_SLNO (CrmDAL.SaveTickets), given the year (a number) and
-- the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_crmtickets(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('crmtickets', 'ct_slno', p_year::text || coalesce(p_mhcode, '')) $$;
