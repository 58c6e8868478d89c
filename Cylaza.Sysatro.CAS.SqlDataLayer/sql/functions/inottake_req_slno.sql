-- INOTTAKE_REQ_SLNO: the next INOUTSUM.SLNO, a number (IntakeOutputDAL SaveNewInoutEntry /
-- InsertIntakeOutputEntry with the year and the hospital, ICUVitalSignsDAL with the year alone):
-- year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION inottake_req_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('inoutsum', 'slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION inottake_req_slno(p_year text)
RETURNS text LANGUAGE sql AS $$ SELECT inottake_req_slno(p_year, '') $$;
