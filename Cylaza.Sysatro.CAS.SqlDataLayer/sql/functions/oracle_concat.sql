-- Oracle's || skips NULLs ('a' || NULL is 'a'; NULL || NULL is NULL), PostgreSQL's gives NULL.
-- These operators in schema public (ahead of pg_catalog in the search_path) give the Oracle
-- result, so e.g. DECODE(.., '', age || 'Y ') || DECODE(.., '', months || 'M ') keeps its parts.
CREATE OR REPLACE FUNCTION public.oracle_concat(p_left text, p_right text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN p_left IS NULL AND p_right IS NULL THEN NULL
                ELSE coalesce(p_left, '') OPERATOR(pg_catalog.||) coalesce(p_right, '') END
$$;
CREATE OR REPLACE FUNCTION public.oracle_concat(p_left anynonarray, p_right text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT public.oracle_concat(p_left::text, p_right) $$;
CREATE OR REPLACE FUNCTION public.oracle_concat(p_left text, p_right anynonarray) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT public.oracle_concat(p_left, p_right::text) $$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '||' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
        CREATE OPERATOR public.|| (LEFTARG = text, RIGHTARG = text, FUNCTION = public.oracle_concat);
        CREATE OPERATOR public.|| (LEFTARG = anynonarray, RIGHTARG = text, FUNCTION = public.oracle_concat);
        CREATE OPERATOR public.|| (LEFTARG = text, RIGHTARG = anynonarray, FUNCTION = public.oracle_concat);
    END IF;
END $$;
