-- GEN_REFREQ_SLNO(year, hospital): the next refund request number REFUNDREQMAST.RRC_SLNO
-- (RefundRequestDAL.SaveRefundRequest): year || hospital || a 6-digit running number, so that the
-- newest is the largest.
CREATE OR REPLACE FUNCTION gen_refreq_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('refundreqmast', 'rrc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
