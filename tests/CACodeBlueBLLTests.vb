' Saves a code blue call with two attendants and reads it back by patient and visit and by serial,
' then saves again with both attendants flagged as removed. Each test empties the call tables
' through PutMasters first, so the year's first call gets counter 000001, the serial Slno
' predicts.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CACodeBlueBLL.SaveCodeBlueCall records a code blue call for a patient's visit
''' (CODEBLUECALLMAST under the year's next serial) with who attended (CODEBLUECALLDETL); the call
''' is found by patient and visit and its attendants by the call's serial. Removing every attendant
''' cancels the call.
''' </summary>
Public Class CACodeBlueBLLTests

    ''' <summary>
    ''' Built as '01', the two-digit year and a six-digit counter; in 2024, 2024 Mod 100 = 24
    ''' formats as '24', giving '0124000001'.
    ''' </summary>
    Private ReadOnly Slno As String = "01" & (Date.Today.Year Mod 100).ToString("00") & "000001"

    Private Sub PutMasters()
        TestDb.Empty("codebluecallmast", "codebluecalldetl", "nurse", "department", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO nurse (nr_slno, nr_name) VALUES ('N7', 'ANCY JOSEPH')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('05', 'CARDIOLOGY')")
    End Sub

    ''' <summary>
    ''' Every attendant is in department '05', attends at 14:mm on the call's day and has an empty
    ''' attendant person.
    ''' </summary>
    Private Function Attendant(ByVal order As Integer, ByVal type As String, ByVal doctor As String, ByVal nurse As String, ByVal minute As Integer) As CACodeBlueDetDto
        Return New CACodeBlueDetDto With {.CBN_ORDER = order, .DP_CODE = "05", .CBC_ATTENDTYPE = type, .CBC_ATTENDDOCODE = doctor, .CBC_ATTENDNRSLNO = nurse,
                                          .CBD_ATTENDTIME = New Date(2024, 6, 5, 14, minute, 0), .CBC_ATTENDPERSON = ""}
    End Function

    Private Sub SaveCall()
        Dim codeBlue As New CACodeBlueDto With {.PT_NO = "P1", .VSC_SLNO = "V1", .DO_CODE = "D001", .CBD_CALLEDDATE = New Date(2024, 6, 5, 14, 10, 0),
                                                .CBC_CALLEDPERSON = "STAFF NURSE", .CBC_CALLEDREASON = "CARDIAC ARREST"}
        ' A doctor attendant ordered 1 at 14:12 and a nurse attendant ordered 2 at 14:13.
        Call New CACodeBlueBLL().SaveCodeBlueCall(codeBlue, New List(Of CACodeBlueDetDto) From {Attendant(1, "D", "D002", "", 12), Attendant(2, "N", "", "N7", 13)})
    End Sub

    <Fact>
    Public Sub CallIsRecordedWithItsAttendantsAndReadBack()
        TestDb.StartPage()
        PutMasters()

        SaveCall()
        Dim calls As DataTable = New CACodeBlueBLL().GetCodeBlueDataByPatientNoandVscSlNo("P1", "V1")
        Dim attendants As DataTable = New CACodeBlueBLL().GetCodeBlueDataByCodeBlueSlNo(Slno)

        Assert.Equal(1, calls.Rows.Count)
        Assert.Equal(Slno, calls.Rows(0)("CBC_SLNO"))
        Assert.Equal("CARDIAC ARREST", calls.Rows(0)("CBC_CALLEDREASON"))
        Assert.Equal(New Date(2024, 6, 5, 14, 10, 0), calls.Rows(0)("CBD_CALLEDDATE"))
        ' No user code is set on the DTO, yet the saved call is expected to carry ADMN.
        Assert.Equal("ADMN", calls.Rows(0)("US_CODE"))
        ' The nurse's row has no doctor, so its doctorName may be DBNull and is read as an empty
        ' string.
        Assert.Equal({"MEERA NAIR", ""}, attendants.Rows.Cast(Of DataRow).Select(Function(r) If(TypeOf r("doctorName") Is DBNull, "", CStr(r("doctorName")))).ToArray())
        Assert.Equal("ANCY JOSEPH", attendants.Rows(1)("NurseName"))
        Assert.Equal("CARDIOLOGY", attendants.Rows(0)("department"))
        ' The 14:12 attendance time is returned as text on a 12-hour clock.
        Assert.Equal("02:12 PM", attendants.Rows(0)("AttendTime"))
    End Sub

    <Fact>
    Public Sub RemovingEveryAttendantCancelsTheCall()
        TestDb.StartPage()
        PutMasters()
        SaveCall()
        ' Each removal names the saved call's serial and an order; IsSaved with IsRemoved marks an
        ' attendant already stored that is to be dropped.
        Dim removed As New List(Of CACodeBlueDetDto)
        For Each order In {1, 2}
            Dim gone = Attendant(order, "D", "", "", 12)
            gone.CBC_SLNO = Slno
            gone.IsSaved = True
            gone.IsRemoved = True
            gone.CBC_CANCELUSCODE = "ADMN"
            removed.Add(gone)
        Next

        ' The master carries only the serial and IsSaved, with no patient or visit fields.
        Assert.True(New CACodeBlueBLL().SaveCodeBlueCall(New CACodeBlueDto With {.CBC_SLNO = Slno, .IsSaved = True}, removed))

        Assert.Equal("Y", TestDb.Rows("SELECT cbc_cancel FROM codebluecallmast WHERE cbc_slno = $1", Slno).Rows(0)(0))
        ' The cancelled call is no longer found by patient and visit, nor its attendants by
        ' serial.
        Assert.Equal(0, New CACodeBlueBLL().GetCodeBlueDataByPatientNoandVscSlNo("P1", "V1").Rows.Count)
        Assert.Equal(0, New CACodeBlueBLL().GetCodeBlueDataByCodeBlueSlNo(Slno).Rows.Count)
    End Sub

End Class
