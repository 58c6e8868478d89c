' Xunit facts for NurseCallLogBLL, each run against tables it empties and seeds itself after
' TestDb.StartPage. The call-log fact saves one call through the class and reads it back through
' the listing and the purpose lookup in the same fact. That ties numbering, filtering by day and
' type, upper-casing and the user join together. The handover fact seeds the hospital-and-year
' serial prefix and the nurse links from user to nurse. It then saves a handover and lists it by
' serial and by date.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NurseCallLogBLL: the nurse logs a call (SaveNSCallLog into EMERGENCYCALLDET, numbered after the
''' last, with the session's user) and sees today's calls of a type with who logged them
''' (GetNurseCallLog); the purposes typed before come back as suggestions (GetCallLogPurpose). A
''' duty handover is numbered and written with its patients (SaveNursingHandover) and listed
''' (GetHandOverDetails).
''' </summary>
Public Class NurseCallLogBLLTests

    <Fact>
    Public Sub LoggedCallIsListedAmongTodaysCalls()
        TestDb.StartPage()
        TestDb.Empty("emergencycalldet", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' Number 4 is today's call of type 'N'. Number 5 is yesterday's and number 6 is of type
        ' 'E', so the new call is numbered 7, one past the highest of all types and days. Today's
        ' 'N' list holds only 4 and 7.
        TestDb.Exec("INSERT INTO emergencycalldet (ecn_no, ecd_date, ecd_calltime, ecc_type, ecc_callpurpose, ecc_uscode) VALUES " &
                    "(4, $1, $1, 'N', 'BP CHECK', 'ADMN'), (5, $2, $2, 'N', 'OLD CALL', 'ADMN'), (6, $1, $1, 'E', 'CODE BLUE', 'ADMN')", Date.Today, Date.Today.AddDays(-1))
        Dim calledAt = Date.Today.AddHours(14).AddMinutes(35)
        ' The purpose is given in lower case and is stored in upper case.
        Dim callLog As New NurseCallLogDto With {
            .CallDate = Date.Today, .CallTime = calledAt, .CallType = "N", .Calledperson = "DR ANIL", .Purpose = "bed sore dressing", .Remarks = "WILL COME AT 4",
            .RoutedTo = "D001", .RoutedType = "D", .DpCode = "01"}

        Assert.True(New NurseCallLogBLL().SaveNSCallLog(callLog))

        Dim today As DataTable = New NurseCallLogBLL().GetNurseCallLog("N")
        Assert.Equal({4D, 7D}, today.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ECN_NO"))).ToArray())
        Assert.Equal("BED SORE DRESSING", today.Rows(1)("ECC_CALLPURPOSE"))
        Assert.Equal(calledAt, today.Rows(1)("ECD_CALLTIME"))
        Assert.Equal("DR ANIL", today.Rows(1)("ECC_CALLEDPERSON"))
        ' The name comes from USERS through ecc_uscode. The saved call's user is not set on the
        ' DTO.
        Assert.Equal("ADMIN", today.Rows(1)("USC_NAME"))
        ' "b" matches the purposes that start with B in any case, in alphabetical order. "CODE
        ' BLUE" contains a B but does not start with one, so it is left out.
        Assert.Equal({"BED SORE DRESSING", "BP CHECK"}, New NurseCallLogBLL().GetCallLogPurpose("b").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub HandoverIsNumberedAndItsPatientsListed()
        TestDb.StartPage()
        TestDb.Empty("nursedutyhandovermast", "nursedutyhandoverdetl", "nurse", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_nursecode) VALUES ('ADMN', 'ADMIN', 'N1'), ('NR2', 'SINI', 'N2')")
        TestDb.Exec("INSERT INTO nurse (nr_slno, nr_name) VALUES ('N1', 'ANITHA'), ('N2', 'SINI')")
        ' The prefix is hospital "01" and the two-digit current year, for example "0125" in 2025.
        ' The serial adds a six-digit counter.
        Dim prefix = "01" & (Date.Today.Year Mod 100).ToString("00")
        TestDb.Exec("INSERT INTO nursedutyhandovermast (ndc_slno, ndc_nurseuscode, mh_code) VALUES ($1, 'NR2', '01')", prefix & "000002")
        ' The duty date is in 2024, yet the serial takes the current year's prefix. The serial's
        ' year therefore follows today, not the duty date.
        Dim handover As New NursingHandover With {.Tonursecode = "NR2", .dutydate = New Date(2024, 6, 3, 20, 0, 0), .remarks = "NIGHT SHIFT"}
        Dim patients As New List(Of NursingHandoverPntDtls) From {
            New NursingHandoverPntDtls With {.PtNO = "P0001", .nsCode = "NS1"}, New NursingHandoverPntDtls With {.PtNO = "P0002", .nsCode = "NS1"}}

        Assert.True(New NurseCallLogBLL().SaveNursingHandover(handover, patients, New List(Of NursingHandoverPntDtls)))

        ' The seeded serial ends 000002, so the save writes the next one, 000003, back onto the
        ' DTO.
        Assert.Equal(prefix & "000003", handover.SlNo)
        ' The from-nurse is the nurse that user ADMN links to (N1), and the to-nurse is the one
        ' NR2 links to (N2).
        Dim listed As DataTable = New NurseCallLogBLL().GetHandOverDetails("ADMN", New Date(2024, 6, 3), handover.SlNo)
        ' The patients are sorted before comparing, so the check does not rely on row order.
        Assert.Equal({"P0001", "P0002"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).OrderBy(Function(p) p).ToArray())
        Assert.Equal("ANITHA", listed.Rows(0)("FROMNURSE"))
        Assert.Equal("SINI", listed.Rows(0)("TONURSE"))
        Assert.Equal("NIGHT SHIFT", listed.Rows(0)("NDC_REMARKS"))
        ' The duty date comes back as dd/MM/yyyy text.
        Assert.Equal("03/06/2024", listed.Rows(0)("NDD_DUTYDATE"))
        ' Without a serial, the rows for that user and date are listed: the two patient rows of
        ' the new handover. The seeded handover has no date and is not counted.
        Assert.Equal(2, New NurseCallLogBLL().GetHandOverDetails("ADMN", New Date(2024, 6, 3)).Rows.Count)
    End Sub

End Class
