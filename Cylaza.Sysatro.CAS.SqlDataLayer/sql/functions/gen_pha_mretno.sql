-- GEN_PHA_MRETNO: the next medicine return number MRETMAST.MR_NO (MedicineReturnDAL
-- GeneratePharmacyReturnBillNo, for SaveMedReturnDetails), given the payment type, patient flag,
-- outlet and bill: a 6-digit running number per outlet.
-- SaveMedReturnDetails (MedicineReturnDAL.SaveMedReturnDetails.vb:21) asks for the numbers of all its bills, each in a
-- transaction that is never committed, before it stores any; so the numbers given since the last
-- stored return are counted on a sequence (which no rollback undoes) and added to the outlet's last
-- number: two bills get last + 1 and last + 2. Each stored return starts the count again.
CREATE SEQUENCE IF NOT EXISTS gen_pha_mretno_given;

CREATE OR REPLACE FUNCTION gen_pha_mretno(p_cacr text, p_patient text, p_oucode text, p_billno text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(mr_no::numeric), 0) + nextval('gen_pha_mretno_given'))::text, 6, '0')
      FROM mretmast
     WHERE ou_code IS NOT DISTINCT FROM p_oucode AND mr_no ~ '^[0-9]+$'
$$;

CREATE OR REPLACE FUNCTION gen_pha_mretno_stored() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    PERFORM setval('gen_pha_mretno_given', 1, false);
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER mretmast_mretno AFTER INSERT ON mretmast
    FOR EACH STATEMENT EXECUTE FUNCTION gen_pha_mretno_stored();
