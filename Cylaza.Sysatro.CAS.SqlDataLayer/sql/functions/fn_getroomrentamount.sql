-- FN_GETROOMRENTAMOUNT(room allotment, occupant, ip no, hospital[, from, to]): the rent of one bed
-- allotment of an admission (RMALL period of RM_SLNO for the patient 'P' or bystander 'B') for the
-- approximate and discharge bills (ApproximateDAL/IpDischargeBillDAL GetPatientRommRentAmount): its
-- days times the day's rent, the sum of the allotment's RMRENTDETL.RDN_AMOUNT lines (before the
-- discount, which GetRMDiscount gives apart). The days run from the day of occupation to the day
-- of release (today while the bed is held), cut to the from/to dates when given, a day at least
-- when the period falls within them; NULL when the allotment has no rent lines.
CREATE OR REPLACE FUNCTION fn_getroomrentamount(p_rmslno text, p_occupby text, p_ipno text, p_mhcode text,
                                                p_from timestamp DEFAULT NULL, p_to timestamp DEFAULT NULL)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT sum(d.days) * (SELECT sum(coalesce(r.rdn_amount, 0)) FROM rmrentdetl r
                           WHERE r.rm_slno = p_rmslno AND r.ip_no = p_ipno AND coalesce(r.rmc_occupby, 'P') = coalesce(p_occupby, 'P')
                             AND r.rmc_mhcode IS NOT DISTINCT FROM p_mhcode)
      FROM (SELECT CASE WHEN e.d_to < e.d_from THEN 0 ELSE greatest(extract(day FROM e.d_to OPERATOR(pg_catalog.-) e.d_from), 1) END AS days
              FROM (SELECT date_trunc('day', greatest(a.rmd_occupdate, coalesce(p_from, a.rmd_occupdate))) AS d_from,
                           date_trunc('day', least(coalesce(a.rmd_relesedate, localtimestamp), coalesce(p_to, 'infinity'))) AS d_to
                      FROM rmall a
                     WHERE a.rm_slno = p_rmslno AND a.ip_no = p_ipno AND coalesce(a.rmc_occupby, 'P') = coalesce(p_occupby, 'P')
                       AND a.rmc_mhcode IS NOT DISTINCT FROM p_mhcode) e) d
$$;
