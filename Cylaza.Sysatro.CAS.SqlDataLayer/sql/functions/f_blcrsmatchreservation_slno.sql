-- F_BLCRSMATCHRESERVATION_SLNO: the next BLOODCRSMATCHRESERVATION.BRC_SLNO of a cross-matched bag
-- reserved for a patient (BloodBankDAL SaveCrossMatchReservation), given the year and the
-- hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_blcrsmatchreservation_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('bloodcrsmatchreservation', 'brc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
