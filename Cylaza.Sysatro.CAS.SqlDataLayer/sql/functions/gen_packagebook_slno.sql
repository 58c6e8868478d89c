-- GEN_PACKAGEBOOK_SLNO: the next PORTALPACKAGEBOOKINGS.PBC_SLNO of a portal package booking
-- (PortalUserDAL.SavePackageBooking), given the year and the hospital: year || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_packagebook_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('portalpackagebookings', 'pbc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
