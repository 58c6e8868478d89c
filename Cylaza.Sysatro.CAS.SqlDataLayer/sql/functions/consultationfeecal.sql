-- CONSULTATIONFEECAL(pt_no, doctor, visit serial, date, scheme, patient type, hospital, visit type,
-- cross): the doctor's consultation fee for the patient on that date, as text "fee,discount %"
-- (AppointmentDAL GetFeesForPatient keeps the part before the comma as FEE and the whole as
-- FeesColumn, which OnlinePaymentBLL splits into amount and percentage; GetConsultationParams;
-- DoctorDAL GetDoctorFee, column ConsultFee), from the doctor's fees at the hospital (VW_DOCTOR):
-- the first consultation fee DON_CONFIRST, unless the patient's last paid consultation with the
-- doctor there (ACTFEEDETAILS) still runs: within DON_PERIOD days ('M': months, DOC_PRDTYPE) unless
-- counted by visits only (DOC_RENTYPE 'V'), and below DON_NOVST visits unless counted by period
-- only ('P'), as RegistrationDAL lists the balance and expiry; then the first fee less
-- DON_CONSECONDPER % when that is set, else the second fee DON_CONSECOND. A teleconsultation
-- (visit type 'V') costs DON_TELECONSULTFEE and a cross consultation ('Y') DON_CRCONSULT, when set.
-- The visit serial, scheme and patient type do not change the fee.
CREATE OR REPLACE FUNCTION consultationfeecal(p_ptno text, p_docode text, p_vscslno text, p_date timestamp, p_sccode text,
                                              p_ptcode text, p_mhcode text, p_visittype text, p_cross text)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
    d record;
    a record;
    v_valid boolean := false;
BEGIN
    SELECT v.*, m.don_teleconsultfee INTO d FROM vw_doctor v, doctor_multi m
     WHERE v.do_code = p_docode AND v.mh_code = p_mhcode AND m.do_code = v.do_code AND m.mh_code = v.mh_code LIMIT 1;
    IF p_visittype = 'V' AND coalesce(d.don_teleconsultfee, 0) > 0 THEN
        RETURN d.don_teleconsultfee || ',0';
    ELSIF p_cross = 'Y' AND coalesce(d.don_crconsult, 0) > 0 THEN
        RETURN d.don_crconsult || ',0';
    END IF;
    SELECT * INTO a FROM actfeedetails
     WHERE pt_no = p_ptno AND do_code = p_docode AND vsc_mhcode IS NOT DISTINCT FROM p_mhcode AND vsd_date < date_trunc('day', p_date) + interval '1 day'
     ORDER BY vsd_date DESC LIMIT 1;
    IF a.vsd_date IS NOT NULL THEN
        v_valid := (d.doc_rentype = 'V' OR date_trunc('day', p_date) <= date_trunc('day', a.vsd_date)
                        + coalesce(d.don_period, 0) * CASE d.doc_prdtype WHEN 'M' THEN interval '1 month' ELSE interval '1 day' END)
               AND (d.doc_rentype = 'P' OR coalesce(a.atn_visits, 0) < coalesce(d.don_novst, 0));
    END IF;
    IF v_valid AND coalesce(d.don_consecondper, 0) > 0 THEN
        RETURN coalesce(d.don_confirst, 0) || ',' || d.don_consecondper;
    ELSIF v_valid THEN
        RETURN coalesce(d.don_consecond, 0) || ',0';
    END IF;
    RETURN coalesce(d.don_confirst, 0) || ',0';
END $$;
