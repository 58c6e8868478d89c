-- Keys the data layer recognises by name in a duplicate-key error (ex.Message.Contains / IndexOf on
-- the constraint name) to take the next number and retry or to report the duplicate; each is created
-- under the name the code spells, on the columns of the insert it guards. Load after schema.sql.
-- UNIQUE (not PRIMARY KEY): the code needs only the name in the error; rows that leave a key column
-- empty still go in. Where keys of a table overlap, the one the code acts on comes first, as
-- PostgreSQL names the first key broken.
ALTER TABLE appblock ADD CONSTRAINT "PK_APBLK_NO" UNIQUE (lh_code, apblk_no);                       -- AppBlockDAL.vb:108 CreateBlock
ALTER TABLE bloodbagretmast ADD CONSTRAINT "PK_BLOODBAGRETMAST" UNIQUE (brc_slno);                 -- NSBloodReturnDAL.vb:389 retry
ALTER TABLE bloodbagretdetl ADD CONSTRAINT "UK_BLOODBAGRETDETL" UNIQUE (brc_slno, bcsd_finalbagno); -- NSBloodReturnDAL.vb:392 retry
ALTER TABLE dentaldiagnosis ADD CONSTRAINT "PK_DENTALDIAGNOSIS" UNIQUE (opn_key, icd_code, ddc_toothno, ddc_surface); -- DentalOrderingDAL.DentalDiagnosis.vb:176
ALTER TABLE patinsurance ADD CONSTRAINT "PK_INSSLNO" UNIQUE (ins_slno);                            -- RegistrationDAL.SaveRevisitList.vb:405
ALTER TABLE potermstemplatemast ADD CONSTRAINT "PK_POTERMSTEMPLATEMAST" UNIQUE (po_slno);          -- PharmacyStoreDAL.MandatoryFieldsAndPOTemplates.vb:361 retry
ALTER TABLE roomblocking ADD CONSTRAINT "PK_ROOMBLOCKING" UNIQUE (rbc_slno);                       -- IPAdmissionDAL.RoomBlocking.vb:232 retry
ALTER TABLE testresultdelivery ADD CONSTRAINT "PK_TESTRESULTDELIVERY" UNIQUE (bmc_slno, bmc_cnt, pd_code); -- RadiologyDAL.ResultDeliveryAndPrint.vb:378 "Already Delivered"
ALTER TABLE advbookblck ADD CONSTRAINT "UK_BKLH" UNIQUE (bk_slno, lh_code);                        -- AppointmentDAL.CreateAppointment.vb:549 "Booking Number and Local Hospital Code are exists"
ALTER TABLE advbookblck ADD CONSTRAINT "UK_BOOKING" UNIQUE (lh_code, do_code, ptd_date, ptd_datetime, don_token); -- AppointmentDAL.CreateAppointment.vb:546 (a cancel moves PTD_DATE off the slot)
ALTER TABLE advbookblck ADD CONSTRAINT "PR_ADVBOOKBLCK" UNIQUE (bk_slno, lh_code, mh_code);        -- AppointmentDAL.CreateAppointment.vb:543
ALTER TABLE chartin ADD CONSTRAINT "PR_CHARTIN" UNIQUE (chc_slno, chd_date);                       -- MRDChartInListDAL.vb:207
ALTER TABLE chartmovement ADD CONSTRAINT "PR_CHARTMOVEMENT" UNIQUE (cmc_slno);                     -- ChartmovementDAL.vb:152
ALTER TABLE complaintexam ADD CONSTRAINT "PR_COMPLAINTEXAM" UNIQUE (opn_key, cen_type, cen_slno);  -- EMRItemDAL.vb:681
ALTER TABLE defrepo ADD CONSTRAINT "PR_DEFREPO" UNIQUE (df_code);                                  -- LabResultDAL.FormattedFormAndFreeFormTemplate.vb:442 retry
ALTER TABLE ippatientconsult ADD CONSTRAINT "PR_IPPATIENTCONSULT" UNIQUE (opn_key);                -- IPConsultDAL.vb:413
ALTER TABLE ippatientrounds ADD CONSTRAINT "PR_IPPATIENTROUNDS" UNIQUE (opn_key, irn_slno);        -- IpPatientRoundsDAL.vb:292
ALTER TABLE opmedicinepresc ADD CONSTRAINT "PR_OPMEDICINEPRESC" UNIQUE (opn_key, vsn_order);       -- PrescriptionDAL.vb:426
ALTER TABLE opmedicine_approval ADD CONSTRAINT "PR_OPMEDICINE_APPROVAL" UNIQUE (opn_key, vsn_order); -- PrescriptionDAL.vb:425
ALTER TABLE packageinvgst ADD CONSTRAINT "PR_PACKAGEINVGST" UNIQUE (opn_key, pd_code, vsn_order);  -- InvestigationtPackageDAL.vb:413
ALTER TABLE patdrgreqmst ADD CONSTRAINT "PR_PATDRGREQMAST" UNIQUE (dr_slno);                       -- IPMedicineRequestDAL.vb:504/1372 retry, PrescriptionDAL.vb:424
ALTER TABLE patprocdreqmst ADD CONSTRAINT "PR_PATPROCDREQMST" UNIQUE (pr_slno);                    -- BloodBankDAL.ProcedureRequest.vb:388 retry
ALTER TABLE pbillmast ADD CONSTRAINT "PR_PBILLMAST" UNIQUE (bmc_slno);                             -- PharmacyDAL.InsuranceListAndReturnMarking.vb:377
ALTER TABLE pordmast ADD CONSTRAINT "PR_PORDMAST" UNIQUE (poc_slno);                               -- PharmacyStoreDAL.PurchaseOrderSave.vb:1082 retry
ALTER TABLE patient ADD CONSTRAINT "PR_PTNO" UNIQUE (pt_no);                                       -- CANewRegistrationDAL.vb:987 retry, RegistrationDAL.SaveRevisitList.vb:407
ALTER TABLE refdoctor ADD CONSTRAINT "PR_REFDOCTOR" UNIQUE (do_code);                              -- LabPortalDAL.ReferenceDoctorAndPendingProcs.vb:76
ALTER TABLE receiptmast ADD CONSTRAINT "PR_RPCSLNO" UNIQUE (rpc_slno);                             -- RegistrationDAL.SaveRevisitList.vb:405
ALTER TABLE testresult ADD CONSTRAINT "PR_TESTRESULT" UNIQUE (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub); -- InvestigationDAL.ResultRemarksAndNurseProcedures.vb:191
ALTER TABLE visitmast ADD CONSTRAINT "PR_VSNO" UNIQUE (vsc_slno);                                  -- RegistrationDAL.SaveRevisitList.vb:406 retry with the next VSC_SLNO
ALTER TABLE visitmast ADD CONSTRAINT "PR_VSRPCSLNO" UNIQUE (vsc_slno, rpc_slno);                   -- RegistrationDAL.SaveRevisitList.vb:406
ALTER TABLE visitmast ADD CONSTRAINT "UK_VISITMAST" UNIQUE (vsc_slno, vsc_slnouniq);               -- RegistrationDAL.SaveRevisitList.vb:407
ALTER TABLE formatedform ADD CONSTRAINT "SYS_C0013256" UNIQUE (formid);                            -- LabResultDAL.FormattedReportAndPrintInfo.vb:265 retry
ALTER TABLE scanresult ADD CONSTRAINT "SYS_C0014023" UNIQUE (scan_no);                             -- LabResultDAL.FormattedFormAndFreeFormTemplate.vb:268 retry
ALTER TABLE cert_templates ADD CONSTRAINT "UK_CERT_TEMPLATES" UNIQUE (ctname);                     -- TemplateDAL.vb:180 "Duplicate"
ALTER TABLE doctor ADD CONSTRAINT "UK_DOCTOR_NAME" UNIQUE (doc_name);                              -- DoctorDAL.vb:61 "Doctor Name already exists."
ALTER TABLE doctor ADD CONSTRAINT "UK_DOCTOR_ALIAS" UNIQUE (doc_alias);                            -- DoctorDAL.vb:63 "Short Name already exists."
ALTER TABLE salutation ADD CONSTRAINT "UK_SALUTATION_NAME" UNIQUE (sac_name);                      -- SalutationDAL.vb:52 "Salutation already exists."
ALTER TABLE salutation ADD CONSTRAINT "UK_SALUTATION_ALIAS" UNIQUE (sac_alias);                    -- SalutationDAL.vb:54 "Short Name already exists."
