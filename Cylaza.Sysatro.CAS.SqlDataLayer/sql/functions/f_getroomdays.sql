-- F_GETROOMDAYS(room serial, occupied by, ip_no, hospital[, from, to]): the days of one stay in a
-- room (RMALL row RM_SLNO of the admission, RMC_OCCUPBY 'P' patient or 'B' bystander), charged as
-- room rent (IpDischargeBillDAL and ApproximateDAL GetPatientRommRentDays, NULL read as 0): the
-- days from the day it was taken to the day it was released (today while still held), a stay
-- within one day counting as one. With from/to (ApproximateDAL, NULL for an open end) only the
-- part of the stay within them counts; 0 outside them. As FN_GETROOMRENTAMOUNT counts them.
CREATE OR REPLACE FUNCTION f_getroomdays(p_rmslno text, p_occupby text, p_ipno text, p_mhcode text,
                                         p_from timestamp DEFAULT NULL, p_to timestamp DEFAULT NULL)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN e < s THEN 0 ELSE greatest(e::pg_catalog.date - s::pg_catalog.date, 1) END
      FROM (SELECT greatest(date_trunc('day', rmd_occupdate), coalesce(date_trunc('day', p_from), '-infinity')) s,
                   least(date_trunc('day', coalesce(rmd_relesedate, localtimestamp)), coalesce(date_trunc('day', p_to), 'infinity')) e
              FROM rmall
             WHERE rm_slno = p_rmslno AND rmc_occupby = p_occupby AND ip_no = p_ipno AND rmc_mhcode IS NOT DISTINCT FROM p_mhcode
             LIMIT 1) r
$$;
