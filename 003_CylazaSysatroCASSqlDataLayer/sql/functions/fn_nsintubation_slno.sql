-- FN_NSINTUBATION_SLNO: the next INTUBATIONDETAILS.ITC_SLNO (IntubationDetailsDAL
-- SaveIntubationDetails), given the year and the hospital: year || hospital || a 6-digit running
-- number.
CREATE OR REPLACE FUNCTION fn_nsintubation_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(itc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM intubationdetails
     WHERE itc_slno LIKE v_prefix || '%' AND length(itc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
