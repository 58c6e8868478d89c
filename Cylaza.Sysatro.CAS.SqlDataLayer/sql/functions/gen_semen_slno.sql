-- GEN_SEMEN_SLNO: the next SEMENANALYSIS.SMN_SLNO of a semen analysis (LabResultDAL
-- SaveSemenAnalysisResult, which stores hospital || its last 8 characters), given the year and the
-- hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_semen_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('semenanalysis', 'smn_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
