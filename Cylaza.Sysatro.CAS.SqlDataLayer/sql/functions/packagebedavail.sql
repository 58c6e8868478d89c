-- PACKAGEBEDAVAIL(package, bed, admission): BedshiftListDAL.GetPackageBedAvail and InPatientDAL's bed
-- allocation, transfer and release, before an RMALL row is written with the package (PK_CODE); at 0
-- or below the row goes in without it. The package's room days for the bed's room type
-- (PACKAGEDETAIL_ROOM.PK_NOOFDAY of live rows, as IPAdmissionDAL counts them by BED.RT_CODE) less the
-- whole days the admission has already stayed on the package in that room type (RMALL, an open stay
-- counted to now); 0 when the package has no room of that type.
CREATE OR REPLACE FUNCTION packagebedavail(p_pkcode text, p_bdcode text, p_ipno text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce(sum(r.pk_noofday), 0)
           - coalesce((SELECT sum(trunc(oracle_date_diff(coalesce(m.rmd_relesedate, localtimestamp(0)), m.rmd_occupdate)))
                         FROM rmall m WHERE m.ip_no = p_ipno AND m.pk_code = p_pkcode AND m.rmc_rtcode = b.rt_code), 0)
      FROM bed b JOIN packagedetail_room r ON r.rt_code = b.rt_code AND r.pk_code = p_pkcode AND coalesce(r.pk_status, 'Y') = 'Y'
     WHERE b.bd_code = p_bdcode
     GROUP BY b.rt_code
$$;
