-- GEN_SUR_REQ_SLNO: the next PATSURREQMAST.SR_SLNO (IPSurgeryRequestDAL, TheaterDAL), given the year
-- and the hospital: year || hospital || a 6-digit running number, so that the newest is the
-- largest.
CREATE OR REPLACE FUNCTION gen_sur_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year::integer::text || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(sr_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patsurreqmast
     WHERE sr_slno LIKE v_prefix || '%' AND length(sr_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
