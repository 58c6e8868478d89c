' Runs Oracle SQL through OleDb for dialysis scheduling checks: same-day booking duplicates,
' upcoming and dated visit counts, prescription status, dialyzer brand and outlet lookups, and
' recent visits. Each function builds its own connection from AppSettings.GetConnectionString,
' binds positional "?" parameters in the order the placeholders appear in the SQL, and disposes
' the command and connection in Finally. Several queries filter by the "HoCode" session value, and
' every error path reads HttpContext.Current.Request, so these calls need a live web request. On
' failure each function logs through SaveTextToFile; GetOutlet then rethrows, and the others
' return Nothing or 0.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb.OleDbDataReader
Imports System
Imports System.Web


Partial Public Class DialysisDAL


    ''' <summary>
    ''' Returns the equipment name and booking serial of the patient's bookings on AppDate's
    ''' calendar day, limited to equipment whose EQC_MHCODE matches the session HoCode. An empty
    ''' table means no booking was found, and Nothing means the query failed.
    ''' </summary>
    Public Function CheckAppointmentDuplication(ByVal PtNo As String, ByVal AppDate As DateTime) As DataTable
        Dim objApp As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection

            strSql = " select EQUIPMENTS.EQ_NAME,DIALYSISBOOKING.DV_SLNO  from DIALYSISBOOKING, EQUIPMENTS "
            strSql &= " where DIALYSISBOOKING.EQ_CODE=EQUIPMENTS.EQ_CODE  AND  DIALYSISBOOKING.pt_no=? and "
            ' The date is formatted with the invariant culture so the literal always matches the
            ' 'dd/MM/yyyy' mask whatever the thread culture is. The two bounds, 00:00:00 and
            ' 23:59:59, cover the whole day inclusively, and the time of AppDate is ignored.
            strSql &= " DBD_BOOKDATE between To_date('" & AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            strSql &= " and To_date('" & AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql &= " and EQUIPMENTS.EQC_MHCODE=?"

            cmd.CommandText = strSql
            ' OleDb binds by position, not by name, so pt_no must be added first and EQC_MHCODE
            ' second. A Nothing PtNo is sent as an empty string.
            cmd.Parameters.AddWithValue("?", If(PtNo, ""))
            ' Convert.ToString turns a missing session entry into an empty string, so the query
            ' then finds no equipment and returns an empty table.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log entry carries the class and method names and the request URL. If no
            ' HttpContext is present, this line throws as well and the exception escapes the
            ' Catch.
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing separately from an empty table, because both can come
            ' back.
            Return Nothing
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's visits with status 'N' dated from midnight today onward. A result of 0
    ''' can mean either no visits or a failed query.
    ''' </summary>
    Public Function GetDialysisSchedule(ByVal ptNo As String) As Integer
        Dim objApp As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim blnReturn As Integer = 0
        Dim strSql As String = ""
        Try
            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection

            ' The to_char/To_date round trip truncates Sysdate to midnight, so visits earlier
            ' today still count, along with every later date.
            strSql = "Select Count(*) From dialysisvisit Where Pt_No = ? And Dvd_Date >= To_date(to_char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') And Dvc_Status = 'N'"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(ptNo, ""))

            ' Count(*) comes back from the provider as a numeric object, which CInt converts to
            ' Integer.
            blnReturn = CInt(cmd.ExecuteScalar())
            ado_connection.Close()
            Return blnReturn
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's prescriptions for the given opnKey that are not pending, where a null
    ''' Dpc_Pending is treated as 'N'. A non-empty dpSlno narrows the count to that one prescription
    ''' serial.
    ''' </summary>
    Public Function GetDialysisScheduleStatus(ByVal ptNo As String, ByVal opnKey As Int64, Optional ByVal dpSlno As String = "") As Integer
        Dim objApp As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim blnReturn As Integer = 0
        Dim strSql As String = ""
        Try

            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection

            strSql = "Select Count(*) From Dialysis_Prescription Where Pt_No = ? "
            ' The parameter is added before the SQL is complete. This works because Pt_No's "?" is
            ' always the first placeholder and Dp_Slno's is the second.
            cmd.Parameters.AddWithValue("?", If(ptNo, ""))
            strSql &= "And Nvl(Dpc_Pending,'N') = 'N' "
            If dpSlno <> "" Then
                strSql &= "And Dp_Slno = ? "
                cmd.Parameters.AddWithValue("?", dpSlno)
            End If
            ' opnKey is an Int64 and is written into the text as a literal rather than bound, so
            ' it uses no placeholder. For example, 42 yields "And Opn_Key = 42".
            strSql &= "And Opn_Key = " & opnKey
            cmd.CommandText = strSql

            blnReturn = CInt(cmd.ExecuteScalar())
            ado_connection.Close()
            Return blnReturn
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all active dialyzer brands ordered by description, optionally filtered by a
    ''' substring of the description.
    ''' </summary>
    Public Function GetDialyzerBrand(Optional ByVal SearchString As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection

            strSql = " Select * From Dialyzerbrand Where Dialyzerbrand.Dbc_Status='Y'"
            ' Passing Nothing explicitly makes .Length throw. The Catch then logs the error and
            ' the function returns Nothing.
            If SearchString.Length > 0 Then
                strSql &= " And Dialyzerbrand.Dbc_Desc Like '%' || ? || '%'"
                ' The search text is upper-cased before binding, while Dbc_Desc is compared as
                ' stored. Any % or _ typed by the user acts as a LIKE wildcard inside the '%'
                ' wrapping.
                cmd.Parameters.AddWithValue("?", SearchString.ToUpper())
            End If
            strSql &= " Order By Dialyzerbrand.Dbc_Desc"
            cmd.CommandText = strSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's visits, newest first. It includes visits dated today that are not 'D',
    ''' plus visits of any date with status 'C'. Null statuses count as 'N' in both tests.
    ''' </summary>
    Public Function GetPreviousDialysisDetails(ByVal ptNo As String) As DataTable
        Dim objApp As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection

            strSql = "Select Dv_Slno,Dvd_Date From Dialysisvisit "
            ' Dvd_Date = Trunc(Sysdate) matches only rows stored at exactly midnight today. A
            ' visit stored with a time of day fails this branch.
            strSql &= "Where Pt_No = ? And ((Dvd_Date = Trunc(Sysdate) And Nvl(Dvc_Status,'N') <> 'D') Or Nvl(Dvc_Status,'N') = 'C') "
            strSql &= "Order By Dvd_Date Desc"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(ptNo, ""))

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's visits with status 'N' (or null) on selDate, returning 0 on error.
    ''' </summary>
    Public Function GetStatusForDialysisDetails(ByVal ptNo As String, ByVal selDate As DateTime) As Integer
        Dim objApp As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection

            strSql = "Select Count(*) From Dialysisvisit "
            strSql &= "Where Pt_No = ? "
            ' Both bounds convert to midnight of selDate, so the range is a single instant. Only a
            ' Dvd_Date stored at 00:00:00 that day is counted, and later times fall outside.
            strSql &= "And Dvd_Date >= To_Date('" & selDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            strSql &= "And Dvd_Date <= To_Date('" & selDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            strSql &= "And Nvl(Dvc_Status,'N') = 'N' "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(ptNo, ""))

            ' The connection is not closed explicitly here. The Dispose in Finally releases it.
            Dim blnStatus As Integer = CInt(cmd.ExecuteScalar())
            Return blnStatus
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active outlets for the session HoCode, sorted by description, with an
    ''' optional substring search.
    ''' </summary>
    Public Function GetOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim ado_connection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            ado_connection.ConnectionString = objApp.GetConnectionString()
            ado_connection.Open()
            cmd.Connection = ado_connection
            strSql = "select OUC_DESC,OU_CODE from OUTLET where OUC_STATUS='Y' and OUC_MHCODE=?"
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' Trim is called on searchVal, so an explicit Nothing throws. A value of only blanks
            ' skips the filter entirely.
            If searchVal.Trim.Length > 0 Then
                strSql &= " AND (OUC_DESC LIKE '%' || ? || '%')"
                ' Commas are replaced by spaces and the text is upper-cased, so "a,b" is searched
                ' as "%A B%".
                cmd.Parameters.AddWithValue("?", searchVal.ToUpper.Replace(",", " "))
            End If
            strSql &= " ORDER BY OUC_DESC Asc"
            ' ROWNUM is applied in an outer query so it counts rows after the inner ORDER BY. The
            ' 50 rows returned are therefore the first 50 alphabetically rather than 50 arbitrary
            ' rows that are then sorted.
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"
            cmd.CommandText = strSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other lookups, failure here is rethrown, with the original exception kept
            ' as InnerException, so callers never receive Nothing.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            ado_connection.Dispose()
        End Try
    End Function

End Class
