-- GEN_INS_PROC_REQ_SLNO: the next INSPROCREQMST.INC_SLNO (investigation requests that need the
-- insurer's approval: IpInvestigationDAL, InvestigationDAL, ...), given the year and the
-- hospital: year || a 6-digit running number, the form the callers fall back to. The callers pass
-- the year as text or as a number; both forms are here.
CREATE OR REPLACE FUNCTION gen_ins_proc_req_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('insprocreqmst', 'inc_slno', p_year) $$;

CREATE OR REPLACE FUNCTION gen_ins_proc_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_ins_proc_req_slno(p_year::integer::text, p_mhcode) $$;
