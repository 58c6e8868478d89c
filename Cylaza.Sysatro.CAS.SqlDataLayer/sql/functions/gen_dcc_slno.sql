-- GEN_DCC_SLNO: the next DCRESULT.DCC_SLNO of a differential count result
-- (LabResultDAL.SaveDcResultEntry), given the year and the hospital: hospital || yy || a 6-digit
-- running number, the form of the other lab result serials (GEN_BGSLNO, GEN_MICROSLNO).
CREATE OR REPLACE FUNCTION gen_dcc_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dcresult', 'dcc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
