-- FB_LAST_POSLNO: the next PORDMAST.POC_SLNO (PharmacyStoreDAL.SavePurchaseOrder and the other
-- purchase order saves), given the year and the hospital: year || hospital || a 6-digit running
-- number, as the save's retry takes it apart (year first, running number last). Called with the
-- year as a number or as text.
CREATE OR REPLACE FUNCTION fb_last_poslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(poc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM pordmast
     WHERE poc_slno LIKE v_prefix || '%' AND length(poc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION fb_last_poslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_poslno(p_year::text, p_mhcode) $$;
