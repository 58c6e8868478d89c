' Seeds one admitted patient with a salutation, bed, ward, admitting doctor and discharge
' diagnosis, then registers the death through SaveDeath in page mode "N" and reads it back with
' GetDeathDetail. Besides the register row, it checks three things: the admission's ICD code is
' copied into DEATHICDS, the discharge summary gets the time of death, and APPLOG records the
' entry with today's date.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DeathDetailsBLL.SaveDeath registers the death of an admitted patient (DEATHREGMAST, page mode
''' "N") with the name, address, age and bed of the admission, the admission's diagnoses as its ICD
''' rows (DEATHICDS) and an APPLOG entry; GetDeathDetail reads it back with the declaring doctor.
''' </summary>
Public Class DeathDetailsBLLTests

    <Fact>
    Public Sub DeathOfAnAdmittedPatientIsRegisteredAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("deathregmast", "deathicds", "applog", "dischargesummary", "patient", "ipadmiss", "hospital", "salutation", "bed", "nurstation",
                     "doctor", "discharge_diagnosis", "icdscodes", "poamaster")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.'), ('DR', 'Dr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_relation, re_code) VALUES ('P001', 'JOHN MATHEW', 'MR', 'MARY MATHEW', 'W')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code) VALUES ('B12', 'N1')")
        ' Name, sex, age, address and admission time are taken from this admission row rather than
        ' from the DTO.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, ipd_date, ptc_ptname, ptc_sex, ptn_yearage, ptc_loadd1, do_code) " &
                    "VALUES ('IP001', 'P001', 'B12', $1, 'JOHN MATHEW', 'M', 67, 'KALOOR', 'D001')", New Date(2024, 3, 1, 9, 30, 0))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code) VALUES ('D001', 'ANIL KUMAR', 'DR')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc, icc_version) VALUES ('I21', 'ACUTE MYOCARDIAL INFARCTION', '10')")
        TestDb.Exec("INSERT INTO discharge_diagnosis (ds_slno, ipno, pt_no, do_code, icd_code, icd_version) VALUES (1, 'IP001', 'P001', 'D001', 'I21', '10')")
        TestDb.Exec("INSERT INTO dischargesummary (ip_no, pt_no) VALUES ('IP001', 'P001')")
        Dim died As New Date(2024, 3, 5, 4, 20, 0)

        Dim death = New DeathDetailsDto With {.PatientNo = "P001", .IpNo = "IP001", .DrdDate = died, .DRDDeathDate = died, .DeclareDocCode = "D001",
            .AdDocCode = "D001", .DRCType = "N", .IPOP = "I", .UserCode = "ADMN", .UnderlyingCause = "CORONARY ARTERY DISEASE", .DataFrom = "E", .BedCode = ""}
        Assert.True(New DeathDetailsBLL().SaveDeath(death, "N"))
        Dim found As DataTable = New DeathDetailsBLL().GetDeathDetail("P001", "IP001")

        Assert.Equal(1, found.Rows.Count)
        Dim row = found.Rows(0)
        ' The first registration on an empty table gets the current year followed by "01000001" as
        ' its serial and "1" as its number.
        Assert.Equal(Date.Today.Year & "01000001", row("DR_SLNO"))
        Assert.Equal("1", row("DR_NO"))
        ' The name is the salutation alias followed by the name in title case: "Mr." and "JOHN
        ' MATHEW" give "Mr. John Mathew".
        Assert.Equal("Mr. John Mathew", row("PTC_PTNAME"))
        Assert.Equal("KALOOR", row("PTC_LOADD1"))
        Assert.Equal(67D, row("PTN_YEARAGE"))
        ' The bed comes from the admission, B12.
        Assert.Equal("B12", row("BD_CODE"))
        ' The relative is taken from the patient's ptc_relation.
        Assert.Equal("MARY MATHEW", row("DRC_RELATIVE"))
        Assert.Equal(New Date(2024, 3, 1, 9, 30, 0), row("DRD_ADMN"))
        Assert.Equal(died, row("DRD_DEATH"))
        Assert.Equal("CORONARY ARTERY DISEASE", row("DRC_UNDERLYING_CAUSE"))
        ' The declaring doctor's name is built the same way, from salutation DR.
        Assert.Equal("Dr. Anil Kumar", row("DOCNAME"))
        Assert.Equal("I21", TestDb.Rows("SELECT ic_code FROM deathicds WHERE dr_slno = $1", row("DR_SLNO")).Rows(0)(0))
        ' The time of death is also written into the admission's discharge summary.
        Assert.Equal(died, TestDb.Rows("SELECT deathdate FROM dischargesummary WHERE ip_no = 'IP001'").Rows(0)(0))
        Assert.Equal("DEATH ENTERY", TestDb.Rows("SELECT apc_type FROM applog WHERE pt_no = 'P001'").Rows(0)(0))
        ' The log is dated when it is saved, not at the time of death.
        Assert.Equal(Date.Today, CDate(TestDb.Rows("SELECT apd_date FROM applog WHERE pt_no = 'P001'").Rows(0)(0)).Date)
    End Sub

End Class
