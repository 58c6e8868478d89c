-- GEN_REPOLASTYEARLY(year, hospital, kind): the next yearly running serial of a document kind in a
-- hospital, year || hospital || 6 digits, 1 for the year's first. Kind 'WLG' is the lab worklist
-- generation WORKLISTGENERATION.WLC_SLNO (SampleCollectionDAL.AcceptSample, the only caller).
CREATE OR REPLACE FUNCTION gen_repolastyearly(p_year text, p_mhcode text, p_kind text)
RETURNS text LANGUAGE plpgsql AS $$
BEGIN
    IF p_kind <> 'WLG' THEN
        RAISE EXCEPTION 'GEN_REPOLASTYEARLY: unknown document kind %', p_kind;
    END IF;
    RETURN next_serial('worklistgeneration', 'wlc_slno', p_year || coalesce(p_mhcode, ''));
END $$;
