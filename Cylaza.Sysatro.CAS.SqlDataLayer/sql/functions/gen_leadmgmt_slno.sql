-- GEN_LEADMGMT_SLNO: the next MKLEAD.LDC_SLNO (LeadManagementDAL SaveLeadStatus), given the year
-- and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_leadmgmt_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('mklead', 'ldc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
