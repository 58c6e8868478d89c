-- PROC_STMONTHLYPROCESS(store, month, year): PharmacyStoreDAL.MonthlyStockProcessing
-- (PharmacyStoreBLL) for a store, as PROC_OUTLETMONTHLYPROCESS for an outlet: the store's stock
-- processing date PSTPARAM.PSD_EDIT (GetMonthlyStockStoreDetails) moves to the first day of the month
-- after the one processed; PST_PROCESSDATE brings it back for a movement dated before it.
CREATE OR REPLACE PROCEDURE proc_stmonthlyprocess(p_stcode text, p_month numeric, p_year numeric)
LANGUAGE sql AS $$
    UPDATE pstparam SET psd_edit = make_date(p_year::integer, p_month::integer, 1) + interval '1 month' WHERE st_code = p_stcode;
$$;
