-- GEN_PHA_MRETNO: the next medicine return number MRETMAST.MR_NO (MedicineReturnDAL
-- GeneratePharmacyReturnBillNo, for SaveMedReturnDetails), given the payment type, patient flag,
-- outlet and bill: a 6-digit running number per outlet.
CREATE OR REPLACE FUNCTION gen_pha_mretno(p_cacr text, p_patient text, p_oucode text, p_billno text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(mr_no::numeric), 0) + 1)::text, 6, '0')
      FROM mretmast
     WHERE ou_code IS NOT DISTINCT FROM p_oucode AND mr_no ~ '^[0-9]+$'
$$;
