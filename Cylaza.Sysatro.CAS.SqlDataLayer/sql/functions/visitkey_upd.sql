-- VISITKEY_UPD(date, patient, hospital): TheaterDAL.GetVisitKey(ptno, mh_code), the database form
-- of TheaterDAL.VisitKey_UPD: the patient's open visit key (VISITKEY, bill not generated) of that
-- day at the hospital, the newest when several; without one, a new VISITKEY row of the day
-- numbered by GEN_VISITKEY.
CREATE OR REPLACE FUNCTION visitkey_upd(p_date timestamp, p_ptno text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_key text;
BEGIN
    SELECT vsc_slno INTO v_key FROM visitkey
     WHERE pt_no = p_ptno AND vsc_mhcode = p_mhcode AND vsd_billgenerated = 'N'
       AND vsd_date >= date_trunc('day', p_date) AND vsd_date < date_trunc('day', p_date) + interval '1 day'
     ORDER BY vsc_slno DESC LIMIT 1;
    IF v_key IS NULL THEN
        v_key := gen_visitkey(p_date, p_mhcode);
        INSERT INTO visitkey (vsc_slno, vsd_date, pt_no, vsc_mhcode, vsd_billgenerated)
        VALUES (v_key, date_trunc('day', p_date), p_ptno, p_mhcode, 'N');
    END IF;
    RETURN v_key;
END $$;
