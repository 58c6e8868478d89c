-- GEN_REPOLASTYEARLY(year, hospital, kind): the next yearly running serial of a document kind in a
-- hospital, year || hospital || 6 digits, 1 for the year's first. Kind 'WLG' is the lab worklist
-- generation WORKLISTGENERATION.WLC_SLNO (SampleCollectionDAL.AcceptSample, the only caller).
CREATE OR REPLACE FUNCTION gen_repolastyearly(p_year text, p_mhcode text, p_kind text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    IF p_kind <> 'WLG' THEN
        RAISE EXCEPTION 'GEN_REPOLASTYEARLY: unknown document kind %', p_kind;
    END IF;
    SELECT max(substr(wlc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM worklistgeneration
     WHERE wlc_slno LIKE v_prefix || '%' AND length(wlc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
