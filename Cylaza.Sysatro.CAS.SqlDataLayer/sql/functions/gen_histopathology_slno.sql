-- GEN_HISTOPATHOLOGY_SLNO: the next HISTOPATHOLOGY.HPC_SLNO of a histopathology report
-- (LabResultDAL SaveHistopathologyResult and SaveHistopathologyResult1), given the year and the
-- hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_histopathology_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('histopathology', 'hpc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
