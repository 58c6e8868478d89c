-- FN_GETLASTTHEATBOOKSTATUS: the cancel status (THEATBOOK.TB_CANCEL) of the newest booking in the
-- reschedule chain that starts at the given booking (each new booking points back to the one it
-- replaces through TBC_RESCH_TBSLNO); NSSurgeryRescheduleListDAL.GetSurReSchPendList keeps a
-- rescheduled surgery while that status is null or 'N'.
CREATE OR REPLACE FUNCTION fn_getlasttheatbookstatus(p_tbslno text)
RETURNS text LANGUAGE sql STABLE AS $$
    WITH RECURSIVE chain AS (
        SELECT tb_slno, tb_cancel, 1 AS lvl FROM theatbook WHERE tb_slno = p_tbslno
        UNION ALL
        SELECT t.tb_slno, t.tb_cancel, c.lvl + 1 FROM theatbook t JOIN chain c ON t.tbc_resch_tbslno = c.tb_slno
         WHERE c.lvl < 100)
    SELECT tb_cancel FROM chain ORDER BY lvl DESC LIMIT 1
$$;
