-- F_GROWTH(growth code): the growth's description GROWTH.GRC_DESC (LabResultDAL
-- GetOrganismDataForPrint, the culture report's GROWTH column); NULL for no code.
CREATE OR REPLACE FUNCTION f_growth(p_grcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT grc_desc FROM growth WHERE gr_code = p_grcode LIMIT 1
$$;
