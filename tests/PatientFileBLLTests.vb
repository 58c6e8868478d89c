' Saves two scanned files for one patient through PatientFileBLL and reads them back with
' Loadfile, once for all categories and once for category 1. It then checks the patient row that
' the save updated. The Scan helper fixes every field except the file name, document date and
' category, so those three alone tell the two saves apart.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientFileBLL.Save records a scanned document of a patient (PATIENTFILES under the next PFID)
''' and marks the patient scanned; Loadfile lists the patient's files, newest document first, with
''' their category, or only those of one category.
''' </summary>
Public Class PatientFileBLLTests

    Private Function Scan(ByVal name As String, ByVal day As Date, ByVal category As Integer) As PatientFileDto
        Return New PatientFileDto With {.PtNo = "P0001", .PatientFileName = name, .PatientDescription = "SCAN OF " & name, .PatientFileType = "pdf",
            .PatientFileSize = 2048, .DocumentDate = day, .DocCode = "D001", .UserCode = "ADMN", .physlno = category, .ftpFileName = "ftp/" & name, .ftpFilePathID = 3}
    End Function

    <Fact>
    Public Sub SavedFilesAreListedNewestFirstWithTheirCategory()
        TestDb.StartPage()
        TestDb.Empty("patientfiles", "phycategorymast", "patient")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO phycategorymast (phy_slno, phy_desc) VALUES (1, 'LAB REPORTS'), (2, 'DISCHARGE SUMMARY')")
        ' The existing file under PFID 40 belongs to another patient, yet the next PFID is 41, so
        ' numbering runs across all patients. That file must also stay out of P0001's lists.
        TestDb.Exec("INSERT INTO patientfiles (pfid, pt_no, filename) VALUES (40, 'P0009', 'other.pdf')")

        Dim first = Scan("cbc.pdf", New Date(2024, 3, 1), 1)
        Call New PatientFileBLL().Save(first)
        Call New PatientFileBLL().Save(Scan("summary.pdf", New Date(2024, 3, 9), 2))
        Dim files As DataTable = New PatientFileBLL().Loadfile("P0001")
        ' The category is passed as the text "1", though the DTO holds it as the Integer physlno.
        Dim labReports As DataTable = New PatientFileBLL().Loadfile("P0001", "1")

        ' The new PFID is written back onto the saved DTO, as text, in PatienntFileId.
        Assert.Equal("41", first.PatienntFileId)
        Assert.Equal({"summary.pdf", "cbc.pdf"}, files.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FILENAME"))).ToArray())
        Assert.Equal("DISCHARGE SUMMARY", files.Rows(0)("PHY_DESC"))
        Assert.Equal(New Date(2024, 3, 9), files.Rows(0)("DOCDATE"))
        Assert.Equal("ftp/summary.pdf", files.Rows(0)("FTPFILENAME"))
        Assert.Equal({"cbc.pdf"}, labReports.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FILENAME"))).ToArray())
        Dim patient = TestDb.Rows("SELECT ptc_scanned, ptn_sfnpathid FROM patient WHERE pt_no = 'P0001'").Rows(0)
        Assert.Equal("Y", patient("ptc_scanned"))
        ' ptn_sfnpathid takes the saved file's ftpFilePathID of 3.
        Assert.Equal(3D, CDec(patient("ptn_sfnpathid")))
    End Sub

End Class
