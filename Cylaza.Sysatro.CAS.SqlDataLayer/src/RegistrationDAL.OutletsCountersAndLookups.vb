' Runs read-only lookups against an Oracle database through OleDb and returns each result as a
' DataTable: sites' counters, outlets, billing serials, procedures, patient types, schemes and
' nationalities. Every function is independent: it opens its own connection from a new
' AppSettings, builds one SELECT, loads the reader into a DataTable, and disposes the command and
' connection in Finally. Most queries keep only active rows (status flag 'Y'), some narrow to a
' site code, and most take an optional search text that becomes an upper-cased substring LIKE.
' Values are bound as positional ? parameters. Most results are capped at 50 rows by wrapping the
' sorted query in a ROWNUM filter, and failures are logged and rethrown wrapped.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns active BILLCOUNTER rows (BC_CODE, BCC_DESC, OU_CODE) whose mh_code equals mhcode,
    ''' optionally narrowed by a description search, sorted by description and capped at 50.
    ''' </summary>
    Public Function GetProceduringOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            ' Each call gets its connection string from a new AppSettings and opens a connection
            ' of its own, so no connection or transaction is shared between these lookups.
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            ' Oracle treats quoted identifiers as case-sensitive, but upper-case quoted names
            ' match the unquoted upper-case names used in the WHERE clause, so both forms refer to
            ' the same columns.
            loSQL = "  SELECT  " & """BILLCOUNTER"".""BC_CODE"" , "
            loSQL += "           " & """BILLCOUNTER"".""BCC_DESC"" , "
            loSQL += "          " & """BILLCOUNTER"".""OU_CODE""  "
            loSQL += "  FROM " & """BILLCOUNTER""" & "       "
            loSQL += "  WHERE ( BILLCOUNTER.BCC_STATUS = 'Y' )   and mh_code=? "
            ' OleDb binds ? placeholders by position, not by name, so this value must be added
            ' first because its placeholder comes first. A Nothing mhcode is bound as an empty
            ' string.
            loDBCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            ' A blank or whitespace-only search adds no filter, so every active counter of the
            ' site is eligible, up to the cap.
            If searchVal.Trim.Length > 0 Then
                ' The search text is upper-cased and commas become spaces. For example, "gen,
                ' ward" becomes "GEN  WARD" with two spaces, and the pattern is '%GEN  WARD%'.
                ' Oracle LIKE is case-sensitive, so it matches only upper-case text in BCC_DESC.
                loSQL += " AND (BILLCOUNTER.BCC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "  ORDER BY " & """BILLCOUNTER"".""BCC_DESC""          " & "ASC" & "   "
            ' Oracle assigns ROWNUM before ORDER BY at the same query level. Wrapping the sorted
            ' query makes the cap keep the first 50 rows in BCC_DESC order, instead of sorting 50
            ' arbitrary rows.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            ' DataTable.Load reads every row before the reader is closed, so dt stays usable after
            ' the Finally block disposes the connection.
            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            ' The log entry records the declaring class and method name, the message and the
            ' current request's RawUrl, so this line relies on running inside an HTTP request.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get a generic "Failed " exception. The original error is kept only as
            ' InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs on success and on failure. Disposing the connection also closes it.
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Returns up to 50 active BLCOUNTER rows (CN_CODE, CNC_DESC) whose bcc_mhcode equals mhcode,
    ''' sorted by description, with an optional description search.
    ''' </summary>
    Public Function GetConsultationBillingCounter(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT CN_CODE,CNC_DESC    "
            ' The status and mhcode conditions must stay ahead of the optional search,
            ' because each appended fragment starts with AND.
            loSQL += "FROM BLCOUNTER  WHERE CNC_STATUS = 'Y' "
            loSQL += "and bcc_mhcode   =? "
            ' This is the first positional parameter, matching the first ?. The search value, if
            ' any, must be added after it.
            loDBCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            If searchVal.Trim.Length > 0 Then
                ' This uses the same upper-casing and comma-to-space change as the other lookups,
                ' so "opd,1" searches for '%OPD 1%'.
                loSQL += " AND (BLCOUNTER.CNC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "ORDER BY CNC_DESC ASC    "
            ' The sort stays inside the subquery so that ROWNUM keeps the first 50 rows by
            ' CNC_DESC.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active procedure descriptions with their rate, group, outlet and the
    ''' billing code of their category. There is no site filter, only the optional description
    ''' search.
    ''' </summary>
    Public Function GetOBRegistrationProcedure(Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = "   SELECT PRODESCRIPTION.PD_CODE, "
            loSQL += "         PRODESCRIPTION.PDC_DESC, "
            loSQL += "         PRODESCRIPTION.PDC_ALIAS, "
            loSQL += "         PRODESCRIPTION.PDN_RATE, "
            loSQL += "         PROCATEGORY.BL_CODE, "
            loSQL += "         PROGROUP.PG_CODE, "
            loSQL += "         prodescription.ou_code "
            loSQL += "    FROM PRODESCRIPTION, PROCATEGORY, PROGROUP "
            ' These are inner joins written in the WHERE clause: each PRODESCRIPTION row is linked
            ' to its PROGROUP by PG_CODE, and that group to its PROCATEGORY by PC_CODE.
            ' Descriptions whose group or category is missing are left out.
            loSQL += "   WHERE     (PROGROUP.PC_CODE = PROCATEGORY.PC_CODE) "
            loSQL += "         AND (PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE) "
            loSQL += "         AND ( (PRODESCRIPTION.PDC_STATUS = 'Y')) "
            ' The search is the only placeholder here, so the parameter collection stays empty
            ' when searchVal is blank.
            If searchVal.Trim.Length > 0 Then
                loSQL += " AND (PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "ORDER BY PRODESCRIPTION.PDC_DESC ASC "
            ' The ROWNUM cap is applied after the PDC_DESC sort.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the OPCOUNTER settings for one counter code within one site. There is no status
    ''' filter, sort or cap: no match gives an empty table, and duplicate keys would all come back.
    ''' </summary>
    Public Function GetsettingsofSelectedCounter(ByVal cncode As String, ByVal mhcode As String) As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " select CN_CODE,CNC_DESC,CNC_CASHTYPE,CNC_CREDITTYPE,CNC_COMPLITYPE,CNC_OPCREDITTYPE, "
            loSQL += "BL_CODE,OPC_PHBILLADD, OPC_PHCOUNTER,  OPC_PHOUTLET,nvl(OPC_IPCOLLCOUNTER,'') OPC_IPCOLLCOUNTER "
            loSQL += "from opcounter where cn_code =? and opc_mhcode = ? "
            ' Parameters are added in placeholder order, cn_code first and opc_mhcode second.
            ' Swapping these two lines would silently compare each value against the other column.
            loDBCmd.Parameters.AddWithValue("cncode", If(cncode, ""))
            loDBCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active BILLSL rows for a site, including the bill number prefix. Results
    ''' can be narrowed by a description search, an exact BL_CODE, or both.
    ''' </summary>
    Public Function GetBillingSerial(ByVal mhcode As String, Optional ByVal searchVal As String = "", Optional BlCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT BILLSL.BL_CODE,BILLSL.BLC_DESC,BILLSL.BLC_ALIAS,BILLSL.blc_billnoprefix  "
            loSQL += "from  BILLSL  WHERE BILLSL.BLC_STATUS = 'Y' and MH_CODE =? "
            ' Each optional filter appends its SQL and its parameter together, in the same order
            ' as the placeholders. With only BlCode given, the collection holds mhcode and then
            ' BlCode, matching the two ? marks.
            loDBCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            If searchVal.Trim.Length > 0 Then
                loSQL += " AND (BILLSL.BLC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            ' Only the test trims BlCode. A non-blank value is bound as given, not trimmed or
            ' upper-cased, and must equal BL_CODE exactly.
            If BlCode.Trim <> "" Then
                loSQL += " AND BL_CODE=? "
                loDBCmd.Parameters.AddWithValue("BlCode", BlCode)
            End If
            loSQL += " order by BILLSL.BLC_DESC   "
            ' The cap keeps the first 50 serials by BLC_DESC because the sort sits inside the
            ' subquery.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active PHARMACY rows (bill title, name, outlet code) whose prc_mhcode
    ''' equals mhcode, sorted by PHC_NAME.
    ''' </summary>
    Public Function GetPharmacyOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT    PHC_BILLTIT, "
            loSQL += " PHC_NAME, "
            loSQL += "OU_CODE "
            loSQL += "FROM  PHARMACY "
            loSQL += "WHERE PHC_STATUS = 'Y' and prc_mhcode = ? "
            ' This is the first positional parameter. A Nothing mhcode becomes an empty string.
            loDBCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            If searchVal.Trim.Length > 0 Then
                ' The upper-cased pattern with commas turned to spaces is matched against PHC_NAME
                ' only.
                loSQL += " AND (PHC_NAME LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "ORDER BY PHC_NAME "
            ' Sorting before the ROWNUM filter keeps the alphabetically first 50 outlets.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active PHCOUNTER rows (counter code and description) for the site in
    ''' PCC_MHCODE, sorted by description.
    ''' </summary>
    Public Function GetPharmacyCounter(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT  " & """PHCOUNTER"".""PC_CNTRCODE"" , "
            loSQL += "           " & """PHCOUNTER"".""PCC_DESC""      "
            loSQL += "        FROM " & """PHCOUNTER""" & "       "
            loSQL += "        WHERE ( PHCOUNTER.PCC_STATUS = 'Y' )  and PCC_MHCODE = ? "
            ' The site value is bound first because its ? comes before the optional search
            ' placeholder.
            loDBCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            If searchVal.Trim.Length > 0 Then
                loSQL += " AND (PHCOUNTER.PCC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "        ORDER BY " & """PHCOUNTER"".""PCC_DESC""          " & "ASC" & "   "
            ' The cap applies to the PCC_DESC order, as in the other capped lookups.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns up to 50 active patient types with their type, fee type and registration-fee
    ''' columns. There is no site filter.
    ''' </summary>
    Public Function Getpatienttype(Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT PATTYPE.PTC_DESC, "
            loSQL += "         PATTYPE.PT_CODE, "
            loSQL += "         PATTYPE.PTC_ALIAS, "
            loSQL += "         pattype.ptc_type, "
            loSQL += "         pattype.ptc_feetype, "
            loSQL += "         pattype.ptc_addregfee "
            loSQL += "    FROM PATTYPE "
            loSQL += "   WHERE (PATTYPE.PTC_STATUS = 'Y') "
            If searchVal.Trim.Length > 0 Then
                loSQL += " AND (PATTYPE.PTC_DESC LIKE '%' || ? || '%')"
                ' When a search is given, this is the only parameter, so its position is always
                ' first.
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "ORDER BY PATTYPE.PTC_DESC ASC   "
            ' ROWNUM wraps the sorted query so that the first 50 types by PTC_DESC are kept.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns active entries from the vw_PRODESCRIPTION view for one outlet code, sorted by
    ''' description. There is no ROWNUM cap, so every matching row is returned.
    ''' </summary>
    Public Function GetCommonHeadsDescriptions(ByVal oucode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = "  SELECT PD_CODE, "
            loSQL += "         PDC_DESC, "
            loSQL += "         PDC_ALIAS, "
            loSQL += "         PDN_RATE "
            loSQL += "    FROM vw_PRODESCRIPTION "
            loSQL += "   WHERE (PDC_STATUS = 'Y') AND ou_code = ? "
            ' The outlet code is the first positional parameter. A Nothing value becomes an empty
            ' string.
            loDBCmd.Parameters.AddWithValue("oucode", If(oucode, ""))
            If searchVal.Trim.Length > 0 Then
                ' The search column is qualified with the view name because the query reads only
                ' from that view.
                loSQL += " AND (vw_PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            ' Without the ROWNUM wrapper this ORDER BY is the final clause, so the full sorted
            ' result reaches the DataTable.
            loSQL += "ORDER BY pdc_Desc "

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns every active PROCATEGORY row (code, description, alias) sorted by description. It
    ''' has no site filter and no row cap.
    ''' </summary>
    Public Function GetOpSurgerySettingsDescriptions(Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = "  SELECT " & """PROCATEGORY"".""PC_CODE"", "
            loSQL += "         " & """PROCATEGORY"".""PCC_DESC"", "
            loSQL += "         " & """PROCATEGORY"".""PCC_ALIAS"" "
            loSQL += "    FROM " & """PROCATEGORY""" & " "
            loSQL += "   WHERE (PROCATEGORY.PCC_STATUS = 'Y') "
            If searchVal.Trim.Length > 0 Then
                ' The substring search runs against PCC_DESC, with the same upper-casing and comma
                ' replacement.
                loSQL += " AND (PROCATEGORY.PCC_DESC LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "ORDER BY " & """PROCATEGORY"".""PCC_DESC""" & " ASC" & "   "

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns all active nationalities (name and alias), sorted by NCC_NATION, with no row cap.
    ''' </summary>
    Public Function GetNationality(Optional ByVal searchVal As String = "") As DataTable
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()

            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT " & """NATIONALITY"".""NCC_NATION""," & "              " & """NATIONALITY"".""NCC_ALIAS""         "
            ' nvl maps a NULL ncc_active to 'N', so rows with no active flag are excluded along
            ' with those explicitly inactive.
            loSQL += "  FROM " & """NATIONALITY""" & "     where  nvl(ncc_active,'N')='Y'   "
            If searchVal.Trim.Length > 0 Then
                ' The search matches NCC_ALIAS, not the NCC_NATION column used for sorting. A
                ' search text can therefore return nations whose names do not contain it.
                loSQL += " AND (NATIONALITY.NCC_ALIAS LIKE '%' || ? || '%')"
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += " ORDER BY NCC_NATION    "

            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Gets the scheme.
    ''' </summary>
    ''' <param name="searchVal">The search val.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetScheme(Optional ByVal searchVal As String = "") As DataTable
        ' Active SCHEMEMAST rows, at most 50, sorted by SCC_DESC. The AND needs no parentheses
        ' because this is the only extra condition.
        Dim appset As New AppSettings
        Dim loDBConn As OleDb.OleDbConnection
        Dim loDBCmd As New OleDb.OleDbCommand
        loDBConn = New OleDb.OleDbConnection
        Dim loSQL As String = ""
        Dim dt As New DataTable
        Try
            loDBConn.ConnectionString = appset.GetConnectionString()
            loDBConn.Open()
            loDBCmd.Connection = loDBConn
            loSQL = " SELECT SC_CODE,SCC_DESC,SCC_ALIAS FROM SCHEMEMAST WHERE SCC_STATUS ='Y'"
            If searchVal.Trim.Length > 0 Then
                loSQL += "  AND SCC_DESC LIKE '%' || ? || '%'"
                ' The search is the only placeholder, so no parameters are bound when searchVal is
                ' blank.
                loDBCmd.Parameters.AddWithValue("searchVal", searchVal.ToUpper().Replace(",", " "))
            End If
            loSQL += "  order by SCC_DESC    "
            ' Oracle numbers rows before ordering at one level, so the sort sits inside and the
            ' ROWNUM filter outside.
            loSQL = "SELECT * FROM (" & loSQL & ") WHERE ROWNUM <= 50"
            loDBCmd.CommandText = loSQL

            Using oReader As OleDbDataReader = loDBCmd.ExecuteReader()
                ' The rows are fully loaded here, before the reader closes and the Finally block
                ' disposes the connection.
                dt.Load(oReader)
            End Using
            Return dt
        Catch ex As Exception
            ' As in the other lookups, the log line reads HttpContext.Current's request URL
            ' alongside the class and method names.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & (ex.Message) & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is preserved as InnerException of the generic one thrown to
            ' the caller.
            Throw New Exception("Failed ", ex)
        Finally
            ' The command and connection are disposed whether the query succeeded or threw.
            loDBCmd.Dispose()
            loDBConn.Dispose()

        End Try
    End Function


End Class
