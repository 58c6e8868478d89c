-- REGISTRATIONFEECAL(patient, doctor, '', visit date, scheme, patient type, hospital):
-- RegistrationDAL.RegistrationRenewalFee (RegistrationBLL), the registration renewal fee due at a
-- visit, 0 when none. Where the hospital renews registration per doctor
-- (MULTIHOSPITAL.MHC_DOCWISEREGREN 'Y'), the doctor's renewal fee (VW_DOCTOR.DON_RENFEE) unless a
-- renewal with the doctor is still valid on the day (ACTRENFEEDETAILS.ATD_VALIDUPTO, as
-- RegistrationDAL.Getactfeedetailscount counts them); else the hospital's renewal fee
-- (VW_OPPARAM.OPN_RENFEE) once the patient's last registration or renewal (PATIENT.PTD_RENW) is
-- older than the renewal period (OPN_RENPRD days, months or years by OPC_RENTYPE D/M/Y).
CREATE OR REPLACE FUNCTION registrationfeecal(p_ptno text, p_docode text, p_third text, p_date timestamp,
                                              p_sccode text, p_ptcode text, p_mhcode text)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT CASE
        WHEN coalesce((SELECT mhc_docwiseregren FROM multihospital WHERE mh_code = p_mhcode), 'N') = 'Y' THEN
            CASE WHEN EXISTS (SELECT 1 FROM actrenfeedetails WHERE pt_no = p_ptno AND do_code = p_docode AND vsc_mhcode = p_mhcode
                                 AND atd_validupto >= date_trunc('day', p_date)) THEN 0
                 ELSE coalesce((SELECT don_renfee FROM vw_doctor WHERE do_code = p_docode AND mh_code = p_mhcode), 0) END
        ELSE coalesce((SELECT o.opn_renfee FROM vw_opparam o, patient p
                        WHERE o.mh_code = p_mhcode AND p.pt_no = p_ptno AND coalesce(o.opn_renprd, 0) > 0
                          AND p.ptd_renw + o.opn_renprd * CASE o.opc_rentype WHEN 'Y' THEN interval '1 year'
                                                                              WHEN 'M' THEN interval '1 month' ELSE interval '1 day' END
                              < date_trunc('day', p_date)), 0)
    END
$$;
