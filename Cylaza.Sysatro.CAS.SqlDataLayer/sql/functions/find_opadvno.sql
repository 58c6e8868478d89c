-- FIND_OPADVNO(advance no, from, to, hospital): the serial (OPADVANCE.AR_SLNO) of the hospital's
-- OP advance receipt with that number taken between the two dates (the financial year; advance
-- numbers of GEN_OPADVANCE_NO restart), the latest if several; NULL when none (OpRefundDAL.GetArnslno).
CREATE OR REPLACE FUNCTION find_opadvno(p_arno text, p_from timestamp, p_to timestamp, p_mhcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT ar_slno FROM opadvance
     WHERE ar_no = p_arno AND mh_code = p_mhcode AND ard_date BETWEEN p_from AND p_to
     ORDER BY ard_date DESC LIMIT 1
$$;
