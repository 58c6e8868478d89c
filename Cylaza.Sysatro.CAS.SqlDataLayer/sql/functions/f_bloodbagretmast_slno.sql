-- F_BLOODBAGRETMAST_SLNO: the next BLOODBAGRETMAST.BRC_SLNO (NSBloodReturnDAL.SaveBloodReturn),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_bloodbagretmast_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('bloodbagretmast', 'brc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
