-- FN_NURSEDUTYHANDOVERMAST_SLNO: the next NURSEDUTYHANDOVERMAST.NDC_SLNO (NurseCallLogDAL
-- SaveNursingHandover), given a date in the year (TO_DATE('<year>','yyyy')) and the hospital:
-- hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_nursedutyhandovermast_slno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('nursedutyhandovermast', 'ndc_slno', coalesce(p_mhcode, '') || to_char(p_date, 'YY')) $$;
