-- VW_PRODESCRIPTION: each procedure as offered at each hospital (BillingDAL, CAProceduresDAL,
-- InvestigationDAL, LabResultDAL, ...): the PRODESCRIPTION row (name, group, outlet, flags) with its
-- PRODESCRIPTION_MULTI row of the hospital (rate, tax code, rate edit, interpretation). Outlet and rate come from
-- where BillingDAL.GetValidProcedure writes them for a new procedure (outlet in PRODESCRIPTION,
-- rate per hospital). Replaces the plain table schema.sql creates under this name.
DROP TABLE IF EXISTS vw_prodescription;
CREATE OR REPLACE VIEW vw_prodescription AS
SELECT p.pd_code, m.mh_code, p.pdc_desc, p.pdc_alias, p.pg_code, p.ou_code, p.opd_code, p.cpt_code,
       p.pdc_cptdesc, p.clinicalproccode, p.coucode, p.equipment, p.pdc_status, p.pdc_reqinbillscrn,
       p.pdc_reptype, p.pdc_resultentry, p.pdc_nursprocedure, p.pdc_dedcons, p.pdc_dentalprocd,
       p.pdc_testoutside, p.pdc_allowzerorate, p.pdc_eclaimtype, p.pdc_hour, p.pdc_minhour,
       p.pdn_amount, p.pdn_duration, p.pdn_durtype, p.pdn_maximumrate, p.pdn_minimumrate,
       p.pdn_repeatduration, m.pdn_rate, m.pdc_ratedit, m.pdc_taxcode, m.pdn_taxsplitper,
       m.pdc_interpretation
  FROM prodescription p JOIN prodescription_multi m ON m.pd_code = p.pd_code;
