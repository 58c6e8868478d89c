-- PROC_BILLCONVERSION(admission): IpDischargeBillDAL.SaveCoveredAllProcedures (IpDischargeBillBLL),
-- "covered all procedures": every charge of the admission not yet in a discharge bill becomes
-- covered by the admission's scheme (RPC_SCHEME 'Y', the flag the discharge bill splits scheme and
-- non-scheme lines by): the lines of its live lab/general and pharmacy bills, services, visits,
-- surgery charges and room rent.
CREATE OR REPLACE PROCEDURE proc_billconversion(p_ipno text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE billdetl SET rpc_scheme = 'Y'
     WHERE bmc_slno IN (SELECT bmc_slno FROM billmast WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(bmc_cancel, 'N') = 'N');
    UPDATE pbilldetl SET rpc_scheme = 'Y'
     WHERE bmc_slno IN (SELECT bmc_slno FROM pbillmast WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(bmc_cancel, 'N') = 'N');
    UPDATE patservice SET rpc_scheme = 'Y' WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(svc_cancel, 'N') = 'N';
    UPDATE patvisit SET rpc_scheme = 'Y' WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(vsc_cancel, 'N') = 'N';
    UPDATE patsurdetl SET rpc_scheme = 'Y'
     WHERE sr_slno IN (SELECT sr_slno FROM patsurgery WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(src_cancel, 'N') = 'N');
    UPDATE patsurother SET rpc_scheme = 'Y'
     WHERE sr_slno IN (SELECT sr_slno FROM patsurgery WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(src_cancel, 'N') = 'N');
    UPDATE rmrentdetl SET rpc_scheme = 'Y' WHERE ip_no = p_ipno AND dmc_slno IS NULL;
END $$;
