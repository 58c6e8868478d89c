-- PHAM_PROCESSDATE(date, outlet): called after a pharmacy outlet's medicine movements (issue
-- marking, CAIssueMarkingDAL; store returns, PharmacyStoreDAL), as OUT_MED_PROCESSDATE is for an
-- outlet. The pharmacy's stock processing date PHARMACY.PHD_STEDIT (read as NVL(PHD_STEDIT,
-- PHD_OPEN) for the process date, PharmacyStoreDAL) is brought back to the movement's date when the
-- movement falls before it, so processing starts again from there.
CREATE OR REPLACE PROCEDURE pham_processdate(p_date timestamp, p_oucode text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE pharmacy SET phd_stedit = p_date
     WHERE ou_code = p_oucode AND phd_stedit > p_date;
END $$;
