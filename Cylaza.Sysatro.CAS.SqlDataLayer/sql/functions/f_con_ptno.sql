-- F_CON_PTNO(pt_no): the patient number as bills, receipts and advances print it (BillingDAL
-- GetNewBillData and the refund bill, OPBillDAL, OPAdvanceDAL, LabResultDAL): the number as
-- registered, without surrounding blanks.
CREATE OR REPLACE FUNCTION f_con_ptno(p_ptno text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT trim(p_ptno) $$;
