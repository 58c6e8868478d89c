-- CHK_IPNO_DUPL(pt_no[, hospital]): 'Y' when the patient has no current admission in the
-- hospital (IPADMISS not yet discharged, IPC_STATUS null, as FIND_ADMIT_IPNO finds it), so a new
-- IP number would not duplicate one; 'N' while admitted (IPAdmissionDAL
-- VaildateIpNumberDuplication; InPatientDAL: 'Y' is "Patient Already Discharged" to a bed
-- allocation; MRDChartInDAL and OPChartInDAL CheckPtno, IpDischargeBillDAL). Without a hospital
-- (InPatientDAL CheckINPatientExist) admissions of every hospital count, the number being taken
-- as a patient or an IP number.
CREATE OR REPLACE FUNCTION chk_ipno_dupl(p_ptno text, p_mhcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM ipadmiss WHERE pt_no = p_ptno AND ipc_mhcode = p_mhcode AND ipc_status IS NULL) THEN 'N' ELSE 'Y' END
$$;

CREATE OR REPLACE FUNCTION chk_ipno_dupl(p_ptno text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM ipadmiss WHERE p_ptno IN (pt_no, ip_no) AND ipc_status IS NULL) THEN 'N' ELSE 'Y' END
$$;
