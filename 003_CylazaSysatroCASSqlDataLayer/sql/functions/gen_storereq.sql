-- GEN_STOREREQ: the next STRMEDMAST.SRC_SLNO (IndentDAL/StoreRequisitionDAL InsertRequisitionRequest),
-- given the year: year || a 6-digit running number, so that the list's SUBSTR(SR_NO,-6) search
-- finds a requisition numbered by it.
CREATE OR REPLACE FUNCTION gen_storereq(p_year text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '');
    v_last numeric;
BEGIN
    SELECT max(substr(src_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM strmedmast
     WHERE src_slno LIKE v_prefix || '%' AND length(src_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
