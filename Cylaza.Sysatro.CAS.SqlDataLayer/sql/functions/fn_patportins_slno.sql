-- FN_PATPORTINS_SLNO(year, hospital): the next PORTALINSURANCE.PIC_SLNO, the serial of a portal
-- patient's insurance (PortalUserDAL.UpdateInsurance, which passes the year as a number): year ||
-- hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_patportins_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('portalinsurance', 'pic_slno', p_year::integer::text || coalesce(p_mhcode, '')) $$;
