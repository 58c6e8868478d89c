-- VW_DOCTOR: each doctor as seen at each hospital (ObservationNotesDAL, DoctorDAL, PortalUserDAL,
-- CANewRegistrationDAL, ...): the DOCTOR row (name, alias, speciality) with its DOCTOR_MULTI row of
-- the hospital (status, consultation type and fees, web appointment flag), the per-hospital status
-- being the one the code checks on DOCTOR_MULTI elsewhere. Replaces the plain table schema.sql
-- creates under this name, so that what the doctor settings write is what the lists read.
DROP TABLE IF EXISTS vw_doctor;
CREATE OR REPLACE VIEW vw_doctor AS
SELECT d.do_code, m.mh_code, d.doc_name, d.doc_alias, d.sp_code, d.us_code, m.doc_status, m.doc_contype,
       m.doc_enablewebapp, m.doc_noncon, m.doc_prdtype, m.doc_regrenprdtype, m.doc_rentype,
       m.don_confirst, m.don_consecond, m.don_consecondper, m.don_conthird, m.don_crconsult,
       m.don_novst, m.don_period, m.don_regfee, m.don_regrenperiod, m.don_renfee, m.pdd_editdate
  FROM doctor d JOIN doctor_multi m ON m.do_code = d.do_code;
