-- GEN_ADV_SLNO(year, hospital): the next IPADVANCE.AR_SLNO (IPAdmissionDAL GetAdvSlNo and
-- SaveAdvanceEntry): year || hospital || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_adv_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_year, '') || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(ar_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM ipadvance
     WHERE ar_slno LIKE v_prefix || '%' AND length(ar_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
