-- GEN_PHA_BILLNO(type, patient flag, outlet, numbering): the next PBILLMAST.BM_NO of a pharmacy
-- outlet (PharmacyDAL, IPIssuetoPatientsDAL.GenIssueNoForIssueToPatients, which passes 'O' for an
-- outpatient and 'I' for an inpatient issue and the outlet, or its counter's code): the type
-- letter || a 6-digit number running per outlet (or counter) and type.
CREATE OR REPLACE FUNCTION gen_pha_billno(p_type text, p_patient text, p_code text, p_billno text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_type, '');
    v_last numeric;
BEGIN
    SELECT max(substr(bm_no, length(v_prefix) + 1)::numeric) INTO v_last
      FROM pbillmast
     WHERE (ou_code = p_code OR pc_cntrcode = p_code)
       AND bm_no LIKE v_prefix || '%' AND length(bm_no) = length(v_prefix) + 6
       AND substr(bm_no, length(v_prefix) + 1) ~ '^[0-9]+$';
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
