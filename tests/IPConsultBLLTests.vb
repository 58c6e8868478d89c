' Each test calls TestDb.StartPage and then PutAdmission, so it starts from the single admission
' IP1 of patient P1. It seeds any visit rows the case needs, calls IPConsultBLL, and checks both
' the returned DTO and the stored rows, read back through TestDb.Rows. Visit builds the input;
' only its doctor code differs between cases.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPConsultBLL: a doctor's visit to an admitted patient is saved into IPPATIENTCONSULT with the
''' next OPN_KEY, and GetIPConsultation finds today's visit of that doctor for the admission,
''' with the admission's insurance; Update rewrites a visit under its key. A visit without a
''' doctor is refused, and the refusal is written to the error log in the program's folder.
''' </summary>
Public Class IPConsultBLLTests

    ''' <summary>
    ''' The visit date is Date.Now, so a lookup by Date.Today on the same day finds it. CVSlno and
    ''' TRSlno are set to empty strings, not left as Nothing.
    ''' </summary>
    Private Function Visit(ByVal doctor As String) As IPConsultDto
        Return New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = doctor, .VisitDate = Date.Now,
            .IPOthrDiagnosis = "VIRAL FEVER", .IPOthrInvestigation = "CBC", .CVSlno = "", .TRSlno = ""}
    End Function

    ''' <summary>
    ''' Both tables are emptied first, so visit keys and the insurance lookup depend only on the
    ''' rows seeded here. Insurance '15' and hospital '01' are what the later asserts expect to come
    ''' back.
    ''' </summary>
    Private Sub PutAdmission()
        TestDb.Empty("ippatientconsult", "ipadmiss")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ins_slno, ipc_mhcode) VALUES ('IP1', 'P1', 'D001', '15', '01')")
    End Sub

    <Fact>
    Public Sub VisitIsSavedAndFoundForTheDay()
        TestDb.StartPage()
        PutAdmission()
        ' This visit belongs to admission IP0 and holds key 7. The next key must therefore come
        ' out as 7 + 1 = 8, and the lookup for IP1 must not return this row.
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, ipc_mhcode) VALUES (7, 'IP0', 'P0', 'D001', localtimestamp, '01')")

        Dim saved = New IPConsultBLL().Save(Visit("D001"))
        Dim found = New IPConsultBLL().GetIPConsultation("IP1", "P1", "D001", Date.Today)

        Assert.Equal(8L, saved.OpnKey)
        Assert.Equal(8L, found.OpnKey)
        Assert.Equal("P1", found.PatientNo)
        Assert.Equal("VIRAL FEVER", found.IPOthrDiagnosis)
        Assert.Equal("CBC", found.IPOthrInvestigation)
        ' The visit DTO carries no insurance, so "15" can only come from the admission's ins_slno.
        Assert.Equal("15", found.InsuranceNo)
        Assert.Equal(Date.Today, found.VisitDate.Date)
        ' us_code was never set on the DTO, yet the stored row is expected to hold ADMN.
        Dim row = TestDb.Rows("SELECT us_code, ipc_mhcode FROM ippatientconsult WHERE opn_key = 8").Rows(0)
        Assert.Equal("ADMN", row("us_code"))
        Assert.Equal("01", row("ipc_mhcode"))
    End Sub

    <Fact>
    Public Sub VisitWithoutADoctorIsRefused()
        TestDb.StartPage()
        PutAdmission()
        ' The directory is created and any old log deleted, so the text read at the end was
        ' written by this save alone.
        Dim log As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog", "Errorlog.txt")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(log))
        IO.File.Delete(log)

        ' Assert.Throws needs the exact type Exception. The doctor message is expected on the
        ' InnerException, so Save rethrows wrapped.
        Dim refused = Assert.Throws(Of Exception)(Function() New IPConsultBLL().Save(Visit("")))

        Assert.Equal("Cannot Save Consultation. Invalid Doctor Code.", refused.InnerException.Message)
        ' count(*) comes back as a Long, hence 0L. No row may be left by the refused save.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM ippatientconsult").Rows(0)(0))
        Assert.Contains("Cannot Save Consultation. Invalid Doctor Code.", IO.File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub VisitIsUpdatedUnderItsKey()
        TestDb.StartPage()
        PutAdmission()
        ' The ASTHMA row under key 7 acts as a witness: the Update of key 8 must leave it
        ' untouched.
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, diagnosis) VALUES (7, 'IP0', 'P0', 'D001', 'ASTHMA')")
        Dim saved = New IPConsultBLL().Save(Visit("D001"))
        saved.DoctorCode = "D002" : saved.IPOthrDiagnosis = "DENGUE FEVER" : saved.IPOthrInvestigation = "NS1 ANTIGEN"

        Call New IPConsultBLL().Update(saved)

        Dim found = New IPConsultBLL().GetIPConsultation(8L)
        Assert.Equal({"IP1", "P1", "D002", "DENGUE FEVER", "NS1 ANTIGEN"}, {found.VisitSlNo, found.PatientNo, found.DoctorCode, found.IPOthrDiagnosis, found.IPOthrInvestigation})
        Assert.Equal("ASTHMA", TestDb.Rows("SELECT diagnosis FROM ippatientconsult WHERE opn_key = 7").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AdmissionWithoutABedHasItsDetails()
        TestDb.StartPage()
        PutAdmission()
        ' With no bed or room type rows, the admission still has to return exactly one detail row.
        TestDb.Empty("bed", "roomtype")

        Dim details As DataTable = New IPConsultBLL().Get_IPAdmissDetails("IP1")

        Assert.Equal(1, details.Rows.Count)
        Assert.Equal("15", details.Rows(0)("INS_SLNO").ToString())
    End Sub

    <Fact>
    Public Sub ServerTimeIsReadUnderAMonthFirstCulture()
        TestDb.StartPage()
        ' The caller's culture is kept so that Finally can restore it, even when the assert fails.
        ' Without that, later tests on the thread would run under en-US.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Assert.Equal(Date.Today, New IPConsultBLL().GetServerDateTime().Date)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
