-- GEN_ADVOPREFUND_SLNO: the next OP advance refund serial REFUNDOPADVANCE.RFC_SLNO
-- (OpRefundDAL.GetRefSlNo, SaveRefundEntry), given the year and the hospital: year || hospital || a
-- 6-digit running number, as GEN_OPADV_SLNO numbers the advances.
CREATE OR REPLACE FUNCTION gen_advoprefund_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('refundopadvance', 'rfc_slno', p_year || coalesce(p_mhcode, '')) $$;
