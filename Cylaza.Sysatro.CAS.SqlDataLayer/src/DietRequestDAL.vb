' Stores and reads diet requests in the DIETREQUEST table through OleDb, using Oracle SQL such as
' dual, sysdate, to_date, decode and nvl. Save gets a serial number from the database function
' FN_DIETREQUEST_SLNO and inserts a row. StopRequest marks a row 'R' with its stop details,
' DeleteRequest removes a row by serial, and two query methods return rows as DataTables with
' dates formatted as text. Each method opens its own connection from AppSettings. On an exception
' it logs through SaveTextToFile and returns False or Nothing instead of throwing. Save reads
' Session("hoCode") and every error path reads Request.RawUrl, so calls need a live HttpContext.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core
Public Class DietRequestDAL
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Turns Nothing into an empty string and anything else into its ToString text, so every
    ''' parameter goes to OleDb as a string. A DBNull also becomes "", because DBNull.ToString
    ''' returns an empty string.
    ''' </summary>
    Private Shared Function DbValue(value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Returns True only when a serial number was obtained and the insert was committed. It returns
    ''' False when the serial function gives null or an empty value, or when any step throws.
    ''' </summary>
    Public Function Save(DTDietReq As DietRequestDto) As Boolean
        Dim Transact As OleDbTransaction = Nothing
        Dim objAppSettings As New AppSettings
        Dim clsFun As ClassDbFunctions
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        clsFun = New ClassDbFunctions
        Dim sqlQry As String = ""
        Dim strslno As String = ""
        Try
            With con
                .ConnectionString = objAppSettings.GetConnectionString()
                .Open()
                cmd.Connection = con
                ' The transaction covers both the serial lookup and the insert, so a failed insert
                ' rolls back together with any work the serial function did in this transaction.
                Transact = .BeginTransaction
                cmd.Transaction = Transact
                ' The current year is concatenated into the SQL text. The hoCode session value is
                ' the only positional parameter.
                sqlQry = "select FN_DIETREQUEST_SLNO (" & Date.Today.Year & ",?) from dual"
                cmd.CommandText = sqlQry
                cmd.Parameters.AddWithValue("?", DbValue(System.Web.HttpContext.Current.Session("hoCode")))
                Dim SlnoResult As Object = cmd.ExecuteScalar()
                ' A null result becomes "", which sends control to the False branch without
                ' running the insert.
                strslno = IIf(IsDBNull(SlnoResult), "", SlnoResult)
                If strslno <> "" Then
                    With DTDietReq
                        ' Clearing is required because OleDb placeholders are positional.
                        ' Otherwise the hoCode parameter from the serial query would fill the
                        ' first "?" of the insert.
                        cmd.Parameters.Clear()
                        sqlQry = " INSERT INTO DIETREQUEST( "
                        sqlQry = sqlQry & " DRC_SLNO,PT_NO,IP_NO,DO_CODE,DRD_REQDATE,DRD_STARTDATE,DRC_REQREMARKS,DRC_MHCODE,DRC_REQUSCODE,DRD_EDDATE "
                        sqlQry = sqlQry & " ) VALUES ( "
                        sqlQry = sqlQry & " ? ,"
                        sqlQry = sqlQry & " ?,"
                        sqlQry = sqlQry & " ?,"
                        sqlQry = sqlQry & " ?,"
                        ' Both dates are written into the SQL as dd/MM/yyyy literals with the
                        ' invariant culture, so they match the to_date mask whatever the server
                        ' culture is. Their time of day is dropped, and DRD_EDDATE takes the
                        ' database's sysdate.
                        sqlQry = sqlQry & " to_date('" & .DRD_REQDATE.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sqlQry = sqlQry & " to_date('" & .DRD_STARTDATE.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sqlQry = sqlQry & " ?,"
                        sqlQry = sqlQry & " ?, "
                        sqlQry = sqlQry & " ?,"
                        sqlQry = sqlQry & " sysdate "
                        sqlQry = sqlQry & ")"
                        cmd.CommandText = sqlQry
                        ' The order must match the placeholders: serial, PT_NO, IP_NO, DO_CODE,
                        ' remarks, hoCode into DRC_MHCODE, then REQ_USCODE into DRC_REQUSCODE.
                        ' DRC_REQSTATUS is not set here.
                        cmd.Parameters.AddWithValue("?", DbValue(strslno))
                        cmd.Parameters.AddWithValue("?", DbValue(.Pt_NO))
                        cmd.Parameters.AddWithValue("?", DbValue(.IP_NO))
                        cmd.Parameters.AddWithValue("?", DbValue(.DO_CODE))
                        cmd.Parameters.AddWithValue("?", DbValue(.DRC_REQREMARK))
                        cmd.Parameters.AddWithValue("?", DbValue(System.Web.HttpContext.Current.Session("hoCode")))
                        cmd.Parameters.AddWithValue("?", DbValue(.REQ_USCODE))
                        cmd.ExecuteNonQuery()
                    End With
                    Transact.Commit()
                    con.Close()
                    Return True
                Else
                    ' This path neither commits nor rolls back. The connection is disposed in
                    ' Finally.
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Transact is still Nothing when the failure happens before BeginTransaction, for
            ' example when opening the connection fails.
            If Transact IsNot Nothing Then
                Transact.Rollback()
            End If
            ' The log text is built from the class and method names found by reflection, the
            ' exception message and the current request URL.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every row matching all three keys, or an empty table when none match, and Nothing on
    ''' error. The dates come back as dd/mm/yyyy strings, and the raw status code sits beside a
    ''' readable Status label.
    ''' </summary>
    Public Function GetRequestbtPatient(ip_no As String, pt_no As String, docode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim sqlQury As String = ""
        Try
            With con
                .ConnectionString = objAppSettings.GetConnectionString()
                .Open()
                cmd.Connection = con
                sqlQury = " SELECT "
                sqlQury = sqlQury & " DRC_SLNO,"
                sqlQury = sqlQury & " to_char("
                sqlQury = sqlQury & " DRD_REQDATE,"
                sqlQury = sqlQury & " 'dd/mm/yyyy'"
                sqlQury = sqlQury & " ) REQDATE,"
                sqlQury = sqlQury & "to_char("
                sqlQury = sqlQury & "   DRD_STARTDATE,"
                sqlQury = sqlQury & "    'dd/mm/yyyy'"
                sqlQury = sqlQury & "  ) STARTDATE,"
                sqlQury = sqlQury & " DRC_REQREMARKS,"
                sqlQury = sqlQury & "  DRC_REQSTATUS,"
                ' The decode maps status codes to labels: null is first turned into 'N' by nvl and
                ' shows 'Pending', 'Y' shows 'Scheduled', 'R' shows 'Stop Requested', and 'S'
                ' shows 'Stopped'. Any other code has no default and yields null.
                sqlQury = sqlQury & "  decode("
                sqlQury = sqlQury & "   nvl("
                sqlQury = sqlQury & "     DRC_REQSTATUS,"
                sqlQury = sqlQury & "       'N'"
                sqlQury = sqlQury & "    ),"
                sqlQury = sqlQury & "      'N',"
                sqlQury = sqlQury & "    'Pending',"
                sqlQury = sqlQury & "  'Y',"
                sqlQury = sqlQury & " 'Scheduled',"
                sqlQury = sqlQury & "  'R',"
                sqlQury = sqlQury & "  'Stop Requested',"
                sqlQury = sqlQury & " 'S',"
                sqlQury = sqlQury & " 'Stopped'"
                sqlQury = sqlQury & "  ) AS Status,DRC_REQSTATUS "
                sqlQury = sqlQury & "  FROM "
                sqlQury = sqlQury & " DIETREQUEST "
                sqlQury = sqlQury & "  where "
                sqlQury = sqlQury & " IP_NO=?"
                sqlQury = sqlQury & " AND PT_NO=?"
                sqlQury = sqlQury & " AND DO_CODE=?"
                cmd.CommandText = sqlQury
                ' The parameters are added in the same order as the IP_NO, PT_NO and DO_CODE
                ' placeholders.
                cmd.Parameters.AddWithValue("?", DbValue(ip_no))
                cmd.Parameters.AddWithValue("?", DbValue(pt_no))
                cmd.Parameters.AddWithValue("?", DbValue(docode))
                ' Load pulls all rows into the table. The reader is then disposed before Finally
                ' disposes the connection.
                Using dr = cmd.ExecuteReader
                    dt.Load(dr)
                End Using
                Return dt
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves a request to 'R' (Stop Requested), sets its stop date and remarks, and stamps
    ''' DRD_STOPEDDATE with sysdate. The row is matched by both serial and doctor code.
    ''' </summary>
    Public Function StopRequest(DTDietReq As DietRequestDto) As Boolean

        Dim objAppSettings As New AppSettings
        Dim clsFn As ClassDbFunctions
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim transact As OleDbTransaction = Nothing
        clsFn = New ClassDbFunctions
        Dim sqlQry As String = ""
        Try
            With con
                .ConnectionString = objAppSettings.GetConnectionString()
                .Open()
                cmd.Connection = con
                transact = .BeginTransaction
                cmd.Transaction = transact
                sqlQry = "  UPDATE"
                sqlQry = sqlQry & "    DietRequest "
                sqlQry = sqlQry & " SET"
                sqlQry = sqlQry & "  DRC_REQSTATUS = 'R',"
                ' The stop date is inlined like the dates in Save, so the first "?" is the stop
                ' remark. The parameter order is remark, serial, doctor code.
                sqlQry = sqlQry & "    DRD_STOPDATE = to_date('" & DTDietReq.STOP_DATE.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                sqlQry = sqlQry & "  DRC_STOPREMARKS = ?,"
                sqlQry = sqlQry & "  DRD_STOPEDDATE = SYSDATE "
                sqlQry = sqlQry & "   WHERE "
                sqlQry = sqlQry & "  DRC_SLNO = ?"
                sqlQry = sqlQry & "  AND DO_CODE = ?"
                cmd.CommandText = sqlQry
                cmd.Parameters.AddWithValue("?", DbValue(DTDietReq.STOP_REMARK))
                cmd.Parameters.AddWithValue("?", DbValue(DTDietReq.DRC_SLNO))
                cmd.Parameters.AddWithValue("?", DbValue(DTDietReq.DO_CODE))
                ' The affected row count is not checked, so True is also returned when no row
                ' matches the serial and doctor code.
                cmd.ExecuteNonQuery()
                transact.Commit()
                con.Close()
                Return True
            End With
        Catch ex As Exception
            If transact IsNot Nothing Then
                transact.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row with the given serial, whatever its status. It returns True even when no
    ''' row was deleted, and False only on an exception.
    ''' </summary>
    Public Function DeleteRequest(drcslno As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim clsFun As ClassDbFunctions
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim transact As OleDbTransaction = Nothing
        clsFun = New ClassDbFunctions
        Dim qrystr As String = ""
        Try
            With con
                .ConnectionString = objAppSettings.GetConnectionString()
                .Open()
                cmd.Connection = con
                transact = .BeginTransaction
                cmd.Transaction = transact
                qrystr = "  delete from DIETREQUEST where drc_slno=?"
                cmd.CommandText = qrystr
                cmd.Parameters.AddWithValue("?", DbValue(drcslno))
                cmd.ExecuteNonQuery()
                transact.Commit()
                con.Close()
                Return True
            End With
        Catch ex As Exception
            If transact IsNot Nothing Then
                transact.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists requests joined to doctor, patient and salutation through WHERE conditions, so a
    ''' request without a match in any of those tables is left out. reqtype "Req" selects pending
    ''' rows and "Stop" selects stop-requested rows, both within a request-date range. Any other
    ''' reqtype applies neither a status nor a date filter.
    ''' </summary>
    Public Function GetRequestList(reqtype As String, ReqDateFrom As DateTime, ReqDateTo As DateTime, Optional mhcode As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim sqlQury As String = ""
        Try
            With con
                .ConnectionString = objAppSettings.GetConnectionString()
                .Open()
                cmd.Connection = con
                sqlQury = " SELECT "
                sqlQury = sqlQury & "  dietrequest.pt_no ,dietrequest.ip_no, "
                ' Builds the display name by removing dots from the salutation alias, adding ". "
                ' and applying initcap. For example, alias "Mr." and name "A B" give "Mr. A B".
                sqlQury = sqlQury & "initcap(replace(salutation.SAC_ALIAS,'.','') || '. ' ||patient.PTC_PTNAME) ptname,"
                ' Each age part that is zero or null is left out. For example, 3 years, 0 months
                ' and 5 days gives "3Y 5D " with a trailing space, and all zeros give an empty
                ' value.
                sqlQury = sqlQury & "  DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')"
                sqlQury = sqlQury & "   || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')  "
                sqlQury = sqlQury & "   || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')  Age,"
                ' Any sex code other than M, F or T, including null, shows as 'Other'.
                sqlQury = sqlQury & " decode(Patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') ptsex,"
                sqlQury = sqlQury & "dietrequest.DO_CODE DOCODE,"
                sqlQury = sqlQury & " INITCAP(DOCTOR.DOC_NAME) doc_name,"
                sqlQury = sqlQury & "DRC_SLNO,"
                sqlQury = sqlQury & "  to_char("
                sqlQury = sqlQury & "   DRD_REQDATE,"
                sqlQury = sqlQury & "      'dd/mm/yyyy'"
                sqlQury = sqlQury & " ) REQDATE,"
                sqlQury = sqlQury & "to_char("
                sqlQury = sqlQury & "  DRD_STARTDATE,"
                sqlQury = sqlQury & "       'dd/mm/yyyy'"
                sqlQury = sqlQury & "  ) STARTDATE,"
                sqlQury = sqlQury & "   to_char("
                sqlQury = sqlQury & "    DRD_STOPDATE,"
                sqlQury = sqlQury & "        'dd/mm/yyyy'"
                sqlQury = sqlQury & " ) STOPDATE,"
                sqlQury = sqlQury & "  to_char("
                sqlQury = sqlQury & "   DRD_STOPEDDATE,"
                sqlQury = sqlQury & "          'dd/mm/yyyy'"
                sqlQury = sqlQury & " ) STOPREQDATE,"
                sqlQury = sqlQury & "   DRC_REQREMARKS,"
                sqlQury = sqlQury & "DRC_STOPREMARKS,dietrequest.do_code  "
                sqlQury = sqlQury & " from "
                sqlQury = sqlQury & " doctor,patient,salutation,dietrequest "
                sqlQury = sqlQury & " where "
                sqlQury = sqlQury & " dietrequest.DO_CODE=doctor.DO_CODE "
                sqlQury = sqlQury & " and dietrequest.PT_NO=patient.PT_NO "
                sqlQury = sqlQury & " and patient.SA_CODE=salutation.SA_CODE "
                ' The hospital code is the only positional parameter this query can have. Any
                ' placeholder added later must be bound in the same order it appears in the text.
                If mhcode <> "" Then
                    sqlQury = sqlQury & " and dietrequest.drc_mhcode=?"
                    cmd.Parameters.AddWithValue("?", DbValue(mhcode))
                End If

                ' The range runs from 00:00:00 on ReqDateFrom to 23:59:59 on ReqDateTo, so both
                ' end days are fully included. From day 1 to day 3 covers three whole days.
                If reqtype = "Req" Then
                    sqlQury = sqlQury & " and dietrequest.DRC_REQSTATUS='N' "
                    sqlQury = sqlQury & "         AND DIETREQUEST.DRD_REQDATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
                End If
                ' The stop list also filters on the request date, not on the stop date.
                If reqtype = "Stop" Then
                    sqlQury = sqlQury & " and dietrequest.DRC_REQSTATUS='R' "
                    sqlQury = sqlQury & "         AND DIETREQUEST.DRD_REQDATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
                End If


                cmd.CommandText = sqlQury
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                Return dt
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
