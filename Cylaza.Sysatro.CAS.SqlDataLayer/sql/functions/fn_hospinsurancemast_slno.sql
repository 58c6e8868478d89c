-- FN_HOSPINSURANCEMAST_SLNO(year, hospital): the next HOSPINSURANCEMAST.HIC_SLNO, the serial of a
-- hospital insurance policy (InsuranceDAL.InsertHospInsurance, which refuses an empty one): year ||
-- hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_hospinsurancemast_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('hospinsurancemast', 'hic_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
