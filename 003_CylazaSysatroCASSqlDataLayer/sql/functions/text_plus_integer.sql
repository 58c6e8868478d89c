-- text + number (PatientMessageDAL.SaveEditMessage: NVL(MAX(SUBSTR(PMN_SLNO,5,10)),0)+1, a running
-- number cut out of a text serial): Oracle converts the text to a number; PostgreSQL has no such operator.
CREATE OR REPLACE FUNCTION text_plus_integer(p_left text, p_right integer) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left::numeric + p_right $$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'integer'::regtype) THEN
        CREATE OPERATOR + (LEFTARG = text, RIGHTARG = integer, FUNCTION = text_plus_integer);
    END IF;
END $$;
