-- PROC_TESTRESULTUPDATION(bill, patient): SampleCollectionDAL.ExecuteLabProcedure
-- (SampleCollectionBLL) and the lab-portal billing of LabPortalDAL, once a bill is saved. Gives each
-- live lab line of the bill (BILLDETL whose test's category PROCATEGORY.PCC_TYPE is 'L', as the
-- lab's lists take them) its result rows, TESTRESULT, that the sample collection and result entry
-- fill: one per sub test of the test's group (TESTGROUP, TGN_NO kept) or the test itself when it
-- has none, with the sub test's group, normal type and report type and the patient's normal range
-- (PROC_NORMVALUEUPD). Lines that have result rows already keep them.
CREATE OR REPLACE PROCEDURE proc_testresultupdation(p_bmcslno text, p_ptno text)
LANGUAGE plpgsql AS $$
DECLARE
    r record;
BEGIN
    FOR r IN
        INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tgn_no, pt_no, ip_no, pg_code, tsc_normtype, pdc_testreptype, tsc_mhcode)
        SELECT d.bmc_slno, d.bmc_cnt, d.pd_code, coalesce(g.tg_pdcode, d.pd_code), g.tgn_no, coalesce(m.pt_no, p_ptno), m.ip_no,
               s.pg_code, s.pdc_normtype, s.pdc_reptype, m.mh_code
          FROM billdetl d
          JOIN billmast m ON m.bmc_slno = d.bmc_slno
          JOIN prodescription t ON t.pd_code = d.pd_code
          JOIN procategory c ON c.pc_code = t.pc_code AND c.pcc_type = 'L'
          LEFT JOIN testgroup g ON g.pd_code = d.pd_code
          JOIN prodescription s ON s.pd_code = coalesce(g.tg_pdcode, d.pd_code)
         WHERE d.bmc_slno = p_bmcslno AND coalesce(d.bmc_cancel, 'N') = 'N'
           AND NOT EXISTS (SELECT 1 FROM testresult x WHERE x.bmc_slno = d.bmc_slno AND x.bmc_cnt = d.bmc_cnt AND x.pd_code = d.pd_code)
        RETURNING bmc_slno, pd_code, tsc_pdcodesub, bmc_cnt
    LOOP
        CALL proc_normvalueupd(r.bmc_slno, r.pd_code, r.tsc_pdcodesub, r.bmc_cnt);
    END LOOP;
END $$;
