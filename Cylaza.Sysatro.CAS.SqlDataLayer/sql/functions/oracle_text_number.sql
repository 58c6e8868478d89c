-- Text met with a number in = and +: Oracle turns the text into a number (a non-numeric value
-- fails, as ORA-01722 does); PostgreSQL has no such operators. These in schema public give the
-- Oracle result for the code's SQL:
--   text = number: DrugDAL.InsertDrugScheduling ("... from dosagemast where DS_CODE=3"),
--     EclaimResubmissionDAL.SaveDenialDetails ("trim(serialno)=TO_NUMBER(?)");
--   text + number: PatientMessageDAL.SaveEditMessage (NVL(MAX(SUBSTR(PMN_SLNO,5,10)),0)+1, a
--     running number cut out of a text serial);
--   number + text: e.g. NVL(ITN_QOH, 0) + <stock text '3.4'>.
CREATE OR REPLACE FUNCTION public.oracle_text_eq_integer(p_left text, p_right integer) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left::numeric = p_right $$;
CREATE OR REPLACE FUNCTION public.oracle_text_eq_numeric(p_left text, p_right numeric) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left::numeric = p_right $$;
CREATE OR REPLACE FUNCTION public.text_plus_integer(p_left text, p_right integer) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left::numeric + p_right $$;
CREATE OR REPLACE FUNCTION public.numeric_plus_text(p_left numeric, p_right text) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left + p_right::numeric $$;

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
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'text'::regtype AND oprright = 'integer'::regtype) THEN
        CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = integer, FUNCTION = public.text_plus_integer);
    END IF;
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'numeric'::regtype AND oprright = 'text'::regtype) THEN
        CREATE OPERATOR public.+ (LEFTARG = numeric, RIGHTARG = text, FUNCTION = public.numeric_plus_text);
    END IF;
END $$;

-- number = text: Oracle turns the text into a number, as above: the session-lock code's
-- SID IN (SELECT SYS_CONTEXT('USERENV', 'SID')) over V$SESSION (v_session.sql).
CREATE OR REPLACE FUNCTION public.oracle_numeric_eq_text(p_left numeric, p_right text) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left = p_right::numeric $$;
DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'numeric'::regtype AND oprright = 'text'::regtype) THEN
        CREATE OPERATOR public.= (LEFTARG = numeric, RIGHTARG = text, FUNCTION = public.oracle_numeric_eq_text);
    END IF;
END $$;
