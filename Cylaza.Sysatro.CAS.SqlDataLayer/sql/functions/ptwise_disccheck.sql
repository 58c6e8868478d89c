-- PTWISE_DISCCHECK(pt_no, previous discount, new discount, date): whether the patient's discount
-- balance (PATIENT.DISC_BAL, see AVAILABLE_DISCOUNT) allows a new discount in place of a previous
-- one, before the save that gives it (NSPatientSearchDAL PatientWiseDiscCheck, ServiceEntryBLL
-- InsertMultiServiceEntry, BillingDAL GetPTWiseDiscCheck, TheaterDAL getValidationDiscLimit). The
-- answers ServiceEntryBLL shows: -1 "Discount Limit has Already Reached" (nothing left, the
-- previous discount given back included), -2 "Discount Limit Date is less than Current Date" (the
-- patient's active scheme, PATIENT_PAYMENTTYPE, ended before the date); else the discount allowed,
-- the new one when the balance covers it, else what is left, the "Maximum Discount Limit".
CREATE OR REPLACE FUNCTION ptwise_disccheck(p_ptno text, p_prevdisc numeric, p_curdisc numeric, p_date timestamp)
RETURNS numeric LANGUAGE plpgsql STABLE AS $$
DECLARE
    v_left numeric := available_discount(p_ptno) + coalesce(p_prevdisc, 0);
BEGIN
    IF v_left <= 0 THEN
        RETURN -1;
    END IF;
    IF EXISTS (SELECT 1 FROM patient_paymenttype WHERE pt_no = p_ptno AND ptc_status = 'Y'
                  AND ptd_validto < date_trunc('day', p_date)) THEN
        RETURN -2;
    END IF;
    RETURN least(coalesce(p_curdisc, 0), v_left);
END $$;
