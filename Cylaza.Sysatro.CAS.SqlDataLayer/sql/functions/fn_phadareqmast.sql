-- FN_PHADAREQMAST(year, hospital): the next PHADAREQMAST.DRC_SLNO, the serial of an outlet's damage
-- request (CssdDAL GetDamageRequestSlNo, which passes the year as a number, and
-- SaveDamageRequestForOutlet, as text): year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_phadareqmast(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('phadareqmast', 'drc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION fn_phadareqmast(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fn_phadareqmast(p_year::integer::text, p_mhcode) $$;
