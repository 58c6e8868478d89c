-- Oracle's NUMBER type: a NUMBER-typed cast such as CAST(NULL AS NUMBER) (LaundryDAL.SearchGridUnifromIRVendor
-- keeps a union column numeric with it) needs a type of that name; PostgreSQL and orafce have none.
DO $$ BEGIN
    CREATE DOMAIN public.number AS numeric;
EXCEPTION WHEN duplicate_object THEN NULL;
END $$;
