-- GEN_NUR_NOTES_SLNO(year): the next nursing note serial PATNURSNOTES.NT_SLNO (InPatientDAL
-- GetSerialNumberForNursingNotes, called as a stored procedure with a return value; no BLL calls
-- it): year || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_nur_notes_slno(p_year numeric)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patnursnotes', 'nt_slno', p_year::text) $$;
