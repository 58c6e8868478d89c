-- GEN_VISITREQ_SLNO: the next VISITREQMAST.VRQ_SLNO (PAssessmentDAL AdmisionRequest, AntenatalDAL,
-- ReferenceDAL), given the year and the hospital: hospital || yy || a 6-digit running number, the
-- form of AntenatalDAL's own fallback (hocode || yy || '000001').
CREATE OR REPLACE FUNCTION gen_visitreq_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(vrq_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM visitreqmast
     WHERE vrq_slno LIKE v_prefix || '%' AND length(vrq_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
