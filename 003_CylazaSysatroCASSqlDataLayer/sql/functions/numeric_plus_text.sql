-- number + text (e.g. NVL(ITN_QOH, 0) + <stock text '3.4'>): Oracle converts the text to a number.
CREATE OR REPLACE FUNCTION numeric_plus_text(p_left numeric, p_right text) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT p_left + p_right::numeric $$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'numeric'::regtype AND oprright = 'text'::regtype) THEN
        CREATE OPERATOR + (LEFTARG = numeric, RIGHTARG = text, FUNCTION = numeric_plus_text);
    END IF;
END $$;
