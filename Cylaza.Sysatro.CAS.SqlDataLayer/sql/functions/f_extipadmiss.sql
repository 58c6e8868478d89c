-- F_EXTIPADMISS: the next EXTIPADMISS.EAC_SLNO of an external (empanelled) admission
-- (OutPatientDAL EmpanelledPatientAdmit), given the year and the hospital: year || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION f_extipadmiss(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('extipadmiss', 'eac_slno', p_year::text || coalesce(p_mhcode, '')) $$;
