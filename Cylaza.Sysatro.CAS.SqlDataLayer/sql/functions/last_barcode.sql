-- LAST_BARCODE(date): the last item barcode given in the date's year (PharmacyStoreDAL.UpdateBarcodes,
-- the GRN save of PharmacyStoreDAL, PharmacyDAL.GenerateBarCode): the largest PSTBARCODE.PDN_BARCODE
-- whose digits begin with the year; NULL while the year has none (UpdateBarcodes then starts from 1).
-- The callers step past a taken code themselves.
CREATE OR REPLACE FUNCTION last_barcode(p_date timestamp)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT max(pdn_barcode) FROM pstbarcode
     WHERE pdn_barcode::text LIKE to_char(coalesce(p_date, localtimestamp), 'YYYY') || '%'
$$;
