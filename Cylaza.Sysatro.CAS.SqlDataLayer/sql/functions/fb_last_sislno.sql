-- FB_LAST_SISLNO: the next SISMEDMAST.SIC_SLNO of a store issue (PharmacyStoreDAL.GetSISlNo, the
-- store issue saves), given the year (a number, or text) and the hospital: year || hospital || a
-- 6-digit running number, as FB_LAST_INDSLNO and FB_LAST_POSLNO number theirs.
CREATE OR REPLACE FUNCTION fb_last_sislno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('sismedmast', 'sic_slno', p_year || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION fb_last_sislno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_sislno(p_year::text, p_mhcode) $$;
