' Checks one verbal order from save to approval. The order is saved, then read twice as the called
' doctor D002 sees it: once as the pending list and once as the pending count. ApproveVerbalOrder
' runs next, and both reads are repeated afterwards to show that approval removes the order. All
' calls share one IPVerbalOrderBLL, and the first reads must come before the approval for their
' assertions to hold.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPVerbalOrderBLL: a nurse records a doctor's telephone order for an admitted patient
''' (IPVERBALORDER, next VON_SLNO, verified by a second nurse); the called doctor sees it among his
''' unapproved orders (Load_VerbalOrder, Get_VerbalOrderCount) until he approves it.
''' </summary>
Public Class IPVerbalOrderBLLTests

    <Fact>
    Public Sub OrderIsPendingForTheDoctorUntilApproved()
        TestDb.StartPage()
        TestDb.Empty("ipverbalorder", "doctor", "users", "ipadmiss")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('N01', 'SISTER ANNIE'), ('N02', 'SISTER ROSE')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'M', 45)")
        ' 22.25 hours puts the call at 22:15 today, and the listing must give back that same date
        ' and time.
        Dim called = Date.Today.AddHours(22.25)
        Dim order As New IPVerbalOrderDto With {.IP_NO = "IP1", .VOC_ADMDOCODE = "D001", .VOC_CALLDOCODE = "D002", .VOC_CALLUSCODE = "N01", .VOD_CALLDATE = called,
            .VOC_VERIFYINSTR = "Y", .VOC_INSTRCTIONS = "INJ PARACETAMOL 1G IV STAT", .VOC_PRESCEXIST = "Y", .VOC_INVGSTEXIST = "N", .UserCode = "N01",
            .MultiHospitalCode = "01", .dblVerifChk = True, .dblVerifUser = "N02 "}
        Dim orders As New IPVerbalOrderBLL

        Dim orderNo = orders.SaveVerbalOrder(order)
        Dim pending As DataTable = orders.Load_VerbalOrder("D002")
        Dim pendingCount = orders.Get_VerbalOrderCount("D002")
        ' SaveVerbalOrder answers with the new number as text, "1" on an emptied table, so it is
        ' turned into a Long for the approval.
        Dim approved = orders.ApproveVerbalOrder(CLng(orderNo), "OK")

        Assert.Equal("1", orderNo)
        Assert.Equal(1, pending.Rows.Count)
        Assert.Equal("INJ PARACETAMOL 1G IV STAT", pending.Rows(0)("VOC_INSTRCTIONS"))
        Assert.Equal(called, pending.Rows(0)("VOD_CALLDATE"))
        Assert.Equal("MEERA NAIR", pending.Rows(0)("CALLEDDOCTOR"))
        Assert.Equal("SISTER ANNIE", pending.Rows(0)("CALLEDNURSE"))
        ' The double-verifying user is passed as N02 with a trailing space, yet the listing is
        ' expected to show that user's name.
        Assert.Equal("SISTER ROSE", pending.Rows(0)("DblVerifUserName"))
        ' The age comes out of ptn_yearage 45 as 45, a Y and a trailing space.
        Assert.Equal("45Y ", pending.Rows(0)("PtAge"))
        Assert.Equal(1L, pendingCount)
        Assert.Equal(1L, approved)
        Assert.Equal(0, orders.Load_VerbalOrder("D002").Rows.Count)
        Assert.Equal(0L, orders.Get_VerbalOrderCount("D002"))
        Assert.Equal("OK", TestDb.Rows("SELECT voc_apprremarks FROM ipverbalorder").Rows(0)(0))
    End Sub

End Class
