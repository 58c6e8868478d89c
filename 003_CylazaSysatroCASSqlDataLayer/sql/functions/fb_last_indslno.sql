-- FB_LAST_INDSLNO: the next INDENTMAST.INC_SLNO (IndentPreparationDAL FetchIncSLNO/SaveIndentPreparation,
-- PharmacyStoreDAL), given the year (a number, or TO_CHAR(SYSDATE,'YYYY')) and the hospital:
-- year || hospital || a 6-digit running number, so that the newest serial sorts last.
CREATE OR REPLACE FUNCTION fb_last_indslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(inc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM indentmast
     WHERE inc_slno LIKE v_prefix || '%' AND length(inc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION fb_last_indslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_indslno(p_year::numeric, p_mhcode) $$;
