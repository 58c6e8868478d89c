-- DECODE whose results differ in type: Oracle returns the type of the first result (VARCHAR2 when
-- it is NULL) and converts the others to it. For a numeric subject with one integer search value
-- and a default: a text first result gives text, a numeric first result gives numeric, e.g.
-- MedProductionDAL's DECODE(NVL(loose,0), 0, qty, DECODE(frac, 0, qty || '.' || loose, n + m)).
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, numeric) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4::text END $$;
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, numeric, text) RETURNS numeric LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4::numeric END $$;
