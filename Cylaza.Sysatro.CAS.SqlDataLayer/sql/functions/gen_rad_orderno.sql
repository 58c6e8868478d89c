-- GEN_RAD_ORDERNO(year, hospital): the next radiology order (worklist) number (RadiologyDAL
-- GetNextOrderNo and UpdateOrderAcceptance, which writes it to BILLDETL.BDC_RADORDERNO behind a
-- prefix and stores its last 6 digits back as the year's LASTSLNOBILYEARLY 'RAD'/'RWL' counter of
-- the hospital): one more than that counter, 6 digits, '000001' for the year's first.
CREATE OR REPLACE FUNCTION gen_rad_orderno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(lan_lastslno), 0) + 1)::text, 6, '0')
      FROM lastslnobilyearly
     WHERE lnc_module = 'RAD' AND lnc_trans = 'RWL' AND la_year = p_year::text AND mh_code IS NOT DISTINCT FROM p_mhcode
$$;
