' Drives the in-patient cross-visit request flow against the test database. Each test starts a
' page, seeds the doctor and user masters, saves the request built by Request, then checks what
' GetAllVisitByIpNo and CheckCrossVisitAvailable return. The second test saves the same DTO again
' with IsRemoved set, so it relies on the first save having written the serial back into it.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CrossVisitBLL.SaveCrossVisitEntry asks another doctor to see an in-patient (PATCROSSVISIT, pending
''' 'P'); GetAllVisitByIpNo lists the admission's requests and CheckCrossVisitAvailable counts the
''' doctor's pending ones. A removed request is cancelled ('C') and no longer pending.
''' </summary>
Public Class CrossVisitBLLTests

    ''' <summary>
    ''' Empties the request table along with the masters, so counts start from zero; the doctor and
    ''' user rows supply the list's DOCNAME and USERNAME.
    ''' </summary>
    Private Sub PutMasters()
        TestDb.Empty("patcrossvisit", "doctor", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname) VALUES ('ADMN', 'ADMIN', 'ADMINISTRATOR')")
    End Sub

    Private Function Request() As CrossVisitDto
        Return New CrossVisitDto With {.IpNo = "IP001", .Patient_No = "P001", .DoCode = "D002", .Cross_Visit_Date = New Date(2024, 3, 5, 11, 0, 0),
            .Cross_Visit_Code = "CARD", .Cross_Visit_Reason = "CHEST PAIN ON EXERTION", .UserCode = "ADMN"}
    End Function

    <Fact>
    Public Sub RequestIsWrittenPendingAndListed()
        TestDb.StartPage()
        PutMasters()

        Dim asked = Request()
        Assert.True(New CrossVisitBLL().SaveCrossVisitEntry(asked))
        Dim listed As DataTable = New CrossVisitBLL().GetAllVisitByIpNo("IP001")

        ' SaveCrossVisitEntry writes the new serial back into the DTO, so the first request on an
        ' empty table gets "1".
        Assert.Equal("1", asked.Cross_Visit_SlNo)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(1D, listed.Rows(0)("REQNO"))
        Assert.Equal("MEERA NAIR", listed.Rows(0)("DOCNAME"))
        Assert.Equal("05/03/2024", listed.Rows(0)("VISITDATE"))
        Assert.Equal("CHEST PAIN ON EXERTION", listed.Rows(0)("REASON"))
        Assert.Equal("P", listed.Rows(0)("STATUS"))
        Assert.Equal("I", listed.Rows(0)("IPOP"))
        Assert.Equal("ADMINISTRATOR", listed.Rows(0)("USERNAME"))
        ' The hospital code "01" is stored even though Request never sets one.
        Assert.Equal("01", TestDb.Rows("SELECT cvc_mhcode FROM patcrossvisit").Rows(0)(0))
        Assert.Equal(1, New CrossVisitBLL().CheckCrossVisitAvailable("IP001", "D002"))
    End Sub

    <Fact>
    Public Sub RemovedRequestIsCancelledAndNoLongerPending()
        TestDb.StartPage()
        PutMasters()
        Dim asked = Request()
        Assert.True(New CrossVisitBLL().SaveCrossVisitEntry(asked))

        asked.IsRemoved = True
        Assert.True(New CrossVisitBLL().SaveCrossVisitEntry(asked))

        Assert.Equal("C", New CrossVisitBLL().GetAllVisitByIpNo("IP001").Rows(0)("STATUS"))
        ' Saving again updates the existing row instead of adding a second one.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM patcrossvisit").Rows(0)(0))
        Assert.Equal(0, New CrossVisitBLL().CheckCrossVisitAvailable("IP001", "D002"))
    End Sub

End Class
