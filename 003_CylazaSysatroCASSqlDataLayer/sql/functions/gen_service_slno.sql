-- GEN_SERVICE_SLNO(year, hospital): the next PATSERVICE.SV_SLNO, one service line of an
-- in-patient (ServiceEntryDAL, IPAdmissionDAL, BloodBankDAL): year || hospital || a 6-digit
-- running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_service_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(sv_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patservice
     WHERE sv_slno LIKE v_prefix || '%' AND length(sv_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
