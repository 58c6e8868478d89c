-- F_ORGANISM(organism code): the organism's name ORGANISM.ORC_DESC (LabResultDAL
-- GetOrganismDataForPrint, the culture report's ORC_DESC column); NULL for no code.
CREATE OR REPLACE FUNCTION f_organism(p_orcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT orc_desc FROM organism WHERE or_code = p_orcode LIMIT 1
$$;
