-- GEN_REQSLNO: the next RECORDREQUISITION.RR_SLNO (MRDChartIssueDAL/NSChartRequistionDAL GetSlno,
-- OutPatientDAL SaveChartRequest), given the year and the hospital: hospital || yy || a 6-digit
-- running number, the form the callers fall back to ('01' || '24' || '000001').
CREATE OR REPLACE FUNCTION gen_reqslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('recordrequisition', 'rr_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
