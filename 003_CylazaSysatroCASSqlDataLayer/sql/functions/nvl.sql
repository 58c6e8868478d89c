-- NVL of a text column with a number (nvl(emn_code,1)): Oracle turns the number into text;
-- orafce's nvl(anyelement, anyelement) needs one type. The (text, text) form keeps
-- nvl(text_column, '') resolving to text once the (text, integer) form exists.
CREATE OR REPLACE FUNCTION public.nvl(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2::text) $$;
CREATE OR REPLACE FUNCTION public.nvl(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
