-- GEN_LEADCOMM_SLNO: the next MKLEADCOMMU.LCC_SLNO of a lead communication
-- (LeadManagementDAL.SaveLeadCommunication), given the year and the hospital: year || hospital || a
-- 6-digit running number, as GEN_LEADMGMT_SLNO numbers the leads.
CREATE OR REPLACE FUNCTION gen_leadcomm_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('mkleadcommu', 'lcc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
