-- GET_SCHEMERATE(scheme, bill type, room category, item, hospital): the rate an insurance scheme
-- pays for an item (BillingDAL, PharmacyDAL, IPAdmissionDAL GetSchemeRate, ServiceEntryDAL
-- getProcSchemeRate, PhysiotherapyDAL, LabPortalDAL): bill type 'I' the in-patient rate
-- SCHEMEIP.SCN_IPRATE of the room category (any, when none is given), else the out-patient rate
-- SCHEMEOP.SCN_OPRATE; NULL when the scheme does not list the item at the hospital.
CREATE OR REPLACE FUNCTION get_schemerate(p_sccode text, p_billtype text, p_rccode text, p_pdcode text, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN p_billtype = 'I'
                THEN (SELECT scn_iprate FROM schemeip
                       WHERE sc_code = p_sccode AND pd_code = p_pdcode AND scc_mhcode IS NOT DISTINCT FROM p_mhcode
                         AND (p_rccode IS NULL OR rc_code = p_rccode)
                       ORDER BY rc_code LIMIT 1)
                ELSE (SELECT scn_oprate FROM schemeop
                       WHERE sc_code = p_sccode AND pd_code = p_pdcode AND scc_mhcode IS NOT DISTINCT FROM p_mhcode
                       LIMIT 1) END
$$;
