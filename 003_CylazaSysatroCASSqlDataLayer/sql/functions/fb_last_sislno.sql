-- FB_LAST_SISLNO: the next SISMEDMAST.SIC_SLNO of a store issue (PharmacyStoreDAL.GetSISlNo, the
-- store issue saves), given the year (a number, or text) and the hospital: year || hospital || a
-- 6-digit running number, as FB_LAST_INDSLNO and FB_LAST_POSLNO number theirs.
CREATE OR REPLACE FUNCTION fb_last_sislno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(sic_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM sismedmast
     WHERE sic_slno LIKE v_prefix || '%' AND length(sic_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION fb_last_sislno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_sislno(p_year::text, p_mhcode) $$;
