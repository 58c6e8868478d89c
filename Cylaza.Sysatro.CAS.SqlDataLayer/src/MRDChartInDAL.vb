' Supplies the data access behind checking medical-record charts back in. It reads the current
' request's session, looks up open chart-out rows and active racks, and records check-ins across
' the CHARTIN, CHARTOUT, CHARTMOVEMENT and PATIENT tables. Every method builds its own OleDb
' connection from AppSettings and binds positional "?" parameters, so values must be added in the
' order their placeholders appear. On any exception a method logs through SaveTextToFile and
' returns Nothing or False rather than throwing. SaveChartIssue drives the write path: it calls
' CheckChartIn for each chart, which in turn calls GetSLNO, and each of these uses a separate
' connection, so their writes commit apart from SaveChartIssue's transaction.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.DBNull
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient

Public Class MRDChartInDAL
    ''' <summary>
    ''' Returns the working date for the session's hospital code as text. It returns Nothing when no
    ''' row matches or the query fails.
    ''' </summary>
    Public Function GetDate() As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim objReader As OleDbDataReader
        Dim strSQL As String = ""
        Dim RtnStr As String = ""
        Dim strfinal As String
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSQL = " select  opd_wdate  from VW_OPPARAM where MH_CODE=?"
            cmd.CommandText = strSQL
            ' OleDb ignores parameter names and binds by position, so "?" here is just a label.
            ' Appending "" turns a missing session value into an empty string instead of Nothing.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            RtnStr = cmd.ExecuteScalar()
            strfinal = RtnStr
            Return strfinal
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns whatever the database function VALD_PTNO gives for the patient number. Appending ""
    ''' to the scalar makes a query that yields no value come back as an empty string, while a
    ''' failure returns Nothing.
    ''' </summary>
    Public Function GetPtName(ByVal ptno As String) As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim objReader As OleDbDataReader
        Dim strSQL As String = ""
        Dim RtnStr As String = ""
        Dim strfinal As String
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSQL = "Select VALD_PTNO(?) from dual"
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("?", ptno & "")
            RtnStr = cmd.ExecuteScalar() & ""
            strfinal = RtnStr
            Return strfinal
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the text result of CHK_IPNO_DUPL for the patient number and hospital code.
    ''' Convert.ToString maps a null or DBNull result to an empty string, while an exception returns
    ''' Nothing.
    ''' </summary>
    Public Function CheckPtno(ByVal ptno As String, ByVal hocode As String) As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim objReader As OleDbDataReader
        Dim strSQL As String = ""
        Dim RtnStr As String = ""
        Dim strfinal As String
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSQL = "Select CHK_IPNO_DUPL(?,?) from dual"
            cmd.CommandText = strSQL
            ' These two parameters are bound in order to the function's first and second
            ' arguments, so swapping these lines swaps the arguments.
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", hocode & "")
            RtnStr = Convert.ToString(cmd.ExecuteScalar())
            strfinal = RtnStr
            Return strfinal
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the patient's chart-out rows that have no check-in time yet for the given hospital
    ''' code. The caller gets an empty table when none are open and Nothing on failure.
    ''' </summary>
    Public Function GetChartoutDetails(ByVal ptno As String, ByVal hocode As String) As DataTable
        Dim appsettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""
        Dim dtrs As OleDbDataReader
        Dim dt As New DataTable
        Try
            con.ConnectionString = appsettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' CHDOUT is a text copy of CHD_OUT in 12-hour form with AM/PM. The raw CHD_OUT column
            ' is also returned, so callers can still use the exact timestamp.
            strSql = " SELECT  CHARTOUT.CHD_OUT,to_char(CHARTOUT.CHD_OUT,'dd/mm/yyyy hh12:mi:ss AM')CHDOUT,CHARTOUT.VSC_SLNO,CHARTOUT.CHC_TYPE,CHARTOUT.PT_NO, CHARTOUT.CHD_IN,CHARTOUT.CHC_SLNO,CHARTOUT.US_CODE,    "
            strSql += "   CHARTOUT.DO_CODE  ,CHARTOUT.CHC_MHCODE,CHARTOUT.CMC_CHECKINSLNO "
            strSql += "    FROM CHARTOUT   "
            strSql = strSql + "   WHERE ( CHARTOUT.PT_NO = ? ) AND  ( chartout.chd_in is null ) and  ( CHARTOUT.CHC_MHCODE = ? )    "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", hocode & "")
            ' Using closes the reader once DataTable.Load has consumed it, before the Finally
            ' block disposes the command and connection.
            dtrs = cmd.ExecuteReader
            Using dtrs
                dt.Load(dtrs)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks in a batch of charts inside one transaction and returns True only if every statement
    ''' succeeds. For each DTO it may insert a CHARTIN row, then stamps the matching open CHARTOUT
    ''' row with a shared check-in time and a running serial. Afterwards it may set the patient's
    ''' rack.
    ''' </summary>
    Public Function SaveChartIssue(ByVal OPChartInDto As List(Of MRDChartInDto)) As Boolean
        Dim appsettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim con1 As New OleDbConnection
        Dim creads As Integer = 0
        Dim sel As String = ""
        Dim running As Integer = 1
        Dim sal1 As String = ""
        Dim pchkinslno As String = ""
        Dim rack As String = ""
        Dim ptno1 As String = ""
        Dim trans As OleDbTransaction
        Dim cdt As Date
        Try
            con1.ConnectionString = appsettings.GetConnectionString()
            con1.Open()
            cmd.Connection = con1
            ' MAX over an aggregate always yields one row, so the reader loop sets running once.
            ' If today has no CHARTIN rows, NVL gives 1 and running starts at 2. If today's
            ' highest is 7, it starts at 8.
            sel = "select NVL(max(chc_slno),1) chcslno from chartin where chd_date >=trunc(sysdate)"
            cmd.CommandText = sel
            Using r As OleDbDataReader = cmd.ExecuteReader
                While r.Read
                    running = r(0) + 1
                End While
            End Using
            ' The serial read above runs before the transaction begins. The transaction covers
            ' only the inserts and updates below.
            trans = con1.BeginTransaction
            cmd.Transaction = trans
            ' Captured once, so every chart in this batch gets the same CHD_IN timestamp.
            cdt = System.DateTime.Now
            For Each dto As MRDChartInDto In OPChartInDto
                Dim rdto As MRDChartInDto

                rack = dto.Rack
                ptno1 = dto.PTNO
                rdto = dto
                ' CheckChartIn opens its own connection and commits its own CHARTMOVEMENT insert,
                ' so a later rollback here does not undo that insert. The CHARTIN insert runs only
                ' when CheckChartIn returns False, which in its code happens only when it catches
                ' an exception.
                If (dto.CHKINSLNO <> "") Then
                    If Not CheckChartIn(dto.CHKINSLNO, dto.PTNO) Then
                        sel = " INSERT INTO CHARTIN ( CHD_DATE, CHC_SLNO, PT_NO, US_CODE, CHC_MHCODE ) VALUES (sysdate, " & running & ", ?, ?, ? ) "
                        cmd.CommandText = (sel)
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", dto.PTNO & "")
                        cmd.Parameters.AddWithValue("?", dto.USCODE & "")
                        cmd.Parameters.AddWithValue("?", dto.CHCMHCODE & "")
                        cmd.ExecuteNonQuery()
                    End If
                End If
                ' The check-in time is formatted into the SQL text as 24-hour "dd/MM/yyyy
                ' HH:mm:ss", matching Oracle's 'dd/MM/yyyy hh24:mi:ss' mask. The WHERE clause
                ' requires CHD_IN and CHC_SLNO to be null, so a row that is already checked in
                ' matches nothing and stays unchanged.
                sel = "UPDATE CHARTOUT SET CHD_IN = to_date('" & Format(cdt, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), CHC_SLNO = " & running & ", US_CODE = ? " & _
                            "WHERE CHD_OUT =  to_date(?,'dd/MM/yyyy hh24:mi:ss') AND VSC_SLNO = ? AND CHC_TYPE = ? AND PT_NO = ? AND DO_CODE = ? AND CHC_MHCODE = ? And CHD_IN IS NULL AND CHC_SLNO IS NULL  "

                cmd.CommandText = (sel)
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", dto.USCODE & "")
                ' CHD_OUT is matched by converting the DTO's date to text to the second and back
                ' with to_date. Any difference in the seconds from the stored value makes the
                ' update match no row, and that is not treated as an error.
                cmd.Parameters.AddWithValue("?", Format(dto.CHDOUT, "dd/MM/yyyy HH:mm:ss") & "")
                cmd.Parameters.AddWithValue("?", dto.VSCSLNO & "")
                cmd.Parameters.AddWithValue("?", dto.CHCTYPE & "")
                cmd.Parameters.AddWithValue("?", dto.PTNO & "")
                cmd.Parameters.AddWithValue("?", dto.DOCODE & "")
                cmd.Parameters.AddWithValue("?", dto.CHCMHCODE & "")
                cmd.ExecuteNonQuery()
                ' The serial advances once per DTO whether or not a CHARTIN row was inserted.
                ' Three DTOs starting at 8 use 8, 9 and 10.
                running = running + 1
                rdto = Nothing
            Next
            ' rack and ptno1 hold the values of the last DTO in the list, so only that patient's
            ' rack is updated. A rack of "0" skips the update.
            If rack <> "0" Then
                sel = "UPDATE PATIENT SET RK_CODE=? where PT_NO=?"
                cmd.CommandText = sel
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", rack & "")
                cmd.Parameters.AddWithValue("?", ptno1 & "")
                cmd.ExecuteNonQuery()
            End If
            trans.Commit()
            con1.Close()
            Return True
        Catch ex As Exception
            ' trans is still Nothing if the failure came before BeginTransaction, for example
            ' while reading the serial, so there is nothing to roll back then.
            If Not trans Is Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Ensures the latest chart movement for a check-in serial is of type "M". It returns True
    ''' straight away when it already is. Otherwise it writes a new "M" movement copied from the
    ''' latest open movement and returns True, and it returns False only when an exception is
    ''' caught.
    ''' </summary>
    Public Function CheckChartIn(ByVal chkinslno As String, ByVal ptno As String) As Boolean
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim objReader As OleDbDataReader
        Dim trans As OleDbTransaction
        Dim insert As String = ""
        Dim dt As New DataTable
        Dim lastreqstatus As String = ""
        Dim lastreqoucode As String = ""
        Dim vscslno As String = ""
        Dim sql As String = ""
        Dim ipno As String = ""
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Both placeholders take the same check-in serial, because positional binding needs
            ' one value per "?". The subquery picks the movement with the highest CMC_SLNO for
            ' that serial.
            insert = "select cmc_type from chartmovement where chartmovement.CMC_CHECKINSLNO=? and cmc_slno=(select max(cmc_slno) from chartmovement where pt_no=pt_no and CMC_CHECKINSLNO=? )"
            cmd.CommandText = insert
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", chkinslno & "")
            cmd.Parameters.AddWithValue("?", chkinslno & "")
            objReader = cmd.ExecuteReader
            Using objReader
                While objReader.Read
                    If Not IsDBNull(objReader(0)) Then
                        lastreqstatus = objReader(0)
                    End If

                End While
            End Using
            ' When no movement exists, lastreqstatus stays empty and control goes to the insert
            ' branch below.
            If lastreqstatus = "M" Then
                CheckChartIn = True
            Else
                ' Reads from the latest movement that has no CMD_OUT value. If several rows come
                ' back, the last one read wins. If none do, the copied fields stay empty.
                insert = "select cmc_reqoucode,ip_no,vsc_slno from chartmovement where chartmovement.CMC_CHECKINSLNO=? and cmc_slno=(select max(cmc_slno) from chartmovement where pt_no=pt_no and CMC_CHECKINSLNO=? and cmd_out is null )"
                cmd.CommandText = insert
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", chkinslno & "")
                cmd.Parameters.AddWithValue("?", chkinslno & "")
                objReader = cmd.ExecuteReader

                Using objReader
                    While objReader.Read
                        If Not IsDBNull(objReader(0)) Then
                            lastreqoucode = objReader(0)
                        End If
                        If Not IsDBNull(objReader(1)) Then
                            ipno = objReader(1)
                        End If
                        If Not IsDBNull(objReader(2)) Then
                            vscslno = objReader(2)
                        End If
                    End While
                End Using
                ' GetSLNO runs on its own connection before this transaction starts, so obtaining
                ' the serial is not part of the rollback below.
                Dim rtn_cmslno As String = GetSLNO()
                trans = con.BeginTransaction
                cmd.Transaction = trans
                insert = "INSERT INTO CHARTMOVEMENT(CMC_SLNO,PT_NO,VSC_SLNO,"
                insert = insert + "  IP_NO,CMD_DATE,CMD_OUT,CMC_TYPE,"
                insert = insert + "  US_CODE,CMD_EDTDATE,MH_CODE,CMC_CHECKINSLNO,CMC_REQOUCODE) VALUES ("
                insert = insert & " ?,?,?,"
                insert = insert & " ?,sysdate,sysdate,'M',"

                ' There are eight placeholders. In order they take the serial, patient, visit
                ' serial and IP number, then user, hospital code, check-in serial and outlet code.
                ' The three dates are set from sysdate and the type is fixed at 'M'.
                insert = insert & " ?,sysdate,?,?,?)"
                cmd.CommandText = insert
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", rtn_cmslno & "")
                cmd.Parameters.AddWithValue("?", ptno & "")
                cmd.Parameters.AddWithValue("?", vscslno & "")
                cmd.Parameters.AddWithValue("?", ipno & "")
                ' User, hospital and outlet come from the ASP.NET session, so this method needs a
                ' live HttpContext with those keys set.
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                cmd.Parameters.AddWithValue("?", chkinslno & "")
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("MRDOutletCode") & "")
                cmd.ExecuteNonQuery()
                trans.Commit()
                con.Close()
                Return True
            End If

        Catch ex As Exception
            If Not trans Is Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the next CHARTMOVEMENT serial from fn_ChartMovement_slno, keyed by the current
    ''' calendar year and the session's hospital code. It returns Nothing on failure.
    ''' </summary>
    Public Function GetSLNO() As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim strSQL As String = ""
        Dim RtnStr As String = ""
        Dim strfinal As String
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The year is written into the SQL as a quoted literal rather than bound, so the
            ' function receives it as text.
            strSQL = ("SELECT fn_ChartMovement_slno('" & System.DateTime.Now.Year & "',?) FROM DUAL")
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
            RtnStr = cmd.ExecuteScalar()
            strfinal = RtnStr
            Return strfinal
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active racks ('Y' status) for the session's hospital, as code and description. It
    ''' returns Nothing on failure.
    ''' </summary>
    Public Function GetRack() As DataTable
        Dim appsettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = appsettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSql = "select RK_CODE,RKC_DESC from oprack where rkc_status='Y' and "
            ' NVL substitutes the session hospital code for a null RKC_MHCODE, so racks with no
            ' hospital code match every hospital. Racks assigned to the session's own hospital
            ' also match.
            strSql = strSql & "nvl(RKC_MHCODE,?) =?"
            cmd.CommandText = strSql
            ' The same session value is bound twice because each "?" in the NVL comparison needs
            ' its own positional parameter.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Using dtrs As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dtrs)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
