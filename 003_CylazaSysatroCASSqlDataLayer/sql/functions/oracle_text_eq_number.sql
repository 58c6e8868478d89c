-- text = number (DrugDAL.InsertDrugScheduling: "... from dosagemast where DS_CODE=3";
-- EclaimResubmissionDAL.SaveDenialDetails: "trim(serialno)=TO_NUMBER(?)"): Oracle compares a
-- character value with a number by turning the text into a number (a non-numeric value fails, as
-- ORA-01722 does); PostgreSQL has no such operators. These in schema public give the Oracle result.
CREATE OR REPLACE FUNCTION public.oracle_text_eq_integer(p_left text, p_right integer) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left::numeric = p_right $$;
CREATE OR REPLACE FUNCTION public.oracle_text_eq_numeric(p_left text, p_right numeric) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left::numeric = p_right $$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'text'::regtype AND oprright = 'integer'::regtype) THEN
        CREATE OPERATOR public.= (LEFTARG = text, RIGHTARG = integer, FUNCTION = public.oracle_text_eq_integer);
    END IF;
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'text'::regtype AND oprright = 'numeric'::regtype) THEN
        CREATE OPERATOR public.= (LEFTARG = text, RIGHTARG = numeric, FUNCTION = public.oracle_text_eq_numeric);
    END IF;
END $$;
