-- DISC_CHECK(pt_no, previous discount, new discount, date): books a discount against the
-- patient's discount balance PATIENT.DISC_BAL, once the save has passed PTWISE_DISCCHECK: the
-- previous discount (of a bill edited or cancelled) goes back, the new one is taken
-- (NSPatientSearchDAL UpdateDiscount, BillingDAL GetDiscCheck, and the bill, visit, issue and
-- surgery saves inside their transactions, which ignore the answer). Returns the balance left; a
-- patient without a balance keeps none (0). The date (of the bill or today) does not change it.
CREATE OR REPLACE FUNCTION disc_check(p_ptno text, p_prevdisc numeric, p_curdisc numeric, p_date timestamp)
RETURNS numeric LANGUAGE plpgsql AS $$
DECLARE
    v_bal numeric;
BEGIN
    UPDATE patient SET disc_bal = disc_bal + coalesce(p_prevdisc, 0) - coalesce(p_curdisc, 0)
     WHERE pt_no = p_ptno AND disc_bal IS NOT NULL
    RETURNING disc_bal INTO v_bal;
    RETURN coalesce(v_bal, 0);
END $$;
