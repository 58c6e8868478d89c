-- FN_DELIVERYREGISTER_SLNO: the next DELIVERYREGISTER.DRC_SLNO (DeliveryEntryDAL.Save), given the year
-- and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION fn_deliveryregister_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('deliveryregister', 'drc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
