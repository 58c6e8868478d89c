-- GEN_RECP_SLNO(year, hospital): the next IPRECEIPT.IRC_SLNO (ReceiptEntryDAL GEN_IRCSLNO and
-- SaveIpReceipt, IPAdmissionDAL getrepslno and its receipt save): year || hospital || a 6-digit
-- running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_recp_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := p_year || coalesce(p_mhcode, '');
    v_last numeric;
BEGIN
    SELECT max(substr(irc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM ipreceipt
     WHERE irc_slno LIKE v_prefix || '%' AND length(irc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
