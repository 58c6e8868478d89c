-- GEN_PHAM_STKADJ: the next outlet stock adjustment serial STKADJPH.ST_SLNO (IndentDAL
-- SaveStockAdj and SaveOutletStockAdj, one per line, each inserted before the next is taken;
-- _GenStockAdSlno), given the year, and on a central-hospital database also the hospital:
-- year [|| hospital] || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_pham_stkadj(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('stkadjph', 'st_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION gen_pham_stkadj(p_year text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_pham_stkadj(p_year, NULL) $$;
