-- PROC_GEN_SMCSLNO_UPDATE: stores the sample number GEN_SMCSLNO_NEW just gave (4th argument) as
-- the year's last one, so that the next call gives the one after it; the other arguments are the
-- ones GEN_SMCSLNO_NEW took (SampleCollectionDAL, LabPortalDAL; see gen_smcslno_new.sql).
CREATE OR REPLACE PROCEDURE proc_gen_smcslno_update(p_code text, p_gentype text, p_year numeric, p_slno text, p_mark text, p_central text)
LANGUAGE plpgsql AS $$
DECLARE
    v_no numeric := substr(p_slno, length(p_year::text) + 1)::numeric;
BEGIN
    UPDATE lastslnobilyearly SET lan_lastslno = v_no
     WHERE lnc_module = 'LAB' AND lnc_trans = 'SMC' AND la_year = p_year::text;
    IF NOT FOUND THEN
        INSERT INTO lastslnobilyearly (la_year, lnc_module, lnc_trans, lan_lastslno)
        VALUES (p_year::text, 'LAB', 'SMC', v_no);
    END IF;
END $$;

CREATE OR REPLACE PROCEDURE proc_gen_smcslno_update(p_code text, p_gentype text, p_year numeric, p_slno text, p_discode text, p_oucode text, p_central text)
LANGUAGE sql AS $$
    CALL proc_gen_smcslno_update(p_code, p_gentype, p_year, p_slno, p_discode, p_central);
$$;
