-- GEN_VITAL_SLNO: the next PATVITALSIGNS.VT_SLNO (ICUVitalSignsDAL.SaveNSVitalSigns,
-- IPVitalSignsDAL), given the reading's year and the hospital: hospital || yy || a 6-digit
-- running number.
CREATE OR REPLACE FUNCTION gen_vital_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patvitalsigns', 'vt_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
