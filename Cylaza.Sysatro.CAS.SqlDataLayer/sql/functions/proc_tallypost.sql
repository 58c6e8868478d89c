-- PROC_TALLYPOST(posting type, hospital, date, user, Tally company, OUT error): FAInterfaceDAL
-- GetProcedureTallyIntegration (FAInterfaceBLL), the same posting as PROC_FAPOST for the
-- hospital's Tally company: the module's POST.POD_DATE and the ACCINTERFACEMAST record of the run.
CREATE OR REPLACE PROCEDURE proc_tallypost(p_type text, p_mhcode text, p_date timestamp, p_uscode text, p_company text, OUT p_error text)
LANGUAGE plpgsql AS $$
BEGIN
    CALL proc_fapost(p_type, p_mhcode, p_date, p_uscode, NULL, p_error);
END $$;
