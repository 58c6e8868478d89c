-- GEN_IPREFUND_SLNO: the next IPREFUNDMAST.RIC_SLNO of an IP credit note (IPcreditnoteDAL.GET_RICSLNO),
-- given the year and the hospital: year || hospital || a 6-digit running number, so that the
-- newest is the largest.
CREATE OR REPLACE FUNCTION gen_iprefund_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('iprefundmast', 'ric_slno', p_year::integer::text || coalesce(p_mhcode, '')) $$;
