-- F_MRETREQ_NO: the next medicine return request number MRETREQMAST.MRQ_NO of the hospital
-- (NSMedRefundReqDAL.GenMedReqno pads it to six digits).
CREATE OR REPLACE FUNCTION f_mretreq_no(p_mhcode text)
RETURNS numeric LANGUAGE sql AS $$
    SELECT coalesce(max(mrq_no::numeric), 0) + 1
      FROM mretreqmast
     WHERE mh_code = p_mhcode AND mrq_no ~ '^[0-9]+$'
$$;
