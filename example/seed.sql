-- Rows the example lists and books against: one hospital (not a central one), two doctors of a
-- consulting department, their salutation, and a user whose group has the appointment-entry right.
TRUNCATE hospital, department, speciality, salutation, users, doctor, doctor_multi, webmenu, submenu, webrights, advbookblck, applog, application_license;
INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N');
INSERT INTO department (dp_code, dpc_desc, dpc_dptype) VALUES ('01', 'MEDICINE', 'C');
INSERT INTO speciality (sp_code, spc_desc, spc_alias, dp_code) VALUES ('01', 'GENERAL MEDICINE', 'GM', '01');
INSERT INTO salutation (sa_code, sac_alias) VALUES ('DR', 'Dr.'), ('MR', 'Mr.');
INSERT INTO users (us_code, usc_name, usc_alias, grp_key) VALUES ('ADMN', 'ADMIN', 'ADM', 1);
INSERT INTO doctor (do_code, doc_name, doc_alias, sp_code, us_code, sa_code, doc_status, doc_qual) VALUES
  ('D001', 'ANIL KUMAR', 'AK', '01', 'ADMN', 'DR', 'Y', 'MBBS, MD'),
  ('D002', 'MEERA NAIR', 'MN', '01', 'ADMN', 'DR', 'Y', 'MBBS');
INSERT INTO submenu (cmodule, nmain_menu, submenu_name, entry_report, cmenu_type) VALUES ('WP', '1', 'APPOINTMENTS', 'E', 'PM');
INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, nsubmenu_name, cmenu_uniqueid) VALUES ('WP', '1', '1', 'Appointment Entry', 'APPOINTMENT ENTRY');
INSERT INTO webrights (cmodule, nsubmenu_id, grp_key, nadd, nedit, ndelete, nview, npdf) VALUES ('WP', '1', 1, 1, 1, 0, 1, 0);
