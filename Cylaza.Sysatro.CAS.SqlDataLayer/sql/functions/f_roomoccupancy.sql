-- F_ROOMOCCUPANCY: the next OPROOMOCCUPANCY.ORC_SLNO of a patient seated in a consulting room
-- (OpConsultDAL room assignment), given the year (TO_CHAR(SYSDATE,'YYYY')) and the hospital:
-- year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_roomoccupancy(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('oproomoccupancy', 'orc_slno', p_year || coalesce(p_mhcode, '')) $$;
