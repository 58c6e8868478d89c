-- CHK_EDIT_REC(ip_no, hospital): 'Y' when the admission's discharge bill is made (a DISBILLMAST row
-- of the hospital not cancelled), so its records are closed to editing, else 'N', as
-- TheaterDAL.GetBilledStatusForEditingSurgeryEntry answers for a visit (TheaterDAL
-- GetDischargeStatusForEditing, IPAdmissionDAL CheckDischargeStatus).
CREATE OR REPLACE FUNCTION chk_edit_rec(p_ipno text, p_mhcode text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM disbillmast
                              WHERE ip_no = p_ipno AND mh_code IS NOT DISTINCT FROM p_mhcode
                                AND coalesce(dmc_cancel, 'N') = 'N') THEN 'Y' ELSE 'N' END
$$;
