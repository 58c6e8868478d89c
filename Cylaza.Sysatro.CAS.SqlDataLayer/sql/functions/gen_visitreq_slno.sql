-- GEN_VISITREQ_SLNO: the next VISITREQMAST.VRQ_SLNO (PAssessmentDAL AdmisionRequest, AntenatalDAL,
-- ReferenceDAL), given the year and the hospital: hospital || yy || a 6-digit running number, the
-- form of AntenatalDAL's own fallback (hocode || yy || '000001').
CREATE OR REPLACE FUNCTION gen_visitreq_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('visitreqmast', 'vrq_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
