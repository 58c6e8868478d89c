-- GEN_SUR_REQ_SLNO: the next PATSURREQMAST.SR_SLNO (IPSurgeryRequestDAL, TheaterDAL), given the year
-- and the hospital: year || hospital || a 6-digit running number, so that the newest is the
-- largest.
CREATE OR REPLACE FUNCTION gen_sur_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patsurreqmast', 'sr_slno', p_year::integer::text || coalesce(p_mhcode, '')) $$;
