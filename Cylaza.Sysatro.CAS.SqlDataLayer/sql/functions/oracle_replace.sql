-- Oracle's REPLACE(s, search, NULL) removes the search string and REPLACE(s, NULL, x) gives s;
-- PostgreSQL's replace gives NULL for a NULL argument (the stand-in sends '' as NULL). This one in
-- schema public (ahead of pg_catalog in the search_path) gives the Oracle result, e.g. for
-- replace(sac_alias,'.','') || '. ' || ptc_ptname; the two-argument form is Oracle's too.
CREATE OR REPLACE FUNCTION public.replace(p_str text, p_search text, p_with text DEFAULT NULL) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN p_search IS NULL THEN p_str
                ELSE pg_catalog.replace(p_str, p_search, coalesce(p_with, '')) END
$$;
