-- FB_LAST_POSLNO: the next PORDMAST.POC_SLNO (PharmacyStoreDAL.SavePurchaseOrder and the other
-- purchase order saves), given the year and the hospital: year || hospital || a 6-digit running
-- number, as the save's retry takes it apart (year first, running number last). Called with the
-- year as a number or as text.
CREATE OR REPLACE FUNCTION fb_last_poslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('pordmast', 'poc_slno', p_year || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION fb_last_poslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT fb_last_poslno(p_year::text, p_mhcode) $$;
