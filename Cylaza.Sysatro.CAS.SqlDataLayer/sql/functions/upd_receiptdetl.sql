-- UPD_RECEIPTDETL(patient, receipt date, entry kind): RegistrationDAL.GetReceiptDetailsForDeletion
-- (RegistrationBLL), before a registration or visit is cancelled (DeletePatientDetails): 'Y' when
-- the patient has a live receipt of that kind (RECEIPTMAST.RPC_ENT: 'N' new registration, ...) on
-- that day, the one the cancellation takes back; 'N' when there is none. The date comes as the
-- page's date text, read as a date.
CREATE OR REPLACE FUNCTION upd_receiptdetl(p_ptno text, p_date timestamp, p_mode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM receiptmast
                              WHERE pt_no = p_ptno AND rpc_ent = p_mode AND coalesce(rpc_cancel, 'N') = 'N'
                                AND rpd_date >= date_trunc('day', p_date) AND rpd_date < date_trunc('day', p_date) + interval '1 day')
                THEN 'Y' ELSE 'N' END
$$;
