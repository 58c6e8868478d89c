-- GEN_SERVICE_NO(financial year, hospital): the next service entry number PATSERVICE.SVC_NO, which
-- all the lines saved together share (ServiceEntryDAL GetServiceId, InsertEquipServiceEntry,
-- InsertMultiServiceEntry): financial year || hospital || a 6-digit running number.
-- GEN_SERVICE_NO(year), the calendar year as a number and no hospital (PhysiotherapyDAL
-- SavePhysioTherapyResult, BloodBankDAL UpdateCrossMatchedBagStatus): year || a 6-digit number.
CREATE OR REPLACE FUNCTION gen_service_no(p_finyear text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patservice', 'svc_no', p_finyear || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION gen_service_no(p_year numeric)
RETURNS text LANGUAGE sql AS $$ SELECT gen_service_no(p_year::text, NULL) $$;
