-- PROC_OUTLETMONTHLYPROCESS(outlet, month, year): PharmacyStoreDAL.MonthlyStockProcessing
-- (PharmacyStoreBLL) for an outlet whose month passed ValidateStoreorOutlet. Closes the month: the
-- outlet's stock processing date (OUTLET.OUD_STEDIT, and PHARMACY.PHD_STEDIT for a pharmacy outlet;
-- GetMonthlyStockOutletDetails shows the month to process next from it and the month before as the
-- last one processed) moves to the first day of the following month. A later movement dated
-- before it brings it back (OUT_MED_PROCESSDATE, PHAM_PROCESSDATE).
CREATE OR REPLACE PROCEDURE proc_outletmonthlyprocess(p_oucode text, p_month numeric, p_year numeric)
LANGUAGE plpgsql AS $$
DECLARE
    v_next timestamp := make_date(p_year::integer, p_month::integer, 1) + interval '1 month';
BEGIN
    UPDATE outlet SET oud_stedit = v_next WHERE ou_code = p_oucode;
    UPDATE pharmacy SET phd_stedit = v_next WHERE ou_code = p_oucode;
END $$;
