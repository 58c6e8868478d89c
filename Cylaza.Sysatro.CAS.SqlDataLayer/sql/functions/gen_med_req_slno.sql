-- GEN_MED_REQ_SLNO: the next PATDRGREQMST.DR_SLNO (medicine requests: DrugDAL.InsertDrugScheduling,
-- IPPrescriptionDAL, PrescriptionDAL, eRxDAL ...), given the year and the hospital:
-- year || hospital || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_med_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patdrgreqmst', 'dr_slno', p_year::text || coalesce(p_mhcode, '')) $$;
