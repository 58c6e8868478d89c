-- GEN_CROSSVISIT_SLNO: the next PATCROSSVISIT.CV_SLNO (a number) of a cross-consultation
-- (PendingReferenceRequestDAL.ConvertCrossVisit, ReferenceDAL.Save), also written as the closed
-- request's VISITREQMAST.VSC_SLNO, given the year and the hospital: year || a 6-digit running
-- number within the hospital's cross visits (CVC_MHCODE).
CREATE OR REPLACE FUNCTION gen_crossvisit_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patcrossvisit', 'cv_slno', p_year::text, 'cvc_mhcode', p_mhcode) $$;
