-- GEN_MED_REQ_SLNO: the next PATDRGREQMST.DR_SLNO (medicine requests: DrugDAL.InsertDrugScheduling,
-- IPPrescriptionDAL, PrescriptionDAL, eRxDAL ...), given the year and the hospital:
-- year || hospital || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_med_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(dr_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patdrgreqmst
     WHERE dr_slno LIKE v_prefix || '%' AND length(dr_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
