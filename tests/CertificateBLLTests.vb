' Tests for CertificateBLL check saving, loading, the log and cancelling against the test
' database. SaveOne empties the tables and seeds a template, the preparing doctor, a user, and
' certificate 41 of another patient. It then saves a certificate for P1 and returns the id that
' SaveCertificate gives. Both Facts call TestDb.StartPage before SaveOne.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CertificateBLL.SaveCertificate writes a patient's certificate from a template to CERTIFICATES
''' under the next CID; LoadCertificate and GetCertificateLog show it. DeleteCertificate cancels it
''' (status and cancelling user), after which the log leaves it out.
''' </summary>
Public Class CertificateBLLTests

    ''' <summary>
    ''' The seeded certificate with cid 41 makes 42 the expected next CID. Because it belongs to
    ''' patient P9, P1's log stays at one row.
    ''' </summary>
    Private Function SaveOne() As Integer
        TestDb.Empty("certificates", "cert_templates", "doctor", "users")
        TestDb.Exec("INSERT INTO cert_templates (""CTID"", ctname) VALUES (3, 'FITNESS CERTIFICATE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO certificates (cid, patientid, ""CTID"", ctc_status) VALUES (41, 'P9', 3, 'Y')")
        Dim certificate As New CertificateDto With {.PatientId = "P1", .DoctorCode = "D001", .PrepareDoctorCode = "D002", .CertificateDate = New Date(2024, 6, 5),
                                                    .Certificate = "<p>Fit to resume work from 06/06/2024.</p>", .ShowSignature = "Y", .UserCode = "ADMN", .sStatus = "Y"}
        Return New CertificateBLL().SaveCertificate(certificate, New TemplateDto With {.TemplateId = 3, .TemplateName = "FITNESS CERTIFICATE"})
    End Function

    <Fact>
    Public Sub CertificateIsSavedUnderTheNextIdAndShown()
        TestDb.StartPage()

        Dim cid = SaveOne()
        Dim loaded As DataTable = New CertificateBLL().LoadCertificate(cid.ToString())
        Dim log As DataTable = New CertificateBLL().GetCertificateLog("P1")

        ' The highest existing cid is 41, and 41 + 1 = 42.
        Assert.Equal(42, cid)
        Assert.Equal(1, loaded.Rows.Count)
        Assert.Equal("<p>Fit to resume work from 06/06/2024.</p>", loaded.Rows(0)("Certificate"))
        Assert.Equal("FITNESS CERTIFICATE", loaded.Rows(0)("TemplateName"))
        Assert.Equal(New Date(2024, 6, 5), loaded.Rows(0)("CertificateDate"))
        ' PreferedDoCode holds the preparing doctor D002, not the certificate's doctor D001.
        Assert.Equal("D002", loaded.Rows(0)("PreferedDoCode"))
        Assert.Equal(1, log.Rows.Count)
        ' The log resolves the preparing doctor's code to a name through doctor, and the user code
        ' to a name through users.
        Assert.Equal("MEERA NAIR", log.Rows(0)("PrepDocName"))
        Assert.Equal("ADMIN", log.Rows(0)("UserName"))
    End Sub

    <Fact>
    Public Sub CancelledCertificateLeavesTheLog()
        TestDb.StartPage()
        Dim cid = SaveOne()

        ' Only the id, the new status "N" and the cancelling user are given.
        Assert.True(New CertificateBLL().DeleteCertificate(New CertificateDto With {.CertificateId = cid, .sStatus = "N", .UserCode = "ADMN"}))

        Assert.Equal(0, New CertificateBLL().GetCertificateLog("P1").Rows.Count)
        ' The query uses cid 42 directly, which relies on SaveOne always giving 42 after emptying
        ' the tables.
        Dim row = TestDb.Rows("SELECT ctc_status, ctc_canceluscode FROM certificates WHERE cid = 42").Rows(0)
        Assert.Equal("N", row("ctc_status"))
        Assert.Equal("ADMN", row("ctc_canceluscode"))
    End Sub

End Class
