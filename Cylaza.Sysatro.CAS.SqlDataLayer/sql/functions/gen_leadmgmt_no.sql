-- GEN_LEADMGMT_NO: the next lead number MKLEAD.LDC_NO (LeadManagementDAL SaveLeadStatus), given
-- the financial year ('2627', sent as a number) and the hospital: the financial year || a 6-digit
-- running number within it for the hospital.
CREATE OR REPLACE FUNCTION gen_leadmgmt_no(p_finyear numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('mklead', 'ldc_no', p_finyear::text, 'ldc_mhcode', p_mhcode) $$;
