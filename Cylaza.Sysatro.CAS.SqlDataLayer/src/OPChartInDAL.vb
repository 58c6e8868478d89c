' Reads and writes outpatient chart records through OLE DB using positional "?" parameters. Each
' method opens its own connection from AppSettings and disposes the command and connection in
' Finally. On any exception a method logs the method name and request URL through SaveTextToFile
' and returns Nothing, or False for the save. SaveChartIssue finds a CHARTOUT row by the same
' columns that GetChartoutDetails returns, including the CHDOUT text. All methods read
' HttpContext.Current while logging and GetDate also reads the session, so they need a live web
' request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Data
Imports System.Web

Public Class OPChartInDAL

    ''' <summary>
    ''' Looks up opd_wdate for the MH_CODE held in Session "HoCode". With no row, ExecuteScalar
    ''' gives Nothing and CStr passes it through. A DBNull value makes CStr throw, which is logged,
    ''' and the method returns Nothing.
    ''' </summary>
    Function GetDate() As String
        Dim appset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim cmd As New OleDbCommand()
        Dim Connection As New OleDbConnection()
        Dim qryStr As String = ""
        Dim _result As String = ""
        Try
            Connection.ConnectionString = appset.GetConnectionString()
            Connection.Open()
            cmd.Connection = Connection
            qryStr = " select  opd_wdate  from VW_OPPARAM where MH_CODE=?"
            ' If the session has no "HoCode", Convert.ToString turns Nothing into an empty string,
            ' and that empty string is what gets bound.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            cmd.CommandText = qryStr
            _result = CStr(cmd.ExecuteScalar)
            Return _result
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                          MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                          ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scalar result of the database function VALD_PTNO for one patient number. A
    ''' Nothing ptno is sent as an empty string.
    ''' </summary>
    Function GetPtName(ByVal ptno As String) As String
        Dim appset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim cmd As New OleDbCommand()
        Dim Connection As New OleDbConnection()
        Dim qryStr As String = ""
        Dim _result As String = ""
        Try
            Connection.ConnectionString = appset.GetConnectionString()
            Connection.Open()
            cmd.Connection = Connection
            qryStr = "Select VALD_PTNO(?) from dual"
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.CommandText = qryStr
            ' CStr throws on a DBNull result, so a null from the function ends in the Catch block
            ' and the method returns Nothing.
            _result = CStr(cmd.ExecuteScalar)
            Return _result
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                          MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                          ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the scalar result of CHK_IPNO_DUPL for a patient number and a hospital code.
    ''' </summary>
    Function CheckPtno(ByVal ptno As String, ByVal hocode As String) As String
        Dim appset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim cmd As New OleDbCommand()
        Dim Connection As New OleDbConnection()
        Dim qryStr As String = ""
        Dim _result As String = ""
        Try
            Connection.ConnectionString = appset.GetConnectionString()
            Connection.Open()
            cmd.Connection = Connection
            qryStr = "Select CHK_IPNO_DUPL(?,?) from dual"
            ' OLE DB binds "?" markers by position, so ptno must be added before hocode to match
            ' the function's argument order.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(hocode, ""))
            cmd.CommandText = qryStr
            ' Convert.ToString maps both Nothing and DBNull to an empty string, so a null result
            ' here comes back as "" instead of raising an error as CStr does in the methods above.
            _result = Convert.ToString(cmd.ExecuteScalar)
            Return _result
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                          MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                          ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the CHARTOUT rows for one patient and hospital code whose CHD_IN is still null.
    ''' These are the charts issued and not yet returned.
    ''' </summary>
    Function GetChartoutDetails(ByVal ptno As String, ByVal hocode As String) As DataTable
        Dim appset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim cmd As New OleDbCommand()
        Dim Connection As New OleDbConnection()
        Dim qryStr As String = ""
        Dim dt_ChartOut As New DataTable
        Try
            Connection.ConnectionString = appset.GetConnectionString()
            Connection.Open()
            cmd.Connection = Connection

            ' CHD_OUT is selected twice: once as the raw date and once as CHDOUT text in the
            ' 'dd/mm/yyyy hh12:mi:ss AM' mask. SaveChartIssue parses that text back with the same
            ' mask to match the row.
            qryStr = " SELECT  CHARTOUT.CHD_OUT,to_char(CHARTOUT.CHD_OUT,'dd/mm/yyyy hh12:mi:ss AM')CHDOUT,CHARTOUT.VSC_SLNO,CHARTOUT.CHC_TYPE,CHARTOUT.PT_NO, CHARTOUT.CHD_IN,CHARTOUT.CHC_SLNO,CHARTOUT.US_CODE,    "
            qryStr += "   CHARTOUT.DO_CODE  ,CHARTOUT.CHC_MHCODE "
            qryStr += "    FROM CHARTOUT   "
            qryStr += "   WHERE ( CHARTOUT.PT_NO = ? ) AND  ( chartout.chd_in is null ) and  ( CHARTOUT.CHC_MHCODE = ? )    "
            ' These parameters are added in the order of the markers in the WHERE clause: PT_NO
            ' first, then CHC_MHCODE.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(hocode, ""))

            cmd.CommandText = qryStr
            ' Load reads the whole result into the table. With no matching rows the table still
            ' gets its columns and simply has zero rows.
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt_ChartOut.Load(reader)
            End Using
            Return dt_ChartOut
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                          MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                          ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds a CHARTIN return row and closes the matching CHARTOUT issue in one transaction;
    ''' either both changes are kept or neither is. Returns False after logging any error,
    ''' and returns False, keeping neither change, when no open issue matches.
    ''' </summary>
    Public Function SaveChartIssue(ByVal OPChartInDto As OPChartInDto) As Boolean
        ' Both statements below share this one command and connection, so both run inside the same
        ' transaction.
        Dim appset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim cmd As New OleDbCommand()
        Dim Connection As New OleDbConnection()
        Dim tran As OleDb.OleDbTransaction = Nothing
        Dim count As Integer = 0
        Dim qryStr As String = ""
        Dim _result As String = ""

        Try
            Connection.ConnectionString = appset.GetConnectionString()
            Connection.Open()
            cmd.Connection = Connection
            ' The transaction has to be set on the command before it executes. OLE DB refuses to
            ' run a command without it while the connection has a local transaction open.
            tran = Connection.BeginTransaction
            cmd.Transaction = tran

            With OPChartInDto
                qryStr = " INSERT INTO ""CHARTIN"" ( ""CHD_DATE"", ""CHC_SLNO"", ""PT_NO"", ""US_CODE"", ""CHC_MHCODE"" ) " & _
                          "VALUES (to_date(?,'dd/mm/yyyy hh12:mi:ss AM'), ?, ?, ?, ? ) "
                ' The five values are added in the order of the INSERT column list: date,
                ' CHC_SLNO, PT_NO, US_CODE, CHC_MHCODE. CHDDATE must be text in the mask used by
                ' to_date.
                cmd.Parameters.AddWithValue("?", If(.CHDDATE, ""))
                cmd.Parameters.AddWithValue("?", If(.CHCSLNO, ""))
                cmd.Parameters.AddWithValue("?", If(.PTNO, ""))
                cmd.Parameters.AddWithValue("?", If(.USCODE, ""))
                cmd.Parameters.AddWithValue("?", If(.CHCMHCODE, ""))
                cmd.CommandText = qryStr
                count = cmd.ExecuteNonQuery()
                ' The CHARTOUT update runs only when the insert reports exactly one row. For any
                ' other count, control goes straight to Commit.
                If count = 1 Then
                    ' Closes only an issue that is still open: CHD_IN, CHC_SLNO and US_CODE
                    ' must all be null, so calling again for the same chart changes no row
                    ' and returns False, keeping neither change.
                    ' The CHD_OUT value has to be in the same 'dd/mm/yyyy hh12:mi:ss AM' text
                    ' that GetChartoutDetails returns as CHDOUT.
                    qryStr = " UPDATE ""CHARTOUT"" SET ""CHD_IN"" = to_date(?,'dd/mm/yyyy hh12:mi:ss AM'), ""CHC_SLNO"" = ?, ""US_CODE"" = ?  "
                    qryStr += "WHERE ""CHD_OUT"" = to_date(?,'dd/mm/yyyy hh12:mi:ss AM') AND ""VSC_SLNO"" = ? AND ""CHC_TYPE"" = ? AND "
                    qryStr += " ""PT_NO"" = ? AND ""CHD_IN"" IS NULL AND ""CHC_SLNO"" IS NULL AND ""US_CODE"" IS NULL AND ""DO_CODE"" = ? AND ""CHC_MHCODE"" = ? "
                    ' The command is reused, so the five INSERT parameters must be cleared first.
                    ' Otherwise they would sit at the front of the list and shift every positional
                    ' binding.
                    cmd.Parameters.Clear()
                    ' There are nine values in marker order: the three SET values (CHD_IN,
                    ' CHC_SLNO, US_CODE), then the six WHERE values (CHD_OUT, VSC_SLNO, CHC_TYPE,
                    ' PT_NO, DO_CODE, CHC_MHCODE).
                    cmd.Parameters.AddWithValue("?", If(.CHDDATE, ""))
                    cmd.Parameters.AddWithValue("?", If(.CHCSLNO, ""))
                    cmd.Parameters.AddWithValue("?", If(.USCODE, ""))
                    cmd.Parameters.AddWithValue("?", If(.CHDOUT, ""))
                    cmd.Parameters.AddWithValue("?", If(.VSCSLNO, ""))
                    cmd.Parameters.AddWithValue("?", If(.CHCTYPE, ""))
                    cmd.Parameters.AddWithValue("?", If(.PTNO, ""))
                    cmd.Parameters.AddWithValue("?", If(.DOCODE, ""))
                    cmd.Parameters.AddWithValue("?", If(.CHCMHCODE, ""))
                    cmd.CommandText = qryStr
                    If cmd.ExecuteNonQuery() = 0 Then
                        ' Rolling back here also undoes the CHARTIN insert, which has already run.
                        tran.Rollback()
                        Return False
                    End If
                End If
            End With
            ' Commit makes the insert and the update permanent together. Closing the connection
            ' afterwards is followed by Dispose in Finally.
            tran.Commit()
            Connection.Close()
            Return True
        Catch ex As Exception
            ' tran stays Nothing if the exception happened while opening the connection or before
            ' BeginTransaction returned. In that case there is nothing to roll back.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                          MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                          ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The Finally block runs on every path, including the early Return False after a
            ' rollback, so the command and connection are always released.
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function


End Class
