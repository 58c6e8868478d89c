-- GEN_RECP_SLNO(year, hospital): the next IPRECEIPT.IRC_SLNO (ReceiptEntryDAL GEN_IRCSLNO and
-- SaveIpReceipt, IPAdmissionDAL getrepslno and its receipt save): year || hospital || a 6-digit
-- running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_recp_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ipreceipt', 'irc_slno', p_year || coalesce(p_mhcode, '')) $$;
