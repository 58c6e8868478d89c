-- VW_MEDI_STOCKRETURN: the stock returns of the finance system's medical stores not yet taken into
-- a hospital store (PharmacyStoreDAL GetStoreReturn_mediware / GetStockReturnDetails, through the
-- finance connection): the lines of MEDI_STOCKRETURN that PR_MEDI_STOCKRETURN_MARK has not marked.
CREATE OR REPLACE VIEW vw_medi_stockreturn AS
SELECT cbatch_no, cmedi_itemcode, creturn_by, expiry_date, invcfin_year, invcst_from, invcst_to, invdref_date,
       invnqty, invnref_no, invnvalue
  FROM medi_stockreturn WHERE coalesce(invc_mark, 'N') = 'N';
