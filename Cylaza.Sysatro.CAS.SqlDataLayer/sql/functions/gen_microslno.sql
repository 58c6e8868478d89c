-- GEN_MICROSLNO: the next MICROMAST.MRC_SLNO of a microbiology result (LabResultDAL
-- SaveMicroscopyResultEntry and SaveCultruSesitvityResult store it as it is;
-- SaveMicrobiologyResult and SaveMicrobiologyResultType7 store hospital || its last 8
-- characters), given the year and the hospital: hospital || yy || a 6-digit running number, a form
-- all of them store alike.
CREATE OR REPLACE FUNCTION gen_microslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('micromast', 'mrc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
