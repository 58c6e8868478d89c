-- GEN_BLOCKTHEATRE_SLNO: the next BLOCKTHEATRE.BLK_SLNO of a theatre block
-- (TheaterDAL.BlockUnblockTheatreTable), given the year and the hospital: year || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_blocktheatre_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('blocktheatre', 'blk_slno', p_year::text || coalesce(p_mhcode, '')) $$;
