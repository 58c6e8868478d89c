-- FN_DAILYUSERCOLLECTION_SLNO: the next DAILYUSERCOLLECTION.DUC_SLNO (CollectionDAL
-- InsertUserCollectionDetails), given the year and the hospital: year || hospital || a 6-digit
-- running number.
CREATE OR REPLACE FUNCTION fn_dailyusercollection_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dailyusercollection', 'duc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
