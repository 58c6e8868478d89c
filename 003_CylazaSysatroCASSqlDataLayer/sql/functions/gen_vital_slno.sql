-- GEN_VITAL_SLNO: the next PATVITALSIGNS.VT_SLNO (ICUVitalSignsDAL.SaveNSVitalSigns,
-- IPVitalSignsDAL), given the reading's year and the hospital: hospital || yy || a 6-digit
-- running number.
CREATE OR REPLACE FUNCTION gen_vital_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(vt_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM patvitalsigns
     WHERE vt_slno LIKE v_prefix || '%' AND length(vt_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
