-- Oracle's DATE - DATE gives the difference in days as a number (0.5 = twelve hours); the
-- schema keeps Oracle DATE columns as timestamp, where PostgreSQL's own minus gives an interval.
-- This operator in schema public (ahead of pg_catalog in the search_path) gives the Oracle result,
-- so the code's (end - start)*24*60 is minutes, as the code expects.
CREATE OR REPLACE FUNCTION public.oracle_date_diff(p_end timestamp, p_start timestamp)
RETURNS numeric LANGUAGE sql IMMUTABLE AS $$
    SELECT extract(epoch FROM p_end OPERATOR(pg_catalog.-) p_start) / 86400
$$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '-' AND oprnamespace = 'public'::regnamespace
                    AND oprleft = 'timestamp'::regtype AND oprright = 'timestamp'::regtype) THEN
        CREATE OPERATOR public.- (LEFTARG = timestamp, RIGHTARG = timestamp, FUNCTION = public.oracle_date_diff);
    END IF;
END $$;

-- Oracle DATE - DATE in days also for orafce's DATE type (what TO_DATE returns): orafce's own
-- oracle.-(date, date) subtracts timestamps inside and breaks once public.-(timestamp, timestamp)
-- (above) gives days; this one in schema public comes first and gives the days.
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
