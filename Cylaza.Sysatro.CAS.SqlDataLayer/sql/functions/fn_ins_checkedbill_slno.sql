-- FN_INS_CHECKEDBILL_SLNO(year, hospital): the next INS_CHECKEDBILL.INC_SLNO, the serial an insurance
-- check of a bill is saved under (InsuranceDAL InsertCheckedBillInfo and
-- InsertCheckedBillInfoReSubmission): year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_ins_checkedbill_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ins_checkedbill', 'inc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
