-- Oracle DATE - DATE in days also for orafce's DATE type (what TO_DATE returns): orafce's own
-- oracle.-(date, date) subtracts timestamps inside and breaks once public.-(timestamp, timestamp)
-- (oracle_date_diff.sql) gives days; this one in schema public comes first and gives the days.
CREATE OR REPLACE FUNCTION public.oracle_date_diff(p_end oracle.date, p_start oracle.date)
RETURNS numeric LANGUAGE sql IMMUTABLE AS $$
    SELECT public.oracle_date_diff(p_end::timestamp, p_start::timestamp)
$$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '-' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'oracle.date'::regtype AND oprright = 'oracle.date'::regtype) THEN
        CREATE OPERATOR public.- (LEFTARG = oracle.date, RIGHTARG = oracle.date, FUNCTION = public.oracle_date_diff);
    END IF;
END $$;
