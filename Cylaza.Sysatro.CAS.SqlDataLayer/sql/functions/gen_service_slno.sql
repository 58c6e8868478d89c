-- GEN_SERVICE_SLNO(year, hospital): the next PATSERVICE.SV_SLNO, one service line of an
-- in-patient (ServiceEntryDAL, IPAdmissionDAL, BloodBankDAL, PhysiotherapyDAL.GenerateSlNo):
-- hospital || 2-digit year || a 6-digit running number, the form PhysiotherapyDAL builds itself
-- (its fallback hospital || yy || 000001; its next line hospital || the last 8 digits + 1).
-- The year comes as text (to_char(sysdate, 'YYYY'), Now.Year.ToString) or as a number
-- (PhysiotherapyDAL.GenerateSlNo).
CREATE OR REPLACE FUNCTION gen_service_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patservice', 'sv_slno', coalesce(p_mhcode, '') || right(p_year, 2)) $$;

CREATE OR REPLACE FUNCTION gen_service_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_service_slno(p_year::text, p_mhcode) $$;
