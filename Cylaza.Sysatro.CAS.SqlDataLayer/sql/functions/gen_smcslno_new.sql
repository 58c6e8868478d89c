-- GEN_SMCSLNO_NEW: the next lab sample number SAMPLECOLLECTION.SMC_SLNO (SampleCollectionDAL
-- GenerateSampleNumber and its second form; LabPortalDAL.GenerateMutliSampleNumber for
-- LPSAMPLECOLLECTION, whose numbers are later copied into SAMPLECOLLECTION, so one series serves
-- both). Callers pass the test or group code, the outlet's BILLCOUNTER.SAMPLENO_GENERATION, the
-- year, the marked flag or outlet (and, in the six-argument form, the dispatch and outlet codes)
-- and HOSPITAL.HOC_CENTRALHOSPITAL; they give every item of one code this number and then store
-- it with PROC_GEN_SMCSLNO_UPDATE in the same transaction. The code shows no rule by which those
-- values change the number, so it is one running series a year: year || a 6-digit number, kept in
-- LASTSLNOBILYEARLY (LNC_MODULE 'LAB', LNC_TRANS 'SMC'), the yearly counter the radiology
-- numbers of the same billing use; the newest number is the largest, as MAX(SMC_SLNO) readers expect.
CREATE OR REPLACE FUNCTION gen_smcslno_new(p_code text, p_gentype text, p_year numeric, p_mark text, p_central text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(lan_lastslno) INTO v_last
      FROM lastslnobilyearly
     WHERE lnc_module = 'LAB' AND lnc_trans = 'SMC' AND la_year = p_year::text;
    RETURN p_year::text || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION gen_smcslno_new(p_code text, p_gentype text, p_year numeric, p_discode text, p_oucode text, p_central text)
RETURNS text LANGUAGE sql AS $$
    SELECT gen_smcslno_new(p_code, p_gentype, p_year, p_discode, p_central);
$$;
