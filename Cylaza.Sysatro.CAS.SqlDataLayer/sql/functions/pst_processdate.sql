-- PST_PROCESSDATE(date, store): called after each medicine movement of a store (issues, GRN,
-- returns, claims, cancellations), as OUT_MED_PROCESSDATE is for an outlet. The store's stock
-- processing date PSTPARAM.PSD_EDIT (read as NVL(PSD_EDIT, PSD_STDATE) for the process date) is
-- brought back to the movement's date when the movement falls before it, so processing starts
-- again from there.
CREATE OR REPLACE PROCEDURE pst_processdate(p_date timestamp, p_stcode text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE pstparam SET psd_edit = p_date
     WHERE st_code = p_stcode AND psd_edit > p_date;
END $$;
