-- FB_LSTPHOPDCNO: the last outlet opening stock document number (PHAMEDSTOP.ITC_DOCNO), 0 before the first;
-- IndentDAL.SaveOpeningStock SaveOpeningStock calls it without arguments (SELECT FB_LSTPHOPDCNO FROM DUAL) and numbers a new
-- line with it plus one, padded to 10 digits.
CREATE OR REPLACE FUNCTION fb_lstphopdcno() RETURNS numeric LANGUAGE sql AS $$
    SELECT coalesce(max(itc_docno::numeric), 0) FROM phamedstop
$$;
