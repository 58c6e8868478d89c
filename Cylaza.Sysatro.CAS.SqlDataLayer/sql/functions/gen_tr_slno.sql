-- GEN_TR_SLNO: the next TRANSFERDOC.TR_SLNO of a doctor transfer (InPatientDAL.TransSlNo, for
-- InPatientBLL.TransPatientDoctor and IPAdmissionDAL.SaveTransferDoctorSingle), given the year (as
-- text) and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_tr_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('transferdoc', 'tr_slno', p_year::text || coalesce(p_mhcode, '')) $$;
