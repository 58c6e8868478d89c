-- GEN_CANDIETBOOK_SLNO: the next DIETBOOKINGMAST.DB_SLNO of an inpatient diet booking
-- (InPatDietBookingDAL.InsertDietRequest), given the year and the hospital: year || hospital || a
-- 6-digit running number, so that the newest is the largest (the DAL takes MAX(DB_SLNO) as the
-- latest booking).
CREATE OR REPLACE FUNCTION gen_candietbook_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(db_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM dietbookingmast
     WHERE db_slno LIKE v_prefix || '%' AND length(db_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
