-- GEN_SERVICE_SLNO(year, hospital): the next PATSERVICE.SV_SLNO, one service line of an
-- in-patient (ServiceEntryDAL, IPAdmissionDAL, BloodBankDAL): year || hospital || a 6-digit
-- running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_service_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patservice', 'sv_slno', p_year || coalesce(p_mhcode, '')) $$;
