-- GEN_MRDSERIALNO(year as text, hospital): the next yearly medical-record serial number
-- (RegistrationDAL.GetMRDSerialno), which the visit save writes as VISITMAST.PTC_MRDSERNO:
-- year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_mrdserialno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('visitmast', 'ptc_mrdserno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
