-- FN_CASHLIMIT(cash, mode, ip no, hospital, previous cash): IPAdmissionDAL.CheckCashLimit's check of
-- the cash an admission has paid against IPPARAM's limits: the cash of its uncancelled advances
-- (IPADVANCE.ARN_CASH) less previous cash (what an edited advance held) plus this cash. Mode 'A'
-- (admission) checks the alert limit, any other mode (a deposit) the block limit; the caller's
-- message when the block limit would be crossed, else '0' ("no limit problem", as the caller reads it).
CREATE OR REPLACE FUNCTION fn_cashlimit(p_cash numeric, p_mode text, p_ipno text, p_mhcode text, p_prvcash numeric)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
    v_alert numeric;
    v_block numeric;
    v_paid numeric;
BEGIN
    SELECT coalesce(ipn_cashalertlimit, 0), coalesce(ipn_cashblocklimit, 0) INTO v_alert, v_block
      FROM ipparam WHERE mh_code = p_mhcode LIMIT 1;
    SELECT coalesce(sum(arn_cash), 0) - coalesce(p_prvcash, 0) INTO v_paid
      FROM ipadvance WHERE ip_no = p_ipno AND coalesce(arc_cancel, 'N') = 'N';
    IF p_mode = 'A' AND v_alert > 0 AND v_paid + p_cash > v_alert THEN
        RETURN 'Cash collected for this admission will be Rs. ' || trim_scale(v_paid + p_cash) || ', above the cash alert limit of Rs. ' || trim_scale(v_alert);
    ELSIF coalesce(p_mode, '') <> 'A' AND v_block > 0 AND v_paid + p_cash > v_block THEN
        RETURN 'Cash limit will exceed,Please collect Rs. ' || trim_scale(greatest(v_block - v_paid, 0)) || ' only as cash';
    END IF;
    RETURN '0';
END $$;
