-- GEN_THEATSLNO: the next THEATBOOK.TB_SLNO of a theatre booking (TheaterDAL SaveTheaterBooking,
-- one per new booking, each inserted before the next is taken, and RescheduleAppointment), given
-- the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_theatslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('theatbook', 'tb_slno', p_year::text || coalesce(p_mhcode, '')) $$;
