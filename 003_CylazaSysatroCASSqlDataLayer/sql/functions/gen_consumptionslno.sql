-- GEN_CONSUMPTIONSLNO: the next DEPTCONSUMPTIONMAST.DEC_SLNO (IndentDAL GenStockConsumSlno and
-- InsertReagentItemConsumption), given the year, and on a central-hospital database also the
-- hospital: year [|| hospital] || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_consumptionslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(dec_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM deptconsumptionmast
     WHERE dec_slno LIKE v_prefix || '%' AND length(dec_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION gen_consumptionslno(p_year text)
RETURNS text LANGUAGE sql AS $$
    SELECT gen_consumptionslno(p_year, NULL);
$$;
