-- OUT_MED_PROCESSDATE(date, outlet): called after each medicine movement of an outlet (issues,
-- damage, returns) "for recalculating the stock". The outlet's stock processing date
-- OUTLET.OUD_STEDIT (read as NVL(OUD_STEDIT, OUD_OPENDATE) for the process date) is brought back
-- to the movement's date when the movement falls before it, so processing starts again from there.
CREATE OR REPLACE PROCEDURE out_med_processdate(p_date timestamp, p_oucode text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE outlet SET oud_stedit = p_date
     WHERE ou_code = p_oucode AND oud_stedit > p_date;
END $$;
