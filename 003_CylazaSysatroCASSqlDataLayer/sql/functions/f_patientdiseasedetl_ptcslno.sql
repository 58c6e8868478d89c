-- F_PATIENTDISEASEDETL_PTCSLNO: the next PATIENTDISEASEDETL.PTC_SLNO (InfectiousDiseasesDAL
-- InsertInfectiousDisease), given the date (SYSDATE) and the hospital: yyyy || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION f_patientdiseasedetl_ptcslno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := to_char(p_date, 'YYYY') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(ptc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patientdiseasedetl
     WHERE ptc_slno LIKE v_prefix || '%' AND length(ptc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
