-- F_PATIENTDISEASEDETL_PTCSLNO: the next PATIENTDISEASEDETL.PTC_SLNO (InfectiousDiseasesDAL
-- InsertInfectiousDisease), given the date (SYSDATE) and the hospital: yyyy || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION f_patientdiseasedetl_ptcslno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patientdiseasedetl', 'ptc_slno', to_char(p_date, 'YYYY') || coalesce(p_mhcode, '')) $$;
