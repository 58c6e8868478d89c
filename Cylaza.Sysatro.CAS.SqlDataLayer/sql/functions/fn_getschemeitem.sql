-- FN_GETSCHEMEITEM(scheme, 'O'/'I', room category, procedure, hospital): 'Y' when the scheme covers
-- the procedure at the hospital, for out-patients in SCHEMEOP, for in-patients in SCHEMEIP under the
-- room category, as the billing lists mark an item insured; else 'N' (LabPortalDAL.SaveAcceptSample,
-- which then prices a covered item with GET_SCHEMERATE and the rest with FIND_SERVICE_RATE).
CREATE OR REPLACE FUNCTION fn_getschemeitem(p_sccode text, p_type text, p_rccode text, p_pdcode text, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN (upper(p_type) = 'I' AND EXISTS (SELECT 1 FROM schemeip WHERE sc_code = p_sccode AND pd_code = p_pdcode
                                                         AND rc_code IS NOT DISTINCT FROM p_rccode AND scc_mhcode = p_mhcode))
                  OR (upper(p_type) <> 'I' AND EXISTS (SELECT 1 FROM schemeop WHERE sc_code = p_sccode AND pd_code = p_pdcode
                                                         AND scc_mhcode = p_mhcode))
                THEN 'Y' ELSE 'N' END
$$;
