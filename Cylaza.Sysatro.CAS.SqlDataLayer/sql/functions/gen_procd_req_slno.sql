-- GEN_PROCD_REQ_SLNO: the next PATPROCDREQMST.PR_SLNO (investigation requests: IpInvestigationDAL,
-- InvestigationDAL, ImmunizationDAL, ...), given the year and the hospital: year || a 6-digit
-- running number, the form the callers fall back to (year || '000001'). The callers pass the year
-- as text or as a number; both forms are here.
CREATE OR REPLACE FUNCTION gen_procd_req_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patprocdreqmst', 'pr_slno', p_year) $$;

CREATE OR REPLACE FUNCTION gen_procd_req_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT gen_procd_req_slno(p_year::integer::text, p_mhcode) $$;
