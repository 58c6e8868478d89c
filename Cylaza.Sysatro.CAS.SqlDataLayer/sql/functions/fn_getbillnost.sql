-- FN_GETBILLNOST(type, hospital[, store]): the next document number of a store transaction on a
-- central-hospital database, where numbers run per hospital, within the financial year
-- (FN_GETFINYEAR) as the single-hospital branches of the callers count them, in 6 digits:
--   'CON' department consumption DEPTCONSUMPTIONMAST.DEC_NO (IndentDAL GetStockConsumDec_No and
--         InsertReagentItemConsumption, MedProductionDAL.SaveReturn),
--   'SRQ' store requisition STRMEDMAST.SR_NO (IndentDAL.GetNewStoreRequisitionNo),
--   'QER' quotation enquiry QUOTENQUIRYMAST.QE_NO, per store too (PharmacyStoreDAL
--         GetQuotationEnquiryNo and SaveQuotationEnquiry).
-- Each caller inserts its document before it asks again. A type no caller here has raises an error
-- instead of giving a number that could repeat.
CREATE OR REPLACE FUNCTION fn_getbillnost(p_type text, p_mhcode text, p_stcode text DEFAULT NULL)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_year text := fn_getfinyear(localtimestamp);
    v_last numeric;
BEGIN
    IF upper(p_type) = 'CON' THEN
        SELECT max(dec_no::numeric) INTO v_last FROM deptconsumptionmast
         WHERE dec_mhcode = p_mhcode AND fn_getfinyear(ded_date) = v_year AND trim(dec_no) ~ '^[0-9]+$';
    ELSIF upper(p_type) = 'SRQ' THEN
        SELECT max(sr_no::numeric) INTO v_last FROM strmedmast
         WHERE src_mhcode = p_mhcode AND fn_getfinyear(srd_date) = v_year AND trim(sr_no) ~ '^[0-9]+$';
    ELSIF upper(p_type) = 'QER' THEN
        SELECT max(qe_no::numeric) INTO v_last FROM quotenquirymast
         WHERE mh_code = p_mhcode AND st_code IS NOT DISTINCT FROM p_stcode AND fn_getfinyear(qed_date) = v_year
           AND trim(qe_no) ~ '^[0-9]+$';
    ELSE
        RAISE EXCEPTION 'fn_getbillnost: no numbering for %', p_type;
    END IF;
    RETURN lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
