Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NurseCallLogBLL: the nurse logs a call (SaveNSCallLog into EMERGENCYCALLDET, numbered after the
''' last, with the session's user) and sees today's calls of a type with who logged them
''' (GetNurseCallLog); the purposes typed before come back as suggestions (GetCallLogPurpose).
''' </summary>
Public Class NurseCallLogBLLTests

    <Fact>
    Public Sub LoggedCallIsListedAmongTodaysCalls()
        TestDb.StartPage()
        TestDb.Empty("emergencycalldet", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO emergencycalldet (ecn_no, ecd_date, ecd_calltime, ecc_type, ecc_callpurpose, ecc_uscode) VALUES " &
                    "(4, $1, $1, 'N', 'BP CHECK', 'ADMN'), (5, $2, $2, 'N', 'OLD CALL', 'ADMN'), (6, $1, $1, 'E', 'CODE BLUE', 'ADMN')", Date.Today, Date.Today.AddDays(-1))
        Dim calledAt = Date.Today.AddHours(14).AddMinutes(35)
        Dim callLog As New NurseCallLogDto With {
            .CallDate = calledAt, .CallType = "N", .Calledperson = "DR ANIL", .Purpose = "bed sore dressing", .Remarks = "WILL COME AT 4",
            .RoutedTo = "D001", .RoutedType = "D", .DpCode = "01"}

        Assert.True(New NurseCallLogBLL().SaveNSCallLog(callLog))

        Dim today As DataTable = New NurseCallLogBLL().GetNurseCallLog("N")
        Assert.Equal({4D, 7D}, today.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ECN_NO"))).ToArray())
        Assert.Equal("BED SORE DRESSING", today.Rows(1)("ECC_CALLPURPOSE"))
        Assert.Equal(calledAt, today.Rows(1)("ECD_CALLTIME"))
        Assert.Equal("DR ANIL", today.Rows(1)("ECC_CALLEDPERSON"))
        Assert.Equal("ADMIN", today.Rows(1)("USC_NAME"))
        Assert.Equal({"BED SORE DRESSING", "BP CHECK"}, New NurseCallLogBLL().GetCallLogPurpose("b").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
