-- INITCAP(number): Oracle converts a numeric argument of INITCAP to text, so
-- initcap(nvl(NAN_BRADENSCORE,'')) works there (InPatientDAL.GetIPinitialAssessment);
-- PostgreSQL has no initcap(numeric).
CREATE OR REPLACE FUNCTION public.initcap(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT initcap($1::text)
$$;
