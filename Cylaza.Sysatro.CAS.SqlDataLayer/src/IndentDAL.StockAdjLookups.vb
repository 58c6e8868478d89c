' Runs three lookups for stock adjustment screens through OleDb, using Oracle SQL (INITCAP, NVL,
' ROWNUM, DUAL). The lookups are stores that hold a given item for the current outlet, active
' suppliers matching a search word, and a serial number generated for a year. Each method opens
' its own connection from AppSettings and builds SQL with positional "?" markers. It loads the
' reader into a DataTable and disposes the command and connection in Finally. Session values and
' the CentralHospital hospital setting shape the filters. On any exception the details are logged
' with SaveTextToFile and Nothing is returned, so callers must test for Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Web

Partial Public Class IndentDAL

#Region "Get Store"

    ''' <summary>
    ''' Returns ST_CODE and a title-cased PSC_DESC for stores whose MEDSTORE rows hold It_code. The
    ''' item must also have a PHAMEDDETL row for the session's IndentOutletCode.
    ''' </summary>
    Public Function StockAjdGetstore(ByVal Sword As String, ByVal It_code As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable
        Dim safeSql As String = ""
        Dim strorderby As String = ""
        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = conn
            safeSql = "  SELECT MEDSTORE.ST_CODE, INITCAP(PSC_DESC) PSC_DESC  "
            safeSql = safeSql & " FROM MEDSTORE, PSTPARAM  "
            safeSql = safeSql & " WHERE MEDSTORE.ST_CODE = PSTPARAM.ST_CODE AND  MEDSTORE.IT_CODE  IN (SELECT MEDDESC.IT_CODE  "
            safeSql = safeSql & " FROM MEDDESC,PHAMEDDETL   "
            safeSql = safeSql & " WHERE MEDDESC.IT_CODE = ?  "
            ' OleDb binds "?" markers by position, so each parameter must be added in the same
            ' order as its marker appears in the text. A null It_code is bound as an empty string.
            cmd.Parameters.AddWithValue("?", If(It_code, ""))
            safeSql = safeSql & " AND MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE   "
            ' The clause and its parameter are added together, so the marker count still matches
            ' the parameter count whether or not the hospital is central.
            If Me.GetHospitalSettings().CentralHospital = True Then
                safeSql = safeSql & "  AND PHAMEDDETL.PHC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            End If
            ' This clause also closes the IN subquery opened above. A missing session value is
            ' bound as an empty string, which matches no outlet rows.
            safeSql = safeSql & " AND OU_CODE = ?) "
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("IndentOutletCode")), ""))
            cmd.CommandText = safeSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most 50 active suppliers, sorted by name. A null SUC_STATUS counts as inactive.
    ''' </summary>
    Public Function StockAjdGetSupplier(ByVal Sword As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable
        Dim safeSql As String = ""
        Dim strorderby As String = ""
        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = conn
            safeSql &= "  SELECT SUPPLIER.SU_CODE, SUPPLIER.SUN_SUPPLY, INITCAP(SUC_NAME) SUC_NAME "
            safeSql &= "  FROM SUPPLIER "
            safeSql &= "  WHERE NVL(SUPPLIER.SUC_STATUS,'N')='Y' "

            ' With a Nothing or empty Sword, the filter is skipped and the first 50 active
            ' suppliers by name come back. For example, "med" is bound as "%MED%" and compared
            ' with the upper-cased name, so the match ignores case anywhere in the name.
            If Not IsNothing(Sword) AndAlso Sword.Length > 0 Then
                safeSql = safeSql & " AND UPPER(SUC_NAME) like ?"
                cmd.Parameters.AddWithValue("?", "%" & Sword.ToUpper() & "%")
            End If

            safeSql &= "  ORDER BY supplier.suc_name "
            ' ROWNUM is assigned before ORDER BY within one query. Wrapping the sorted query first
            ' makes the limit keep the first 50 names alphabetically, not 50 arbitrary rows.
            safeSql = "SELECT * FROM (" & safeSql & ") WHERE ROWNUM <= 50"
            cmd.CommandText = safeSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "StockAdjustment Fms"
    ''' <summary>
    ''' Returns a one-row table whose SLNO column holds what gen_pham_stkadj yields for Year. A
    ''' central hospital also passes the session's Hocode as a second argument.
    ''' </summary>
    Public Function _GenStockAdSlno(ByVal Year As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim ds As DataTable
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable
        Dim strsql As String = ""
        Dim strorderby As String = ""
        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = conn
            If Me.GetHospitalSettings().CentralHospital = True Then
                strsql = "select   gen_pham_stkadj (?, ?) slno from dual "
                cmd.Parameters.AddWithValue("?", If(Year, ""))
                cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("Hocode")), ""))
            Else
                strsql = "select   gen_pham_stkadj (?) slno from dual "
                cmd.Parameters.AddWithValue("?", If(Year, ""))
            End If
            cmd.CommandText = strsql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            ds = dt
            Return ds
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

End Class
