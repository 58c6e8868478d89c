-- V$SESSION and SYS_CONTEXT('USERENV', 'SID'): the session-lock areas' getVSesion
-- (SysatroSessionLockDAL.vb:296, BillingSysatroSessionLockDAL.vb:331, OPMediwareSessionLockDAL.vb:370),
-- ReceiptEntryDAL.vb:1771, OPBillDAL.DueAmountAndConsoleSplit.vb:178 and IpDischargeBillDAL.BillLockAndAllocation.vb:251 read TERMINAL,
-- OSUSER, SID and SERIAL# of their own connection's session, which the pages keep on the locks they
-- take (TRN_ORASID/TRN_ORASERIAL, IPC_ORASID, ...) and KillSession matches again.
-- One row per PostgreSQL session: SID its server process id, SERIAL# its start in whole seconds
-- (with SID it names one session, as in Oracle, where a SID is used again), TERMINAL the client's
-- host (or 'localhost' over a local socket), OSUSER the login (the server does not know the
-- client's OS user).
CREATE OR REPLACE VIEW public."v$session" AS
SELECT pid::numeric AS sid, floor(extract(epoch FROM backend_start))::numeric AS "serial#",
       coalesce(client_hostname, host(client_addr), 'localhost') AS terminal, usename::text AS osuser
FROM pg_catalog.pg_stat_activity WHERE backend_type = 'client backend';

-- SYS_CONTEXT('USERENV', 'SID'): the calling session's SID, as text as in Oracle.
CREATE OR REPLACE FUNCTION public.sys_context(p_namespace text, p_parameter text) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN upper(p_namespace) = 'USERENV' AND upper(p_parameter) = 'SID' THEN pg_backend_pid()::text END
$$;
