-- FIND_SERVICE_RATE(procedure, room category, hospital): the rate of a procedure, the room
-- category's own (PRDESCDETL.PDN_AMOUNT) when one is set above 0, else the hospital's rate
-- (VW_PRODESCRIPTION.PDN_RATE), as the procedure lists of PAssessmentDAL/InvestigationDAL pick it;
-- NULL when the hospital does not offer it (ServiceEntryDAL/IPAdmissionDAL getProcServiceRate,
-- PhysiotherapyDAL, LabPortalDAL.SaveAcceptSample, which passes no room category).
CREATE OR REPLACE FUNCTION find_service_rate(p_pdcode text, p_rccode text, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT max(pdn_amount) FROM prdescdetl
                      WHERE pd_code = p_pdcode AND rc_code = p_rccode AND pdc_mhcode = p_mhcode AND pdn_amount > 0),
                    (SELECT max(pdn_rate) FROM vw_prodescription WHERE pd_code = p_pdcode AND mh_code = p_mhcode))
$$;
