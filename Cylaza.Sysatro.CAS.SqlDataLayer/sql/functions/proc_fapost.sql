-- PROC_FAPOST(posting type, hospital, date, user, first time, OUT error): FAInterfaceDAL
-- GetProcedureFAPosting (FAInterfaceBLL), the posting of a module's transactions (POST.POC_FLAG:
-- 'OPP' OP, 'IPP' IP, 'LBP' lab, 'PBP' pharmacy billing, 'CBP' collection, 'PUP' purchase) to the
-- accounts up to the date. The module's POST.POD_DATE becomes the date (the bills' edit and
-- cancel checks read it) and the run is recorded in ACCINTERFACEMAST (FAInterfaceDAL
-- GetTallyInterfacedate). A date before the module's last posting fails with a message, which the
-- page shows.
CREATE OR REPLACE PROCEDURE proc_fapost(p_type text, p_mhcode text, p_date timestamp, p_uscode text, p_first text, OUT p_error text)
LANGUAGE plpgsql AS $$
DECLARE
    v_last timestamp;
BEGIN
    SELECT pod_date INTO v_last FROM post WHERE poc_flag = p_type AND mh_code = p_mhcode;
    IF v_last > p_date THEN
        RAISE EXCEPTION 'Posting already done up to %', to_char(v_last, 'DD/MM/YYYY');
    END IF;
    UPDATE post SET pod_date = p_date WHERE poc_flag = p_type AND mh_code = p_mhcode;
    IF NOT FOUND THEN
        INSERT INTO post (poc_flag, mh_code, pod_date) VALUES (p_type, p_mhcode, p_date);
    END IF;
    INSERT INTO accinterfacemast (aic_mhcode, aic_pocflag, aid_date) VALUES (p_mhcode, p_type, p_date);
END $$;
