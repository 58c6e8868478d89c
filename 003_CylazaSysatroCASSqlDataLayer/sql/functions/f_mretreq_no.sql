-- F_MRETREQ_NO: the next medicine return request number MRETREQMAST.MRQ_NO of the hospital
-- (NSMedRefundReqDAL.GenMedReqno pads it to six digits).
CREATE OR REPLACE FUNCTION f_mretreq_no(p_mhcode text)
RETURNS numeric LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(mrq_no::numeric) INTO v_last
      FROM mretreqmast
     WHERE mh_code = p_mhcode AND mrq_no ~ '^[0-9]+$';
    RETURN coalesce(v_last, 0) + 1;
END $$;
