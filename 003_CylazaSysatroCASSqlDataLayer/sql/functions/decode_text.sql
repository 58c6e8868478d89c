-- DECODE over text with a bind value as subject or search: the stand-in sends an empty string
-- as an untyped NULL, and orafce's decode(anyelement, anyelement, ...) cannot take two untyped
-- arguments ("could not determine polymorphic type"); Oracle binds strings as VARCHAR2. These
-- all-text overloads (1 to 14 pairs, with and without a default) take them, e.g.
-- SettingsDAL.GetHospitalSettings' decode(?,'Y',nvl(..),..). A NULL subject matches a NULL search.
DO $$
DECLARE
    n int; d boolean; args text; body text;
BEGIN
    FOR n IN 1..14 LOOP
        FOREACH d IN ARRAY ARRAY[false, true] LOOP
            args := 'text';
            body := 'CASE';
            FOR i IN 1..n LOOP
                args := args || ', text, text';
                body := body || format(' WHEN $1 IS NOT DISTINCT FROM $%s THEN $%s', 2 * i, 2 * i + 1);
            END LOOP;
            IF d THEN
                args := args || ', text';
                body := body || format(' ELSE $%s', 2 * n + 2);
            END IF;
            EXECUTE format('CREATE OR REPLACE FUNCTION public.decode(%s) RETURNS text LANGUAGE sql IMMUTABLE AS %L',
                           args, 'SELECT ' || body || ' END');
        END LOOP;
    END LOOP;
END $$;
