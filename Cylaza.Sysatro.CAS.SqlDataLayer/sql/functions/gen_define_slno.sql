-- GEN_DEFINE_SLNO: the next REPORTDEF.RPC_SLNO of a free-form lab result (LabResultDAL
-- SaveFreeFormResult), given the year and the hospital: year || hospital || a 6-digit running
-- number.
CREATE OR REPLACE FUNCTION gen_define_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('reportdef', 'rpc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
