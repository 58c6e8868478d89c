-- PROC_LPTESTSTATUSUPDATION(request serial): LabPortalDAL GetPendingproceduresDetails (LabPortalBLL)
-- before it lists a lab-portal request's tests, and SaveToLptestStatus after requests are saved.
-- Gives each test line of the request (PATPROCDREQDET) its LPTESTSTATUS rows, one per sub test of
-- the test's group (TESTGROUP, in TGN_NO order) or the test itself when it has no group, the
-- sample (SMC_SLNO) left for the sample collection to fill; lines that have them already keep them.
CREATE OR REPLACE PROCEDURE proc_lpteststatusupdation(p_prslno text)
LANGUAGE sql AS $$
    INSERT INTO lpteststatus (pr_slno, prn_itemslno, pd_code, tsc_pdcodesub)
    SELECT d.pr_slno, d.prn_itemslno, d.pd_code, coalesce(g.tg_pdcode, d.pd_code)
      FROM patprocdreqdet d LEFT JOIN testgroup g ON g.pd_code = d.pd_code
     WHERE d.pr_slno = p_prslno
       AND NOT EXISTS (SELECT 1 FROM lpteststatus s WHERE s.pr_slno = d.pr_slno AND s.prn_itemslno = d.prn_itemslno)
     ORDER BY d.prn_itemslno, g.tgn_no;
$$;
