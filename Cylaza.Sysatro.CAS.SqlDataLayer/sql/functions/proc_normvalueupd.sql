-- PROC_NORMVALUEUPD(bill, test, sub test, bill line): SampleCollectionDAL (SampleCollectionBLL), when
-- a sample is taken again after a cancelled one, and PROC_TESTRESULTUPDATION for new result rows.
-- Sets the TESTRESULT row's normal range for the patient (TSN_FROM_NORM/TSN_TO_NORM, the text
-- normal TSC_NORMAL, the panic limits) from the sub test's NORMVALUE row of the patient's sex and age
-- group: the group with the lowest age limit (AGC_LIMIT in days, months or years, AGC_AGETYPE
-- D/M/Y) not below the patient's age on the bill (BILLMAST, else PATIENT), else the oldest group.
CREATE OR REPLACE PROCEDURE proc_normvalueupd(p_bmcslno text, p_pdcode text, p_subcode text, p_bmccnt text)
LANGUAGE plpgsql AS $$
DECLARE
    v_sex text;
    v_days numeric;
    n record;
BEGIN
    SELECT coalesce(b.ptc_sex, p.ptc_sex),
           coalesce(b.ptn_dayage, p.ptn_dayage, 0) + 30 * coalesce(b.ptn_monthage, p.ptn_monthage, 0) + 365 * coalesce(b.ptn_yearage, p.ptn_yearage, 0)
      INTO v_sex, v_days
      FROM billmast b LEFT JOIN patient p ON p.pt_no = b.pt_no WHERE b.bmc_slno = p_bmcslno;
    SELECT * INTO n FROM (SELECT v.*, agc_limit::numeric * CASE agc_agetype WHEN 'Y' THEN 365 WHEN 'M' THEN 30 ELSE 1 END lim
                            FROM normvalue v WHERE v.pd_code = p_subcode) g
     ORDER BY lim < coalesce(v_days, 0), CASE WHEN lim < coalesce(v_days, 0) THEN -lim ELSE lim END
     LIMIT 1;
    IF NOT FOUND THEN
        RETURN;
    END IF;
    UPDATE testresult
       SET tsn_from_norm = CASE WHEN v_sex = 'F' THEN n.nrn_fema_from ELSE n.nrn_male_from END,
           tsn_to_norm = CASE WHEN v_sex = 'F' THEN n.nrn_fema_to ELSE n.nrn_male_to END,
           tsc_normal = CASE WHEN v_sex = 'F' THEN n.nrc_female ELSE n.nrc_male END,
           panic_from = nullif(trim(CASE WHEN v_sex = 'F' THEN n.panic_female_from ELSE n.panic_male_from END), '')::numeric,
           panic_to = nullif(trim(CASE WHEN v_sex = 'F' THEN n.panic_female_to ELSE n.panic_male_to END), '')::numeric
     WHERE bmc_slno = p_bmcslno AND pd_code = p_pdcode AND tsc_pdcodesub = p_subcode AND bmc_cnt = p_bmccnt;
END $$;
