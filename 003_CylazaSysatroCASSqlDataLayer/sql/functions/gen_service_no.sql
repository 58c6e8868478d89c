-- GEN_SERVICE_NO(financial year, hospital): the next service entry number PATSERVICE.SVC_NO, which
-- all the lines saved together share (ServiceEntryDAL GetServiceId, InsertEquipServiceEntry,
-- InsertMultiServiceEntry): financial year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_service_no(p_finyear text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patservice', 'svc_no', p_finyear || coalesce(p_mhcode, '')) $$;
