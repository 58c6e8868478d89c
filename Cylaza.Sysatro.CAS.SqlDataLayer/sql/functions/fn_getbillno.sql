-- FN_GETBILLNO: the next document number of a module's document type in a hospital, as text
-- (CollectionDAL: 'CL','DUC' for DAILYUSERCOLLECTION.DU_NO). A running number per hospital; a
-- type no caller here has yet raises an error instead of giving a number that could repeat.
CREATE OR REPLACE FUNCTION fn_getbillno(p_module text, p_type text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    IF upper(p_module) = 'CL' AND upper(p_type) = 'DUC' THEN
        SELECT max(du_no::numeric) INTO v_last
          FROM dailyusercollection
         WHERE mh_code IS NOT DISTINCT FROM p_mhcode AND du_no ~ '^[0-9]+$';
    ELSE
        RAISE EXCEPTION 'fn_getbillno: no numbering for %/%', p_module, p_type;
    END IF;
    RETURN (coalesce(v_last, 0) + 1)::text;
END $$;
