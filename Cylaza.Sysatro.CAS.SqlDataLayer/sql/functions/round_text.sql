-- ROUND(text[, places]): Oracle converts a character argument of ROUND to a number, so
-- ROUND(TO_CHAR(rate * qty - disc), 2) works there (ServiceEntryDAL.ListAllServiceEntry);
-- PostgreSQL has no round(text, integer). Empty text gives NULL, as Oracle's '' is NULL.
CREATE OR REPLACE FUNCTION public.round(text, integer) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$
    SELECT round(nullif(trim($1), '')::numeric, $2)
$$;
CREATE OR REPLACE FUNCTION public.round(text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$
    SELECT round(nullif(trim($1), '')::numeric)
$$;
