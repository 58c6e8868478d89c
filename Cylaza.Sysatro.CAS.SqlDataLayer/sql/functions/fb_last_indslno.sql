-- FB_LAST_INDSLNO: the next INDENTMAST.INC_SLNO (IndentPreparationDAL FetchIncSLNO/SaveIndentPreparation,
-- PharmacyStoreDAL), given the year (a number, or TO_CHAR(SYSDATE,'YYYY')) and the hospital:
-- year || hospital || a 6-digit running number, so that the newest serial sorts last.
CREATE OR REPLACE FUNCTION fb_last_indslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('indentmast', 'inc_slno', p_year::text || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION fb_last_indslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_indslno(p_year::numeric, p_mhcode) $$;
