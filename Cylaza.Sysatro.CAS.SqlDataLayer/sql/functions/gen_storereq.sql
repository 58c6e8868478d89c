-- GEN_STOREREQ: the next STRMEDMAST.SRC_SLNO (IndentDAL/StoreRequisitionDAL InsertRequisitionRequest),
-- given the year: year || a 6-digit running number, so that the list's SUBSTR(SR_NO,-6) search
-- finds a requisition numbered by it.
CREATE OR REPLACE FUNCTION gen_storereq(p_year text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('strmedmast', 'src_slno', coalesce(p_year, '')) $$;
