-- GET_ITEMPRATE(document no, document type, item, line serial): the purchase rate ITN_PRATE of
-- that store stock line (PSTMEDSTOCK), for a purchase return (PharmacyStoreDAL.GetItemPrate);
-- NULL when there is no such line.
CREATE OR REPLACE FUNCTION get_itemprate(p_docno text, p_doctype text, p_itcode text, p_itcslno text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT max(itn_prate) FROM pstmedstock
     WHERE itc_docno = p_docno AND itc_doctype = p_doctype AND it_code = p_itcode AND itc_slno = p_itcslno
$$;
