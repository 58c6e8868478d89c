-- The Oracle CLINICAL schema: MHTreatmentSummaryDAL names its consultation table as
-- Clinical.oppatientconsult when the ClinicalUser setting is absent (the other data-layer classes
-- then use no prefix). Here every table lives in public, so schema clinical shows the same table.
CREATE SCHEMA IF NOT EXISTS clinical;
CREATE OR REPLACE VIEW clinical.oppatientconsult AS SELECT * FROM public.oppatientconsult;
