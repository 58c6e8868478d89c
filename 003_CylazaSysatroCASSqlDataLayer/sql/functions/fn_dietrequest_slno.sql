-- FN_DIETREQUEST_SLNO: the next DIETREQUEST.DRC_SLNO (DietRequestDAL.Save), given the year (a number)
-- and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_dietrequest_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(drc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM dietrequest
     WHERE drc_slno LIKE v_prefix || '%' AND length(drc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
