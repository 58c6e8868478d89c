-- GEN_PAREQUEST_SLNO: the next insurance policy serial PATINSURANCE.INS_SLNO.
-- With the hospital (VisitDAL.SaveVisit, RegistrationDAL InsertVisitPolicy): year || a 6-digit
-- number, of which the callers store hospital || the part after the first two characters, so the
-- number runs on the stored hospital || yy || 6 digits (their fallback is year || '000001').
-- With the year alone (PharmacyDAL.SaveInsurance, which stores it as it is): year || 6 digits.
CREATE OR REPLACE FUNCTION gen_parequest_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT p_year::text || right(next_serial('patinsurance', 'ins_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')), 6)
$$;

CREATE OR REPLACE FUNCTION gen_parequest_slno(p_year numeric)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patinsurance', 'ins_slno', p_year::text) $$;
