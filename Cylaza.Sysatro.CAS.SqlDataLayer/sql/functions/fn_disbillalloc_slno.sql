-- FN_DISBILLALLOC_SLNO(financial year, hospital): the next DISBILLPAYEEALLOC.DPC_SLNO, the serial of
-- a discharge bill's payee allocation that all its lines carry (BedshiftListDAL.GetDPCSLNO, given
-- BedshiftListDAL.Getfinyear's year): year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_disbillalloc_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('disbillpayeealloc', 'dpc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
