-- GEN_SERVICE_NO(financial year, hospital): the next service entry number PATSERVICE.SVC_NO, which
-- all the lines saved together share (ServiceEntryDAL GetServiceId, InsertEquipServiceEntry,
-- InsertMultiServiceEntry): financial year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_service_no(p_finyear text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_finyear || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(svc_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patservice
     WHERE svc_no LIKE v_prefix || '%' AND length(svc_no) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
