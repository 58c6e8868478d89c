-- Database functions the code's SQL calls, for PostgreSQL 15 + orafce; load after schema.sql and
-- before functions/*.sql, whose serial-number generators call NEXT_SERIAL from here.
-- Written from what their callers pass and expect; more are added as their jobs need them.

-- NEXT_SERIAL(table, column, prefix[, scope column, scope value]): the next number of a series
-- "prefix || 6-digit running number", for the generators in functions/ (GEN_..., FN_..., F_...);
-- the code does not call it. The prefix followed by one more than the largest running number
-- among the column's values of that form, '000001' for the first; with a scope column, counted
-- only over the rows holding the scope value there (NULL matches NULL).
CREATE OR REPLACE FUNCTION next_serial(p_table text, p_column text, p_prefix text,
                                       p_scope_column text DEFAULT NULL, p_scope text DEFAULT NULL)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    EXECUTE format('SELECT max(substr(%1$I::text, length($1) + 1)::numeric) FROM %2$I
                     WHERE %1$I::text LIKE $1 || ''%%'' AND length(%1$I::text) = length($1) + 6
                       AND substr(%1$I::text, length($1) + 1) ~ ''^[0-9]+$''', p_column, p_table)
            || CASE WHEN p_scope_column IS NULL THEN '' ELSE format(' AND %I IS NOT DISTINCT FROM $2', p_scope_column) END
       INTO v_last USING p_prefix, p_scope;
    RETURN p_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

-- NEXT_SERIAL_KEPT(table, column, prefix, module, transaction, year, hospital): NEXT_SERIAL for
-- the generators whose callers take several numbers before they write one (GEN_PST_STKADJ,
-- GEN_RMALL_SLNO): the number handed out last is kept in LASTSLNOBILYEARLY (LNC_MODULE,
-- LNC_TRANS, LA_YEAR, MH_CODE), the yearly counter table, and each call gives one more than the
-- larger of it and the table's own highest, so that no number is handed out twice.
CREATE OR REPLACE FUNCTION next_serial_kept(p_table text, p_column text, p_prefix text,
                                            p_module text, p_trans text, p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_no numeric := right(next_serial(p_table, p_column, p_prefix), 6)::numeric;
    v_kept numeric;
BEGIN
    SELECT max(lan_lastslno) INTO v_kept FROM lastslnobilyearly
     WHERE lnc_module = p_module AND lnc_trans = p_trans AND la_year = p_year AND mh_code IS NOT DISTINCT FROM p_mhcode;
    v_no := greatest(v_no, coalesce(v_kept, 0) + 1);
    UPDATE lastslnobilyearly SET lan_lastslno = v_no
     WHERE lnc_module = p_module AND lnc_trans = p_trans AND la_year = p_year AND mh_code IS NOT DISTINCT FROM p_mhcode;
    IF NOT FOUND THEN
        INSERT INTO lastslnobilyearly (lnc_module, lnc_trans, la_year, mh_code, lan_lastslno)
        VALUES (p_module, p_trans, p_year, p_mhcode, v_no);
    END IF;
    RETURN p_prefix || lpad(v_no::text, 6, '0');
END $$;

-- F_APPOINT_BLOCKED (for F_APPOINT_EXISTS and F_STANDBYAPPOINT_EXISTS): whether a live APPBLOCK
-- row (AppBlockDAL.CreateBlock) of the doctor covers the slot: by time of day
-- (APD_DATETIME/APD_TODATETIME hold only the time), or by token range within a session.
CREATE OR REPLACE FUNCTION f_appoint_blocked(
    p_from timestamp, p_to timestamp, p_docode text, p_token numeric, p_mhcode text, p_session text)
RETURNS boolean LANGUAGE plpgsql AS $$
BEGIN
    RETURN EXISTS (SELECT 1 FROM appblock b
                    WHERE b.do_code = p_docode AND b.apd_date = date_trunc('day', p_from)
                      AND coalesce(b.apc_canceled, 'N') = 'N'
                      AND (p_mhcode IS NULL OR b.lh_code = p_mhcode)
                      AND ((b.apd_datetime IS NOT NULL
                            AND b.apd_datetime::time <= p_to::time
                            AND coalesce(b.apd_todatetime, b.apd_datetime)::time >= p_from::time)
                           OR (p_token > 0 AND coalesce(b.apn_totoken, 0) > 0
                               AND p_token BETWEEN b.apn_fromtoken AND b.apn_totoken
                               AND (p_session IS NULL OR b.cs_code = p_session))));
END $$;

-- F_APPOINT_EXISTS: AppointmentDAL.CheckAppTimeDuplication (and PortalUserDAL's) before a booking
-- is written. Returns 0 when the booking may go ahead, else the clash AppointmentBLL reports:
--   1 the doctor already has a booking overlapping this slot (or holding this token),
--   2 the slot falls in a block of the doctor's time (APPBLOCK),
--   3 the patient has a booking overlapping this slot with another doctor,
--   4 the patient already has a booking with this doctor on this day.
-- p_from/p_to are the starts of the first and the last slot of the booking, as stored in
-- ADVBOOKBLCK.PTD_DATETIME/PTD_TODATETIME. p_flag 1 is a new booking; 2 an edit, whose own
-- booking (same doctor, day and token) is not counted. p_mhcode is the local hospital code
-- (ADVBOOKBLCK.LH_CODE); the patient is p_ptno, or, without one, the portal member/user.
CREATE OR REPLACE FUNCTION f_appoint_exists(
    p_from timestamp, p_to timestamp, p_docode text, p_flag numeric, p_token numeric,
    p_ptno text DEFAULT NULL, p_mhcode text DEFAULT NULL, p_memberslno text DEFAULT NULL,
    p_portaluser text DEFAULT NULL, p_session text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    v_day timestamp := date_trunc('day', p_from);
BEGIN
    IF EXISTS (SELECT 1 FROM advbookblck a
                WHERE a.do_code = p_docode AND a.ptd_date = v_day
                  AND coalesce(a.adc_cancel, 'N') = 'N' AND coalesce(a.ptc_standby, 'N') = 'N'
                  AND (p_mhcode IS NULL OR a.lh_code = p_mhcode)
                  AND NOT (p_flag = 2 AND a.don_token = p_token)
                  AND ((a.ptd_datetime <= p_to AND coalesce(a.ptd_todatetime, a.ptd_datetime) >= p_from)
                       OR (p_token > 0 AND a.don_token = p_token
                           AND (p_session IS NULL OR a.cs_code = p_session)))) THEN
        RETURN 1;
    END IF;
    IF f_appoint_blocked(p_from, p_to, p_docode, p_token, p_mhcode, p_session) THEN
        RETURN 2;
    END IF;
    IF p_ptno IS NULL AND p_memberslno IS NULL AND p_portaluser IS NULL THEN
        RETURN 0;
    END IF;
    IF EXISTS (SELECT 1 FROM advbookblck a
                WHERE a.do_code <> p_docode AND a.ptd_date = v_day
                  AND coalesce(a.adc_cancel, 'N') = 'N'
                  AND ((p_ptno IS NOT NULL AND a.pt_no = p_ptno)
                       OR (p_ptno IS NULL AND p_memberslno IS NOT NULL AND a.ppn_memberslno::text = p_memberslno)
                       OR (p_ptno IS NULL AND p_portaluser IS NOT NULL AND a.pun_slno::text = p_portaluser))
                  AND a.ptd_datetime <= p_to AND coalesce(a.ptd_todatetime, a.ptd_datetime) >= p_from) THEN
        RETURN 3;
    END IF;
    IF EXISTS (SELECT 1 FROM advbookblck a
                WHERE a.do_code = p_docode AND a.ptd_date = v_day
                  AND coalesce(a.adc_cancel, 'N') = 'N'
                  AND NOT (p_flag = 2 AND a.don_token = p_token)
                  AND ((p_ptno IS NOT NULL AND a.pt_no = p_ptno)
                       OR (p_ptno IS NULL AND p_memberslno IS NOT NULL AND a.ppn_memberslno::text = p_memberslno)
                       OR (p_ptno IS NULL AND p_portaluser IS NOT NULL AND a.pun_slno::text = p_portaluser))) THEN
        RETURN 4;
    END IF;
    RETURN 0;
END $$;

-- F_STANDBYAPPOINT_EXISTS (AppointmentDAL, PortalUserDAL): the same check for a stand-by booking
-- (PTC_STANDBY 'Y', tokens from 750 up): 1 when the doctor already has a stand-by booking with
-- this token that day, 2 when the slot falls in a block; else 0.
CREATE OR REPLACE FUNCTION f_standbyappoint_exists(
    p_from timestamp, p_to timestamp, p_docode text, p_flag numeric, p_token numeric,
    p_ptno text DEFAULT NULL, p_mhcode text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
BEGIN
    IF p_flag <> 2 AND EXISTS (SELECT 1 FROM advbookblck a
                WHERE a.do_code = p_docode AND a.ptd_date = date_trunc('day', p_from)
                  AND coalesce(a.adc_cancel, 'N') = 'N' AND a.ptc_standby = 'Y'
                  AND (p_mhcode IS NULL OR a.lh_code = p_mhcode)
                  AND a.don_token IN (p_token, p_token + 749)) THEN
        RETURN 1;
    END IF;
    IF f_appoint_blocked(p_from, p_to, p_docode, NULL, p_mhcode, NULL) THEN
        RETURN 2;
    END IF;
    RETURN 0;
END $$;
