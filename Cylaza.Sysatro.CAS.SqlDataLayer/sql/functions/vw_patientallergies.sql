-- VW_PATIENTALLERGIES: a patient's recorded allergies as the pharmacy reads them (PharmacyDAL
-- GetAllergeticMedicineDetails), from PATIENTALLERGIES (AllergiesDAL Save). Replaces the plain
-- table schema.sql creates under this name.
DROP TABLE IF EXISTS vw_patientallergies;
CREATE OR REPLACE VIEW vw_patientallergies AS
SELECT pt_no, meddesc, gen_desc, otherallergy
  FROM patientallergies;
