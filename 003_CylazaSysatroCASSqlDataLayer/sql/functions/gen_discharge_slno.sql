-- GEN_DISCHARGE_SLNO: the next DISBILLMAST.DMC_SLNO (IpDischargeBillDAL GET_DMCSLNO / Save_Disbill),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_discharge_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(dmc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM disbillmast
     WHERE dmc_slno LIKE v_prefix || '%' AND length(dmc_slno) = length(v_prefix) + 6
       AND substr(dmc_slno, length(v_prefix) + 1) ~ '^[0-9]+$';
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
