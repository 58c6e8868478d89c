-- GEN_INDENTNO: the next INDENTMAST.IN_NO of a store (IndentPreparationDAL FetchlastIndentNO/
-- SaveIndentPreparation, PharmacyStoreDAL): the store's running number, 6 digits, so that the
-- lists' ORDER BY IN_NO keeps issue order.
CREATE OR REPLACE FUNCTION gen_indentno(p_stcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(in_no::numeric), 0) + 1)::text, 6, '0')
      FROM indentmast
     WHERE st_code = p_stcode AND in_no ~ '^[0-9]+$'
$$;
