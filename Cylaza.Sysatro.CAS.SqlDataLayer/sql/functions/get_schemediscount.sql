-- GET_SCHEMEDISCOUNT(scheme, bill type, room category, item, hospital): the discount percentage
-- an insurance scheme gives on an item (BillingDAL, PharmacyDAL, IPAdmissionDAL GetSchemeDiscount,
-- ServiceEntryDAL getProcSchemeDiscount, PhysiotherapyDAL, LabPortalDAL, which takes it off the
-- GET_SCHEMERATE rate): SCHEMEIP.SCN_DISCOUNTPER for bill type 'I' (of the room category, any
-- when none is given), else SCHEMEOP.SCN_DISCOUNTPER; NULL when the scheme does not list the item.
CREATE OR REPLACE FUNCTION get_schemediscount(p_sccode text, p_billtype text, p_rccode text, p_pdcode text, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN p_billtype = 'I'
                THEN (SELECT scn_discountper FROM schemeip
                       WHERE sc_code = p_sccode AND pd_code = p_pdcode AND scc_mhcode IS NOT DISTINCT FROM p_mhcode
                         AND (p_rccode IS NULL OR rc_code = p_rccode)
                       ORDER BY rc_code LIMIT 1)
                ELSE (SELECT scn_discountper FROM schemeop
                       WHERE sc_code = p_sccode AND pd_code = p_pdcode AND scc_mhcode IS NOT DISTINCT FROM p_mhcode
                       LIMIT 1) END
$$;
