-- PROC_DAILYROOMRENTCALC(hospital, admission, patient): ApproximateDAL.GetProcedureRoomrent
-- (ApproximateBLL), before the approximate bill reads the room rent. Writes the per-day rent lines
-- RMRENTDETL that the approximate and discharge bills read (GetRoomRentAmount,
-- GetCategoryForRoomRent, GetInpatientRoomRentDetails): for each stay of the admission at the
-- hospital (RMALL, patient or bystander), one line per charge category of the room type and room
-- category (ROOMDETL; the stay's category, else the admission's current one), at the rate of the
-- admission's scheme (SCHEMERMDETL of the hospital, RPC_SCHEME 'Y') when it has one, else the
-- room's own rate; RDN_HOSAMOUNT keeps the room's own rate. Lines already in a discharge bill
-- (DMC_SLNO) stay as they are, and so does every line of their stay; the others are written anew.
CREATE OR REPLACE PROCEDURE proc_dailyroomrentcalc(p_mhcode text, p_ipno text, p_ptno text)
LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM rmrentdetl d
     WHERE d.ip_no = p_ipno AND d.rmc_mhcode = p_mhcode AND d.dmc_slno IS NULL
       AND NOT EXISTS (SELECT 1 FROM rmrentdetl b WHERE b.ip_no = d.ip_no AND b.rm_slno = d.rm_slno
                          AND b.rmc_occupby IS NOT DISTINCT FROM d.rmc_occupby AND b.dmc_slno IS NOT NULL);
    INSERT INTO rmrentdetl (ip_no, rm_slno, bd_code, rt_code, rc_code, pc_code, rmc_occupby, rmc_mhcode, rdn_amount,
                            rdn_hosamount, rdn_hourrate, rdn_discountper, rpc_scheme, rmc_taxcode, rmn_taxsplitper,
                            rmc_hour, rm_pkcode, rmc_rentsharetype, rdn_order)
    SELECT r.ip_no, r.rm_slno, r.bd_code, t.rt_code, t.rc_code, t.pc_code, r.rmc_occupby, p_mhcode,
           coalesce(s.rdn_amount, t.rdn_amount), t.rdn_amount, t.rdn_hourrate, coalesce(s.rdn_discountper, t.rdn_disper),
           CASE WHEN s.sc_code IS NULL THEN 'N' ELSE 'Y' END, t.rdc_taxcode, t.rdn_taxsplitper,
           coalesce(r.bdc_hour, 'N'), r.pk_code, r.rmc_rentsharetype,
           row_number() OVER (PARTITION BY r.rm_slno, r.rmc_occupby ORDER BY t.pc_code)
      FROM rmall r
      JOIN ipadmiss a ON a.ip_no = r.ip_no
      JOIN roomdetl t ON t.rt_code = r.rmc_rtcode AND t.rc_code = coalesce(r.rmc_rccode, a.ipc_currccode, a.rc_code)
      LEFT JOIN schemermdetl s ON s.sc_code = a.sc_code AND s.mh_code = p_mhcode AND s.rt_code = t.rt_code
                              AND s.rc_code = t.rc_code AND s.pc_code = t.pc_code
     WHERE r.ip_no = p_ipno AND r.rmc_mhcode = p_mhcode
       AND NOT EXISTS (SELECT 1 FROM rmrentdetl b WHERE b.ip_no = r.ip_no AND b.rm_slno = r.rm_slno
                          AND b.rmc_occupby IS NOT DISTINCT FROM r.rmc_occupby);
END $$;
