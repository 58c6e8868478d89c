-- FB_LSTOPDCNO: the last store opening stock document number (PSTMEDSTOP.ITC_DOCNO), 0 before the first;
-- PharmacyStoreDAL.OpeningStock SaveOpeningStock calls it without arguments (SELECT FB_LSTOPDCNO FROM DUAL) and numbers
-- a new line with it plus one, padded to 10 digits.
CREATE OR REPLACE FUNCTION fb_lstopdcno() RETURNS numeric LANGUAGE sql AS $$
    SELECT coalesce(max(itc_docno::numeric), 0) FROM pstmedstop
$$;
