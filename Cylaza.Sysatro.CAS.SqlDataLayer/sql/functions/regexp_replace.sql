-- REGEXP_REPLACE(text, pattern) with two arguments: TVDisplaySystemDAL.TheatreStatusAndPBTokens.vb:31
-- (TVDisplaySystemBLL.DisplayTheatreStatus_TV), TheaterDAL.PatientArrivalAndPreOp/.TimePathStageSaves/.RevertReasons, OnlinePaymentDAL.vb:334 strip
-- what the pattern matches (the patient's initials from INITCAP(name), the dots of an alias).
-- Oracle's form: every match is replaced by nothing, and an empty result is NULL.
CREATE OR REPLACE FUNCTION public.regexp_replace(p_str text, p_pattern text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT nullif(pg_catalog.regexp_replace(p_str, p_pattern, '', 'g'), '') $$;
