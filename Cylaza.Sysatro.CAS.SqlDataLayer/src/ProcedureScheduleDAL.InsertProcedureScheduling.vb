' Writes nursing-procedure schedules into three tables, using one command and one transaction for
' every statement. Each entry gets a start date and a user code, a serial if it has none, then its
' master row, its frequency-time rows and its pending rows. Parameters are cleared before each
' statement. Nothing is kept unless every entry succeeds.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class ProcedureScheduleDAL

    ''' <summary>
    ''' Schedules nursing procedures for in-patients, in one transaction. Per entry: a
    ''' PATNURSCHMAST row (PNC_SLNO taken as the next number when empty), one PATNURSCHDETL row per
    ''' frequency time, and one pending PATNURPROGIVEN row (PNC_GIVEN 'N') per day of PNN_DAYS and
    ''' frequency time, starting on ScheduleDate (else PND_DATE, else today); the rows the Get
    ''' methods, StopProcedures, DeleteProcedures and MarkProcedureToPatient work on. False after
    ''' rollback and logging on failure.
    ''' </summary>
    Public Function InsertProcedureScheduling(ByVal _ListProcedure As List(Of ProcedureScheduleDto)) As Boolean
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim InsertTransaction As OleDbTransaction = Nothing
        Dim ApplicationSettings = New AppSettings
        Dim query As String
        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            InsertTransaction = Connection.BeginTransaction()
            MyCommand.Transaction = InsertTransaction

            For Each _Procedure As ProcedureScheduleDto In _ListProcedure
                ' Time of day is dropped. With no ScheduleDate and PND_DATE at 5 March 14:20,
                ' startDate is 5 March 00:00, so pending rows take their times only from FreqTime.
                Dim startDate As Date = If(_Procedure.ScheduleDate <> Date.MinValue, _Procedure.ScheduleDate.Date, If(_Procedure.PND_DATE <> Date.MinValue, _Procedure.PND_DATE.Date, Date.Today))
                ' An empty US_CODE reads the session, so this needs a current request with session
                ' state. Without one the lookup throws and the whole batch rolls back.
                Dim userCode As String = If(String.IsNullOrEmpty(_Procedure.US_CODE), Convert.ToString(HttpContext.Current.Session("UserCode")), _Procedure.US_CODE)
                If String.IsNullOrEmpty(_Procedure.PNC_SLNO) Then
                    MyCommand.Parameters.Clear()
                    ' TO_NUMBER compares serials as numbers. With "9" and "10" stored, the result
                    ' is 11, where a text maximum would give "9". A non-numeric stored serial
                    ' makes this query fail.
                    MyCommand.CommandText = "SELECT NVL(MAX(TO_NUMBER(PNC_SLNO)),0)+1 FROM PATNURSCHMAST"
                    ' The serial is written back into the DTO, so the detail and pending inserts
                    ' below use it and the caller can read it.
                    _Procedure.PNC_SLNO = Convert.ToString(MyCommand.ExecuteScalar())
                End If

                query = "INSERT INTO PATNURSCHMAST (IP_NO,PNC_SLNO,PD_CODE,FM_CODE,PNN_DAYS,PNN_GIVEDAYS,PND_DATE,PNC_COMPLETED,PR_SLNO,DO_CODE,US_CODE,OU_CODE,MH_CODE,PND_EDITDATE)"
                query = query & " VALUES (?,?,?,?,?,?,?,'N',?,?,?,?,?,SYSDATE)"
                MyCommand.CommandText = query
                ' OLE DB binds "?" markers by position, so the Add calls must follow the column
                ' order above.
                MyCommand.Parameters.Clear()
                AddTextParameter(MyCommand, _Procedure.IP_NO)
                AddTextParameter(MyCommand, _Procedure.PNC_SLNO)
                AddTextParameter(MyCommand, _Procedure.PD_CODE)
                AddTextParameter(MyCommand, _Procedure.FM_CODE)
                ' Val reads only leading digits, so "3 days" stores 3, and text with no leading
                ' digits stores 0.
                MyCommand.Parameters.AddWithValue("?", Val(_Procedure.PNN_DAYS))
                MyCommand.Parameters.AddWithValue("?", Val(_Procedure.PNN_GIVEDAYS))
                MyCommand.Parameters.AddWithValue("?", startDate)
                AddTextParameter(MyCommand, _Procedure.PR_SLNO)
                AddTextParameter(MyCommand, _Procedure.DO_CODE)
                AddTextParameter(MyCommand, userCode)
                AddTextParameter(MyCommand, _Procedure.OU_CODE)
                AddTextParameter(MyCommand, If(String.IsNullOrEmpty(_Procedure.MH_CODE), Convert.ToString(HttpContext.Current.Session("HoCode")), _Procedure.MH_CODE))
                MyCommand.ExecuteNonQuery()

                ' An empty FreqTime adds no detail rows and no pending rows, leaving only the
                ' master row.
                For Each freqTime As DateTime In _Procedure.FreqTime
                    MyCommand.Parameters.Clear()
                    MyCommand.CommandText = "INSERT INTO PATNURSCHDETL (IP_NO,PNC_SLNO,FM_CODE,FMN_TIME,US_CODE,PND_EDITDATE) VALUES (?,?,?,?,?,SYSDATE)"
                    AddTextParameter(MyCommand, _Procedure.IP_NO)
                    AddTextParameter(MyCommand, _Procedure.PNC_SLNO)
                    AddTextParameter(MyCommand, _Procedure.FM_CODE)
                    MyCommand.Parameters.AddWithValue("?", freqTime)
                    AddTextParameter(MyCommand, userCode)
                    MyCommand.ExecuteNonQuery()
                Next

                ' With PNN_DAYS 3 and times 08:00 and 20:00, nDay runs 0 to 2, giving six pending
                ' rows. Zero or negative days add none.
                For nDay As Integer = 0 To CInt(Val(_Procedure.PNN_DAYS)) - 1
                    For Each freqTime As DateTime In _Procedure.FreqTime
                        MyCommand.Parameters.Clear()
                        MyCommand.CommandText = "INSERT INTO PATNURPROGIVEN (IP_NO,PNC_SLNO,PD_CODE,PND_DATE,PNC_GIVEN,US_CODE) VALUES (?,?,?,?,'N',?)"
                        AddTextParameter(MyCommand, _Procedure.IP_NO)
                        AddTextParameter(MyCommand, _Procedure.PNC_SLNO)
                        AddTextParameter(MyCommand, _Procedure.PD_CODE)
                        ' Midnight of each day plus the frequency time. From 5 March, nDay 1 with
                        ' 20:00 gives 6 March 20:00.
                        MyCommand.Parameters.AddWithValue("?", startDate.AddDays(nDay).Add(freqTime.TimeOfDay))
                        AddTextParameter(MyCommand, userCode)
                        MyCommand.ExecuteNonQuery()
                    Next
                Next
            Next
            ' A failure in any later entry also undoes the rows already written for earlier
            ' entries.
            InsertTransaction.Commit()
            Return True
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is still Nothing when the failure happens before BeginTransaction,
            ' for example while opening the connection.
            If InsertTransaction IsNot Nothing Then InsertTransaction.Rollback()
            Return False
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function
End Class
