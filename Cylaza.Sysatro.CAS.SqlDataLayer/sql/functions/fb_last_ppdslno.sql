-- FB_LAST_PPDSLNO: the next PORTALMULTIDOCTOR.PMC_SLNO of a doctor mapped to the patient portal
-- (PortalUserDAL SaveDoctorMapping and the portal doctor saves, each line inserted before the
-- next is numbered), given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fb_last_ppdslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('portalmultidoctor', 'pmc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
