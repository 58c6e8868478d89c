-- FN_ACC_FINYEAR(date): the serial (ACC_FINYEAR.NFIN_SLNO) of the accounts' financial year the date
-- falls in, 0 when none is set up (FAInterfaceDAL.CreateVoucher, which refuses a voucher whose date
-- gives 0: "Financial year not found for the voucher date").
CREATE OR REPLACE FUNCTION fn_acc_finyear(p_date timestamp)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT max(nfin_slno) FROM acc_finyear
                      WHERE date_trunc('day', p_date) BETWEEN dfin_from AND dfin_to), 0)
$$;
