' Saves a doctor's patient-education document with one file and checks how LoadDocuments lists it.
' The first test looks at the owner's view and the stored department. The second looks at what
' other doctors see under each sharing type. PutDoctors empties and seeds the tables both tests
' depend on.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatEducationBLL.Save stores a doctor's patient-education document (PATEDUCATIONMAST, with the
''' doctor's department) and SaveFile its files (PATEDUCATIONDET); LoadDocuments lists a doctor's own
''' documents and, by the sharing asked for, those the department shares.
''' </summary>
Public Class PatEducationBLLTests

    ''' <summary>
    ''' D001 and D002 share speciality S1, which maps to department ORTHO. D003 is under S2, which
    ''' maps to ENT. This gives a same-department doctor and an other-department doctor.
    ''' </summary>
    Private Sub PutDoctors()
        TestDb.Empty("pateducationmast", "pateducationdet", "doctor", "speciality", "users")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', 'ORTHO'), ('S2', 'ENT')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1'), ('D002', 'MEERA NAIR', 'S1'), ('D003', 'BINU JOSE', 'S2')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
    End Sub

    ''' <summary>
    ''' Saves the master row for D001, then attaches a PDF file with an empty link under the serial
    ''' that Save returned, and returns that serial.
    ''' </summary>
    Private Function SaveDocument(ByVal share As PatEducationDto.ShareTypes) As Long
        Dim document = New PatEducationBLL().Save(New PatEducationDto With {
            .Subject = "KNEE EXERCISES", .Description = "AFTER REPLACEMENT", .ShareType = share, .Active = True, .DoCode = "D001", .UserCode = "ADMN"})
        Call New PatEducationBLL().SaveFile(New FilesDto With {.FileType = FilesDto.FileTypes.Pdf, .FileName = "knee.pdf", .Description = "EXERCISE CHART", .Link = ""}, document.SerialNo)
        Return document.SerialNo
    End Function

    <Fact>
    Public Sub SavedDocumentIsListedWithItsFile()
        TestDb.StartPage()
        PutDoctors()

        Dim serial = SaveDocument(PatEducationDto.ShareTypes.Private)
        Dim documents As DataTable = New PatEducationBLL().LoadDocuments("D001")

        ' On an emptied table, the first document gets serial 1.
        Assert.Equal(1L, serial)
        Assert.Equal(1, documents.Rows.Count)
        Assert.Equal("KNEE EXERCISES", documents.Rows(0)("SUBJECT"))
        ' ShareTypes.Private reads back as 1.
        Assert.Equal(1D, CDec(documents.Rows(0)("SHARETYPE")))
        Assert.Equal("knee.pdf", documents.Rows(0)("FILENAME"))
        ' FileTypes.Pdf is listed as "PDF", and a file entry has the doc type "File".
        Assert.Equal("PDF", documents.Rows(0)("FILETYPE"))
        Assert.Equal("File", documents.Rows(0)("DOCTYPE"))
        Assert.Equal("ANIL KUMAR", documents.Rows(0)("DOCTORNAME"))
        ' The dto carries no department. ORTHO is worked out through D001 to speciality S1 and
        ' then to S1's department.
        Assert.Equal("ORTHO", TestDb.Rows("SELECT dp_code FROM pateducationmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DepartmentSharedDocumentIsSeenOnlyByTheDepartmentsDoctors()
        TestDb.StartPage()
        PutDoctors()
        SaveDocument(PatEducationDto.ShareTypes.MyDept)

        ' D002 sees the shared document only when asking with MyDept, not with Private. D003, who
        ' is in ENT, sees nothing even with MyDept.
        Assert.Equal(1, New PatEducationBLL().LoadDocuments("D002", PatEducationDto.ShareTypes.MyDept).Rows.Count)
        Assert.Equal(0, New PatEducationBLL().LoadDocuments("D002", PatEducationDto.ShareTypes.Private).Rows.Count)
        Assert.Equal(0, New PatEducationBLL().LoadDocuments("D003", PatEducationDto.ShareTypes.MyDept).Rows.Count)
    End Sub

End Class
