-- GEN_BILLNO(outlet, cash/credit, patient flag, IP/OP, counter's bill series): the next
-- BILLMAST.BM_NO of the outlet (BillingDAL GenerateBillNo and SaveBilling, LabPortalDAL), a
-- 6-digit running number ('000001' for the outlet's first bill, the callers' own fallback).
CREATE OR REPLACE FUNCTION gen_billno(p_oucode text, p_cacr text, p_patient text, p_ipop text, p_billno text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(bm_no::numeric), 0) + 1)::text, 6, '0')
      FROM billmast
     WHERE ou_code = p_oucode AND bm_no ~ '^[0-9]+$'
$$;
