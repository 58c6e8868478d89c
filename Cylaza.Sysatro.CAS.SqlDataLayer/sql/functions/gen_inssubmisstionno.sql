-- GEN_INSSUBMISSTIONNO: the next e-claim submission number (INS_ECLAIMSUB.INN_SUBNO; EClaimDAL
-- Btngeneratefn/GetSubrefno, InsuranceDAL, eRxDAL), given the hospital or none: the last number
-- kept in INS_PARAM (INS_KEY 'SUB', which the callers then set to the number used) plus one.
CREATE OR REPLACE FUNCTION gen_inssubmisstionno(p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce(max(ins_subno), 0) + 1 FROM ins_param WHERE ins_key = 'SUB' AND inc_mhcode = p_mhcode
$$;

CREATE OR REPLACE FUNCTION gen_inssubmisstionno()
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce(max(ins_subno), 0) + 1 FROM ins_param WHERE ins_key = 'SUB'
$$;
