-- AVAILABLE_DISCOUNT(pt_no): the discount the patient may still be given (NSPatientSearchDAL
-- GetAvailableDIscountBalance, BillingDAL GetAvailablePatientAvailableDiscount, RegistrationDAL
-- Getavldisc: above zero means some is left, TheaterDAL GetCreditLimitDetailsText): the patient's
-- discount balance PATIENT.DISC_BAL, which DISC_CHECK moves as discounts are given and taken back;
-- 0 for a patient without one.
CREATE OR REPLACE FUNCTION available_discount(p_ptno text) RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT disc_bal FROM patient WHERE pt_no = p_ptno LIMIT 1), 0)
$$;
