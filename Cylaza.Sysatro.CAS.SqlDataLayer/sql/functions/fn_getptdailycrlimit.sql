-- FN_GETPTDAILYCRLIMIT(patient, customer, date, amount, hospital[, previous amount]) and
-- PROC_PTDAILYCRLIMIT_UPD: a patient's credit limit under a customer at a hospital for a period
-- (OPCREDITLIMIT: FROM_DATE..TO_DATE, CREDIT_LIMIT, CREDIT_GIVEN, live while CREDIT_STATUS is 'N',
-- as RegistrationDAL writes and reads it), the one whose period holds the date.
-- The function answers "flag,fits,limit,balance" as FN_GETCUSTOMERCRLIMIT does: flag 'Y' when such a
-- limit exists (the callers then book with the procedure; 'N,Y,0,0' otherwise), fits 'Y' when the
-- amount less the previous amount (what an edited bill held, OPBillDAL.PatientCreditLimitChecking)
-- is within the balance; InvestigationDAL.GetPatientCreditLimit reads that 2nd field.
CREATE OR REPLACE FUNCTION fn_getptdailycrlimit(p_ptno text, p_cucode text, p_date timestamp, p_amount numeric, p_mhcode text, p_prvamount numeric DEFAULT 0)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT 'Y,' || CASE WHEN coalesce(p_amount, 0) - coalesce(p_prvamount, 0) <= credit_limit - coalesce(credit_given, 0) THEN 'Y' ELSE 'N' END
                            || ',' || trim_scale(credit_limit) || ',' || trim_scale(credit_limit - coalesce(credit_given, 0))
                       FROM opcreditlimit
                      WHERE pt_no = p_ptno AND cu_code = p_cucode AND opc_mhcode = p_mhcode
                        AND coalesce(credit_status, 'N') = 'N' AND coalesce(credit_limit, 0) > 0
                        AND date_trunc('day', p_date) BETWEEN coalesce(date_trunc('day', from_date), '-infinity') AND coalesce(to_date, 'infinity')
                      ORDER BY from_date DESC NULLS LAST LIMIT 1), 'N,Y,0,0')
$$;

-- PROC_PTDAILYCRLIMIT_UPD(patient, customer, date, amount given, amount taken back, mode, hospital):
-- books credit on that limit: CREDIT_GIVEN rises by the first amount and falls by the second (mode
-- 1 with a credit given, 2 with one taken back, as PROC_CUSTOMERCRLIMIT_UPD).
CREATE OR REPLACE PROCEDURE proc_ptdailycrlimit_upd(p_ptno text, p_cucode text, p_date timestamp, p_add numeric, p_sub numeric, p_mode numeric, p_mhcode text)
LANGUAGE sql AS $$
    UPDATE opcreditlimit SET credit_given = coalesce(credit_given, 0) + coalesce(p_add, 0) - coalesce(p_sub, 0)
     WHERE pt_no = p_ptno AND cu_code = p_cucode AND opc_mhcode = p_mhcode AND coalesce(credit_status, 'N') = 'N'
       AND date_trunc('day', p_date) BETWEEN coalesce(date_trunc('day', from_date), '-infinity') AND coalesce(to_date, 'infinity');
$$;
