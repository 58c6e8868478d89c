-- FN_GETMINMAXFREESLOT(schedule, date, preferred time, doctor, slots wanted, hospital): the first run
-- of free consecutive slots of the doctor's appointment schedule (DOCAPPSCHEDULEMAST: consulting
-- hours DOD_CON_FROM..DOD_CON_TO cut into DON_DURATION-minute slots, less the break) on that day,
-- starting at or after the preferred time, as 'HH24:MI-HH24:MI' (start of the first slot, end of the
-- last); NULL when there is none (PortalUserDAL.getfreeslotavailability shows 'NIL-NIL'). A slot is
-- free when F_APPOINT_EXISTS finds no booking or block of the doctor over it, at any hospital.
CREATE OR REPLACE FUNCTION fn_getminmaxfreeslot(p_docslno text, p_date timestamp, p_prefer timestamp, p_docode text, p_count numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
    s record;
    v_day timestamp := date_trunc('day', p_date);
    v_slot interval;
    v_start timestamp;
    v_end timestamp;
BEGIN
    SELECT * INTO s FROM docappschedulemast WHERE doc_slno = p_docslno AND coalesce(don_duration, 0) > 0 LIMIT 1;
    IF NOT FOUND OR s.dod_con_from IS NULL OR s.dod_con_to IS NULL THEN
        RETURN NULL;
    END IF;
    v_slot := make_interval(mins => s.don_duration::integer);
    v_start := v_day + s.dod_con_from::time;
    LOOP
        v_end := v_start + v_slot * greatest(coalesce(p_count, 1), 1);
        EXIT WHEN v_end > v_day + s.dod_con_to::time;
        IF v_start::time >= p_prefer::time
           AND NOT (s.dod_break_from IS NOT NULL AND s.dod_break_to IS NOT NULL
                    AND v_start < v_day + s.dod_break_to::time AND v_end > v_day + s.dod_break_from::time)
           AND f_appoint_exists(v_start, v_end - v_slot, p_docode, 1, 0) = 0 THEN
            RETURN to_char(v_start, 'HH24:MI') || '-' || to_char(v_end, 'HH24:MI');
        END IF;
        v_start := v_start + v_slot;
    END LOOP;
    RETURN NULL;
END $$;
