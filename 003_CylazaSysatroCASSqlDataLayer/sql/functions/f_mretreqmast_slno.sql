-- F_MRETREQMAST_SLNO: the next MRETREQMAST.MRQ_SLNO (NSMedRefundReqDAL.GenMedReqSlno), given the
-- year and the hospital: hospital || two-digit year || a 6-digit running number, the form the
-- caller falls back to ('P' and 2025 give 'P25000001') when there is none yet.
CREATE OR REPLACE FUNCTION f_mretreqmast_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || right(p_year::text, 2);
    v_last numeric;
BEGIN
    SELECT max(substr(mrq_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM mretreqmast
     WHERE mrq_slno LIKE v_prefix || '%' AND length(mrq_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
