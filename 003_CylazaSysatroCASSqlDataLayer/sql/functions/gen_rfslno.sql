-- GEN_RFSLNO: the next lab/procedure bill refund serial REFUNDBILLMAST.RFC_SLNO (BillingDAL
-- GetLabRefundSlNo and SaveRefundEntry, OPBillDAL), given the year (or financial year: its last
-- two digits count) and the hospital: hospital || yy || a 6-digit running number (SaveRefundEntry
-- puts the hospital code again over the first two characters).
CREATE OR REPLACE FUNCTION gen_rfslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(rfc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM refundbillmast
     WHERE rfc_slno LIKE v_prefix || '%' AND length(rfc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
