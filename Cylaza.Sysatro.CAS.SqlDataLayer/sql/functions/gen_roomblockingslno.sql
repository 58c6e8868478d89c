-- GEN_ROOMBLOCKINGSLNO: the next ROOMBLOCKING.RBC_SLNO of a bed blocking (IPAdmissionDAL
-- saveRoomBlocking, VisitDAL.CAObservationMarkingSave), given the year and the hospital: year ||
-- hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_roomblockingslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('roomblocking', 'rbc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
