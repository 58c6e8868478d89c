-- FN_GENDYNFORMSLNO(year, hospital): the next DYNFORMDATAMAST.DFC_SLNO, the serial of a filled EMR
-- dynamic form (EMRIPDynamicPageGenerationDAL.SaveDynForm): year || hospital || a 6-digit running
-- number.
CREATE OR REPLACE FUNCTION fn_gendynformslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dynformdatamast', 'dfc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
