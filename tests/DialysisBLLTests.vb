Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DialysisBLL.SaveDialysisPresc writes a new dialysis prescription of a consultation
''' (DIALYSIS_PRESCRIPTION, pending) under the next serial; GetPrescriptions reads it back for the
''' consultation with its dialysate, anticoagulant, frequency and doctor.
''' </summary>
Public Class DialysisBLLTests

    <Fact>
    Public Sub PrescriptionOfAConsultationIsWrittenAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dialysis_prescription", "patientcommorbidities", "dialysatetype", "anticoagulation", "anticoagulationtype", "dialfrequency",
                     "patient", "salutation", "doctor", "oppatientconsult")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO dialysatetype (dt_code, dtc_desc) VALUES ('BIC', 'BICARBONATE')")
        TestDb.Exec("INSERT INTO anticoagulation (ac_code, acc_desc) VALUES ('HEP', 'HEPARIN')")
        TestDb.Exec("INSERT INTO anticoagulationtype (ac_code, ac_tycode, acc_type) VALUES ('HEP', 'UF', 'UNFRACTIONATED')")
        TestDb.Exec("INSERT INTO dialfrequency (df_code, dfc_desc) VALUES ('W3', 'THRICE WEEKLY')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date) VALUES (3, 'V001', 'P001', 'D001', $1)", New Date(2024, 3, 5))

        Dim presc = New Dialysis With {.PatientNo = "P001", .DocCode = "D001", .StartDate = New Date(2024, 3, 6), .DryWeight = 62.5, .DialFrequency = "W3",
            .DialDuration = 4, .AntiCoag = "HEP", .AntiCoagType = "UF", .Dosage = "5000 IU", .PumpSpeed = 300, .DialysateFlow = 500, .DialysateType = "BIC",
            .HepatitisB = "N", .UserCode = "ADMN", .OPNKey = 3, .VisitSlNo = "V001"}
        Assert.True(New DialysisBLL().SaveDialysisPresc(New OpConsultDto With {.OpnKey = 3, .PatientNo = "P001", .VisitSlNo = "V001"}, presc, "N"))
        Dim found As DataTable = New DialysisBLL().GetPrescriptions(3)

        Assert.Equal(1, presc.DPslno)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(1D, found.Rows(0)("DP_SLNO"))
        Assert.Equal(62.5D, found.Rows(0)("DPN_DRYWEIGHT"))
        Assert.Equal(New Date(2024, 3, 6), found.Rows(0)("DPD_STARTDATE"))
        Assert.Equal("BICARBONATE", found.Rows(0)("DTC_DESC"))
        Assert.Equal("HEPARIN", found.Rows(0)("ACC_DESC"))
        Assert.Equal("UNFRACTIONATED", found.Rows(0)("ACC_TYPE"))
        Assert.Equal("THRICE WEEKLY", found.Rows(0)("DFC_DESC"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        Assert.Equal("JOHN MATHEW", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal("Y", found.Rows(0)("DPC_PENDING"))
    End Sub

End Class
