-- GEN_INS_PROC_REQ_SLNO: the next INSPROCREQMST.INC_SLNO (investigation requests that need the
-- insurer's approval: IpInvestigationDAL, InvestigationDAL, ...), given the year and the
-- hospital: year || a 6-digit running number, the form the callers fall back to. The callers pass
-- the year as text or as a number; both forms are here.
CREATE OR REPLACE FUNCTION gen_ins_proc_req_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_last numeric;
BEGIN
    SELECT max(substr(inc_slno, length(p_year) + 1)::numeric) INTO v_last
      FROM insprocreqmst
     WHERE inc_slno LIKE p_year || '%' AND length(inc_slno) = length(p_year) + 6 AND substr(inc_slno, length(p_year) + 1) ~ '^[0-9]+$';
    RETURN p_year || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;

CREATE OR REPLACE FUNCTION gen_ins_proc_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_ins_proc_req_slno(p_year::integer::text, p_mhcode) $$;
