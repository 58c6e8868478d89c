-- GEN_TIME_TOKEN(date, doctor, session, hospital): the next consultation token of a doctor's
-- session on a day in a time-based appointment hospital (RegistrationDAL.SaveVisit/SaveRevisit,
-- VisitDAL), counted as GEN_TOKEN counts it: one above the highest token already given in
-- VISITDETL for that day, doctor, session and hospital, 1 for the first.
CREATE OR REPLACE FUNCTION gen_time_token(p_date timestamp, p_docode text, p_cscode text, p_mhcode text)
RETURNS numeric LANGUAGE plpgsql AS $$
BEGIN
    RETURN gen_token(p_date, p_docode, p_cscode, p_mhcode);
END $$;
