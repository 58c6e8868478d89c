-- FN_GENBILLTOKEN(date, hospital): the next lab token of the day at the hospital (BillingDAL.
-- GetLabToken): one more than the highest BILLMAST.BMN_TOKEN of that day's uncancelled bills, as
-- SampleCollectionDAL reads the day's last token; 1 for the first.
CREATE OR REPLACE FUNCTION fn_genbilltoken(p_date timestamp, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce(max(bmn_token), 0) + 1
      FROM billmast
     WHERE mh_code IS NOT DISTINCT FROM p_mhcode AND coalesce(bmc_cancel, 'N') = 'N'
       AND bmd_date >= date_trunc('day', p_date) AND bmd_date < date_trunc('day', p_date) + interval '1 day'
$$;
