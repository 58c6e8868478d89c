-- NVL of a count with a quoted number (PFeedBackDAL.GetFeedBack: decode(nvl((select count(*) ..),'0'),'0',..)):
-- Oracle's NVL returns a number and turns '0' into one; here COUNT(*) is bigint and orafce's
-- nvl(anyelement, anyelement) gives bigint, which no DECODE overload takes with a quoted search
-- value. This (bigint, text) form returns numeric, as Oracle's NUMBER, so decode(numeric, '0', ..) resolves.
CREATE OR REPLACE FUNCTION public.nvl(bigint, text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1::numeric, nullif($2, '')::numeric) $$;
