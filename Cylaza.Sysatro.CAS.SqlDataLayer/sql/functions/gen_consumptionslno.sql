-- GEN_CONSUMPTIONSLNO: the next DEPTCONSUMPTIONMAST.DEC_SLNO (IndentDAL GenStockConsumSlno and
-- InsertReagentItemConsumption), given the year, and on a central-hospital database also the
-- hospital: year [|| hospital] || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_consumptionslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('deptconsumptionmast', 'dec_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION gen_consumptionslno(p_year text)
RETURNS text LANGUAGE sql AS $$
    SELECT gen_consumptionslno(p_year, NULL);
$$;

-- The year as a number (MedProductionDAL.SaveReturn).
CREATE OR REPLACE FUNCTION gen_consumptionslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_consumptionslno(p_year::text, p_mhcode) $$;
