-- DECODE of a text subject against text search values with numeric results, e.g. DiagnoLinkDAL's
-- Decode('N','N', <claim amount>, <copayment>) where the subject is a value written into the SQL
-- as a literal: two untyped literals leave orafce's decode(anyelement, anyelement, numeric, ...)
-- unable to resolve ("could not determine polymorphic type" / "not unique"); Oracle takes them as
-- VARCHAR2. These overloads (1 to 14 pairs, with and without a default) take them; a NULL subject
-- matches a NULL search value, as in Oracle.
DO $$
DECLARE
    n int; d boolean; args text; body text;
BEGIN
    FOR n IN 1..14 LOOP
        FOREACH d IN ARRAY ARRAY[false, true] LOOP
            args := 'text';
            body := 'CASE';
            FOR i IN 1..n LOOP
                args := args || ', text, numeric';
                body := body || format(' WHEN $1 IS NOT DISTINCT FROM $%s THEN $%s', 2 * i, 2 * i + 1);
            END LOOP;
            IF d THEN
                args := args || ', numeric';
                body := body || format(' ELSE $%s', 2 * n + 2);
            END IF;
            EXECUTE format('CREATE OR REPLACE FUNCTION public.decode(%s) RETURNS numeric LANGUAGE sql IMMUTABLE AS %L',
                           args, 'SELECT ' || body || ' END');
        END LOOP;
    END LOOP;
END $$;
