-- LAB_TWOWAY_UPDATION_NEW: LabResultDAL.UpdateLabResultFromInterface (LabResultBLL), one result of
-- an analyser: equipment, port, sample number (SMC_SLNO), sub test, text result, numeric result
-- (a number in the call's text), bill line serial (BMC_CNT), bill (BMC_SLNO), main test. The result
-- goes into the sub test's TESTRESULT row of that bill line as a machine result (EQ_CODE, entered,
-- not yet checked), unless the row is already checked; the sample's INTERFACE_SMPLIST rows
-- (GetPendingLabProceduresForInterface) are marked processed.
CREATE OR REPLACE PROCEDURE lab_twoway_updation_new(p_equipment text, p_port text, p_smcslno text, p_subcode text, p_charresult text,
                                                    p_numresult numeric, p_bmccnt text, p_bmcslno text, p_pdcode text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE testresult
       SET tsc_result = coalesce(p_charresult, p_numresult::text), tsn_result = p_numresult, eq_code = p_equipment,
           tsc_machineresult = 'Y', tsc_entered = 'Y', tsd_entdate = localtimestamp(0)
     WHERE bmc_slno = p_bmcslno AND pd_code = p_pdcode AND tsc_pdcodesub = p_subcode
       AND (p_bmccnt IS NULL OR bmc_cnt = p_bmccnt) AND coalesce(tsc_checked, 'N') <> 'Y';
    UPDATE interface_smplist SET ptc_processed = 'Y'
     WHERE smc_slno = p_smcslno AND tsc_pdcodesub = p_subcode;
END $$;
