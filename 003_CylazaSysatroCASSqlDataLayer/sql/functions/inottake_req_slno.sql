-- INOTTAKE_REQ_SLNO: the next INOUTSUM.SLNO, a number (IntakeOutputDAL SaveNewInoutEntry /
-- InsertIntakeOutputEntry with the year and the hospital, ICUVitalSignsDAL with the year alone):
-- year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION inottake_req_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(slno::text, length(v_prefix) + 1)::numeric) INTO v_last
      FROM inoutsum
     WHERE slno::text LIKE v_prefix || '%' AND length(slno::text) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION inottake_req_slno(p_year text)
RETURNS text LANGUAGE sql AS $$ SELECT inottake_req_slno(p_year, '') $$;
