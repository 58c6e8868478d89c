' Checks that InfertilityBLL.Create saves the medical page of an infertility sheet and that both
' readers return it. A visit, doctor, user and consultation row (key 77) are seeded first. The
' readers then look the data up by patient, visit, that consultation key as a string, and doctor.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InfertilityBLL.Create: the infertility sheet of a consultation (page MED: history and the
''' obstetric list) is written under the visit's consultation key; GetInfertilityData and
''' GetObst_Data read it back for the visit, doctor and hospital.
''' </summary>
Public Class InfertilityBLLTests

    <Fact>
    Public Sub MedicalSheetIsWrittenUnderTheConsultationAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation", "infertility", "infertility_obst")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P1', $1)", Date.Today)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V1', 'DR1', $1, '01')", Date.Today)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' opn_key 77 is the consultation key the readers are later given as "77". This row is also
        ' the only place the user ADMN is set.
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, do_code, us_code, opc_mhcode) VALUES (77, 'V1', 'DR1', 'ADMN', '01')")
        Dim sheet As New InfertilityDto With {.PtNo = "P1", .VisitSlno = "V1", .DoCode = "DR1", .IN_HUSNAME = "RAJ", .IN_WIFENAME = "ANU",
            .IN_HUSAGE = "34", .IN_WIFEAGE = "29", .INFERTILITY = "P", .IN_MYEAR = "5", .IN_LMPDATE = New Date(2026, 1, 10), .IFC_CHIEFCOMPLAINT = "NO CONCEPTION"}
        Dim obstetric As New InfertilityObstDto With {.OBST_SLNO = "1", .OBST_SPONTANIOUS = "Y", .OBST_SEX = "F", .OBST_AGE = "3"}
        ' The consult dto gives only visit, patient and doctor; the saved sheet is expected under
        ' the seeded consultation row for that visit and doctor.
        Dim consult As New OpConsultDto With {.VisitSlNo = "V1", .PatientNo = "P1", .DoctorCode = "DR1"}

        ' The semen list is passed empty because page "MED" saves the history and the obstetric
        ' list.
        Dim saved = New InfertilityBLL().Create(sheet, consult, New List(Of InfertilityObstDto) From {obstetric}, New List(Of InfertilitySemenDto), "MED")

        Assert.True(saved)
        Dim found As DataTable = New InfertilityBLL().GetInfertilityData("P1", "V1", "77", "DR1")
        Assert.Equal("RAJ", found.Rows.Cast(Of DataRow).Single()("in_husname"))
        Assert.Equal("ANU", found.Rows(0)("in_wifename"))
        Assert.Equal("P", found.Rows(0)("infertility"))
        Assert.Equal("5", found.Rows(0)("in_myear"))
        ' ADMN is never set on the sheet or the consult dto, only on the seeded consultation row.
        Assert.Equal("ADMN", found.Rows(0)("us_code"))
        ' StartsWith leaves room for whatever the stored complaint carries after the given text.
        Assert.StartsWith("NO CONCEPTION", CStr(found.Rows(0)("ifc_chiefcomplaint")))
        Dim obst As DataTable = New InfertilityBLL().GetObst_Data("P1", "V1", "77", "DR1")
        ' Single also asserts that the one obstetric entry was written exactly once.
        Assert.Equal("F", obst.Rows.Cast(Of DataRow).Single()("obst_sex"))
        Assert.Equal("3", obst.Rows(0)("obst_age"))
    End Sub

End Class
