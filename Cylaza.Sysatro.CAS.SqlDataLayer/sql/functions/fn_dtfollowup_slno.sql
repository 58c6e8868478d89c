-- FN_DTFOLLOWUP_SLNO: the next DTFOLLOWUPFORM.DFC_SLNO (DTAssesmentFollowUpDAL.SaveDietFollowUp),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_dtfollowup_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dtfollowupform', 'dfc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
