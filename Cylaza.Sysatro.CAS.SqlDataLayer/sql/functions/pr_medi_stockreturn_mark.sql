-- PR_MEDI_STOCKRETURN_MARK(financial year, reference number): PharmacyStoreDAL.SaveCanteenReturn
-- (PharmacyStoreBLL), through the finance connection, once the finance system's stock return has
-- been saved as a store return: its lines (MEDI_STOCKRETURN) are marked taken, so that
-- VW_MEDI_STOCKRETURN no longer offers them.
CREATE OR REPLACE PROCEDURE pr_medi_stockreturn_mark(p_finyear text, p_refno text)
LANGUAGE sql AS $$
    UPDATE medi_stockreturn SET invc_mark = 'Y' WHERE invcfin_year = p_finyear AND invnref_no = p_refno;
$$;
