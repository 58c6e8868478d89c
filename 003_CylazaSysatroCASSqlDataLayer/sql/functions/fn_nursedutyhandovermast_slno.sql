-- FN_NURSEDUTYHANDOVERMAST_SLNO: the next NURSEDUTYHANDOVERMAST.NDC_SLNO (NurseCallLogDAL
-- SaveNursingHandover), given a date in the year (TO_DATE('<year>','yyyy')) and the hospital:
-- hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_nursedutyhandovermast_slno(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || to_char(p_date, 'YY');
    v_last numeric;
BEGIN
    SELECT max(substr(ndc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM nursedutyhandovermast
     WHERE ndc_slno LIKE v_prefix || '%' AND length(ndc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
