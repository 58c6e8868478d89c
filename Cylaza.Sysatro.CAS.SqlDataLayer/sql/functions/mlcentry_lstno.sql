-- MLCENTRY_LSTNO(hospital): RegistrationDAL.GetMLCNo, the number shown for a new medico-legal case
-- entry and then saved as its MLCENTRY.ML_SLNO (SaveMlcEntry): hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION mlcentry_lstno(p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('mlcentry', 'ml_slno', coalesce(p_mhcode, '')) $$;
