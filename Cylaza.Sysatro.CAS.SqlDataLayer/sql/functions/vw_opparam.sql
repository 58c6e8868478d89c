-- VW_OPPARAM: the outpatient parameters of each hospital as the code reads them (MRDSettingsDAL,
-- OPParameterDAL, RegistrationDAL, OPBillDAL, ...): the hospital's OPPARAM_MULTI row with the one
-- OPPARAM row shared by all hospitals (the columns both hold come from OPPARAM_MULTI). Replaces the
-- plain table schema.sql creates under this name, so that what the settings pages write to the two
-- tables is what the other pages read.
DROP TABLE IF EXISTS vw_opparam;
CREATE OR REPLACE VIEW vw_opparam AS
SELECT p.dob_autocal, p.dob_reqd, m.mh_code, p.opc_1stasst, p.opc_2ndasst, p.opc_3rdasst,
       p.opc_acceptauthority, p.opc_acceptdiscountcategory, p.opc_admisschk, p.opc_advcode,
       p.opc_anest, p.opc_anest2, m.opc_appointmentsms, p.opc_autocharout, p.opc_backdayseditmode,
       p.opc_barcodeprint, p.opc_barcode_regscreen, m.opc_billcounter, m.opc_billoutlet,
       m.opc_blockconsolbillpend, m.opc_blockvisitleave, p.opc_card_regscreen, p.opc_char,
       p.opc_chartoutautorefresh, p.opc_chartoutautorefreshdur, p.opc_chartroomwise, p.opc_chief,
       p.opc_concode, p.opc_directchartoutappr, p.opc_directchartoutmrd, p.opc_dispmrdserno,
       p.opc_dispservnochartout, m.opc_docstopalertinterval, p.opc_docvisit,
       m.opc_enablecanmasterrem, m.opc_first, p.opc_foreignsccode, m.opc_freevisitbill,
       p.opc_guest, p.opc_inscardpath, p.opc_inspaymode, m.opc_issfiletype2, m.opc_lastconsultemr,
       p.opc_lastvstdateinchartout, p.opc_medccode, p.opc_mlccode, m.opc_mobilenoformat,
       p.opc_modifyadmfees, p.opc_modifyadvbook, p.opc_modifyconsult, p.opc_modifyrate_billing,
       p.opc_modifysplfee, m.opc_mpospayment, m.opc_mrdopcncode, p.opc_mrdyearlyserno_req,
       p.opc_nation, m.opc_nationalidformat, p.opc_newregtype, m.opc_obproccode, p.opc_oper,
       m.opc_oplistclinicwisenewold, m.opc_orgcode, m.opc_oucode, p.opc_patientimagepath,
       m.opc_patinfofromcardreader, p.opc_patnogenmode, p.opc_payroll, p.opc_print,
       m.opc_ptbillfeeback, p.opc_ptcode, m.opc_ptnocharlast, p.opc_ptnostartchar,
       m.opc_recprint_visit, m.opc_refundwithreq, p.opc_regcode, p.opc_regvisit, p.opc_rencode,
       p.opc_rentype, p.opc_resetmrdyearlyserno, p.opc_sencitizen_ptcode,
       m.opc_sepvisitconfirmation, m.opc_sep_cashcollection, p.opc_showimage, m.opc_showkioskreg,
       m.opc_showstandbyapp, p.opc_splcode, m.opc_splfeebasedonconsultfee, m.opc_staffcrcocode,
       p.opc_ther, p.opc_tokenentry, p.opc_token_chk, p.opc_visitbasedopcredit,
       p.opc_visit_graceminutes, p.opd_mindob, m.opd_wdate, m.opn_advbook, m.opn_advfee,
       m.opn_advrefno, m.opn_appno, m.opn_arno, p.opn_backdays, p.opn_billbackward,
       p.opn_billforward, m.opn_billno, p.opn_chartlistcount, m.opn_credit_rec,
       p.opn_crossconsultdays, m.opn_crossconsult_freeevisits, m.opn_cucode, m.opn_laopno,
       p.opn_lastvisit, m.opn_mlc, m.opn_netdecround, m.opn_nonvisitalertyear, m.opn_pettyno,
       m.opn_regfee, m.opn_renfee, m.opn_renprd, p.opn_sencitizen_agelimit, m.opn_splfee,
       m.opn_visitclosedays, m.opn_vsnew, m.opn_vsno
  FROM opparam_multi m LEFT JOIN opparam p ON true;
