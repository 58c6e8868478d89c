-- F_MRETREQMAST_SLNO: the next MRETREQMAST.MRQ_SLNO (NSMedRefundReqDAL.GenMedReqSlno), given the
-- year and the hospital: hospital || two-digit year || a 6-digit running number, the form the
-- caller falls back to ('P' and 2025 give 'P25000001') when there is none yet.
CREATE OR REPLACE FUNCTION f_mretreqmast_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('mretreqmast', 'mrq_slno', coalesce(p_mhcode, '') || right(p_year::text, 2)) $$;
