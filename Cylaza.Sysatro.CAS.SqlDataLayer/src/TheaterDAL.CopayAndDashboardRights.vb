' Reads theatre booking timestamps, doctor copay figures, user group keys and dashboard settings
' from an Oracle database through OleDb, and saves per-group dashboard rights with an audit entry.
' Every method opens its own connection from AppSettings.GetConnectionString and builds SQL text
' with positional ? placeholders. Parameters are added in exactly the order the placeholders
' appear, since OleDb binds by position and ignores the names. Readers load into a DataTable that
' is returned to the caller. On an exception inside its Try, a method logs through SaveTextToFile
' with the current request URL and returns Nothing or False instead of throwing.
' GetDashboardSettings reads the DASHBOARDRIGHTS rows that SaveDashboardRights writes.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbConnection
Imports System.Web
Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns one timestamp column and one user column from THEATBOOK for the booking serial,
    ''' choosing the pair by status: status 3 reads the surgery-start pair and 7 the
    ''' surgery-completed pair. Status 0 also joins USERS to add the user's name in initial
    ''' capitals, and 1, 2 and 4 all read the arrival pair.
    ''' </summary>
    Public Function TimePathByStatus(ByVal TheatBookSlno As String, ByVal TimePathStatus As String) As DataTable
        Dim dt As New DataTable : Dim Obj As New AppSettings : Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection : Dim strQuery As String = ""
        Try
            Con.ConnectionString = Obj.GetConnectionString() : Con.Open() : Cmd.Connection = Con
            ' Select Case compares the String status with Integer cases by numeric conversion, so
            ' "3" matches Case 3. Text that is not numeric throws inside the Try and ends in the
            ' logged Nothing return.
            Select Case TimePathStatus
                Case 0
                    strQuery = " SELECT TBD_ARRIVEDON,TBC_ARRIVEDBY, INITCAP (USERS.USC_NAME) USERNAME   FROM THEATBOOK, USERS  "
                    strQuery &= "WHERE THEATBOOK.TBC_ARRIVEDBY = USERS.US_CODE AND TB_SLNO = ? "
                Case 1
                    strQuery = " SELECT TBD_ARRIVEDON,TBC_ARRIVEDBY FROM THEATBOOK WHERE TB_SLNO = ?"
                Case 2
                    strQuery = " SELECT TBD_ARRIVEDON,TBC_ARRIVEDBY FROM THEATBOOK WHERE TB_SLNO = ?"
                Case 3
                    strQuery = "  SELECT TBD_SURGSTARTEDON,TBC_SURGSTARTEDBY  FROM THEATBOOK WHERE TB_SLNO = ?"
                Case 4
                    strQuery = " SELECT TBD_ARRIVEDON,TBC_ARRIVEDBY FROM THEATBOOK WHERE TB_SLNO = ?"
                Case 5
                    strQuery = "SELECT TBD_ANAESTARTEDON,TBC_ANAESTARTEDBY  FROM THEATBOOK WHERE TB_SLNO =  ?"
                Case 6
                    strQuery = "SELECT TBD_FULLYANAESON,TBC_FULLYANAESBY  FROM THEATBOOK WHERE TB_SLNO =  ?"
                Case 7
                    strQuery = "SELECT TBD_SURGCOMPLETEDON,TBC_SURGCOMPLETEDBY  FROM THEATBOOK WHERE TB_SLNO =  ?"
                Case 8
                    strQuery = "SELECT TBD_POSTOPENTRY,TBC_POSTOPUSBY  FROM THEATBOOK WHERE TB_SLNO =  ?"
                ' An unmatched status leaves strQuery empty, so the reader call below fails and
                ' the method logs and returns Nothing rather than an empty table.
                Case Else
                    Console.WriteLine("You typed something else")
            End Select
            Cmd.CommandText = strQuery
            ' A Nothing serial is sent as DBNull, and TB_SLNO = NULL matches no row, so the result
            ' is an empty table.
            Cmd.Parameters.AddWithValue("TB_SLNO", If(CObj(TheatBookSlno), DBNull.Value))
            ' Load copies all rows before the Using block closes the reader, so the returned table
            ' stays usable after Finally disposes the connection.
            Using dr As OleDbDataReader = Cmd.ExecuteReader : dt.Load(dr) : End Using : Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this path, like the same logging
            ' in the other methods, expects to run inside a web request.
            Obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
               & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return statements as well, so the connection is released on
            ' both the success and the failure path.
            Cmd.Dispose() : Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gives a copay percent and a copay amount for an inpatient surgery, with the amount computed
    ''' in SQL as scheme amount times percent over 100: an SRN_AMOUNT of 5000 with a 10 percent
    ''' copay yields 500. The scheme amount comes from SUROPERATIONSCHEME, matched on all four of
    ''' RcCode, ScCode, SurgCode and MH_CODE.
    ''' </summary>
    Public Function GetIPDoctorsCopayDetails(ByVal RcCode As String, ByVal SurgCode As String, ByVal MH_CODE As String, ByVal ScCode As String, ByVal InsSlno As String) As DataTable
        Dim dt As New DataTable : Dim Obj As New AppSettings
        Dim Cmd As New OleDbCommand : Dim Con As New OleDbConnection : Dim StrQuery As String = ""
        Try
            Con.ConnectionString = Obj.GetConnectionString() : Con.Open() : Cmd.Connection = Con
            ' A non-blank insurance serial takes the percent from the patient's insurance record
            ' (IP_COPAYMENTPER); otherwise it comes from the surgery master scheme's
            ' SRN_DOCCOPAYPER. InsSlno must not be Nothing, because Trim on it would throw and the
            ' method would return Nothing.
            If InsSlno.Trim.Length > 0 Then
                ' NVL makes a missing percent count as 0, which gives an amount of 0. If the
                ' subquery finds no scheme row, its result is NULL and so is CopayAmount; if it
                ' finds more than one row, Oracle raises an error that ends in the logged Nothing.
                StrQuery = "SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) COPAYMENTPER ,(((SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                StrQuery &= "                 FROM SUROPERATIONSCHEME "
                StrQuery &= "  WHERE     SUROPERATIONSCHEME.RC_CODE = ?"
                ' Each AddWithValue sits right after the fragment holding its placeholder, which
                ' keeps parameter order equal to placeholder order. Moving a fragment without its
                ' parameter would bind values to the wrong columns.
                Cmd.Parameters.AddWithValue("RC_CODE", RcCode.Trim)
                StrQuery &= "        AND SUROPERATIONSCHEME.SC_CODE = ?"
                Cmd.Parameters.AddWithValue("SC_CODE", ScCode.Trim)
                StrQuery &= "        AND SUROPERATIONSCHEME.SR_CODE = ?"
                Cmd.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                StrQuery &= "        AND SUROPERATIONSCHEME.SRC_MHCODE = ? )* NVL (PATINSURANCE.IP_COPAYMENTPER, 0))/100) CopayAmount  "
                Cmd.Parameters.AddWithValue("SRC_MHCODE", MH_CODE.Trim)
                StrQuery &= "                FROM PATINSURANCE  "
                StrQuery &= "               WHERE PATINSURANCE.INS_SLNO = ? and PTC_MHCODE =?"
                Cmd.Parameters.AddWithValue("INS_SLNO", InsSlno.Trim)
                ' This hospital code is bound as passed, without Trim, while the subquery's copy
                ' of it is trimmed.
                Cmd.Parameters.AddWithValue("PTC_MHCODE", MH_CODE)
            Else
                ' Without insurance, the row comes from SURMASTSCHEME matched on surgery, scheme
                ' and hospital code. This branch therefore binds seven values: four for the
                ' subquery, then three for the outer WHERE.
                StrQuery = "SELECT NVL (SRN_DOCCOPAYPER, 0) COPAYMENTPER ,(((SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                StrQuery &= "                 FROM SUROPERATIONSCHEME "
                StrQuery &= "  WHERE     SUROPERATIONSCHEME.RC_CODE = ?"
                Cmd.Parameters.AddWithValue("RC_CODE", RcCode.Trim)
                StrQuery &= "        AND SUROPERATIONSCHEME.SC_CODE = ?"
                Cmd.Parameters.AddWithValue("SC_CODE", ScCode.Trim)
                StrQuery &= "        AND SUROPERATIONSCHEME.SR_CODE = ?"
                Cmd.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                StrQuery &= "        AND SUROPERATIONSCHEME.SRC_MHCODE = ? )* NVL (SRN_DOCCOPAYPER, 0))/100) CopayAmount  "
                Cmd.Parameters.AddWithValue("SRC_MHCODE", MH_CODE.Trim)
                StrQuery &= "                FROM SURMASTSCHEME "
                StrQuery &= "               WHERE     sr_code = ? "
                Cmd.Parameters.AddWithValue("sr_code", SurgCode.Trim)
                StrQuery &= "                     AND sc_code  = ? "
                Cmd.Parameters.AddWithValue("sc_code", ScCode.Trim)
                StrQuery &= "                     AND SRC_MHCODE = ? "
                ' OleDb ignores parameter names, so repeating the hospital code under another name
                ' is only a label; what matters is that it is the seventh value added.
                Cmd.Parameters.AddWithValue("SRC_MHCODE2", MH_CODE.Trim)
            End If
            Cmd.CommandText = StrQuery
            Using dr As OleDbDataReader = Cmd.ExecuteReader : dt.Load(dr) : End Using : Return dt
        Catch ex As Exception
            Obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
             & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Outpatient counterpart of GetIPDoctorsCopayDetails: the scheme amount comes from
    ''' OPSUROPERATIONSCHEME, matched without an RC code and on OSC_MHCODE, and the insured percent
    ''' is OP_COPAYMENTPER. For example, an amount of 1200 with a 25 percent copay gives 300.
    ''' </summary>
    Public Function GetOPDoctorsCopayDetails(ByVal SurgCode As String, ByVal MH_CODE As String, ByVal ScCode As String, ByVal InsSlno As String) As DataTable
        Dim dt As New DataTable : Dim Obj As New AppSettings
        Dim Cmd As New OleDbCommand : Dim Con As New OleDbConnection : Dim StrQuery As String = ""
        Try
            Con.ConnectionString = Obj.GetConnectionString() : Con.Open() : Cmd.Connection = Con
            ' The insured branch binds five values in order: scheme code, surgery code and
            ' hospital code for the subquery, then the insurance serial and the untrimmed hospital
            ' code for PATINSURANCE.
            If InsSlno.Trim.Length > 0 Then
                StrQuery = "SELECT NVL (PATINSURANCE.OP_COPAYMENTPER, 0) COPAYMENTPER ,(((SELECT NVL (OPSUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                StrQuery &= "                 FROM OPSUROPERATIONSCHEME "
                StrQuery &= "  WHERE    OPSUROPERATIONSCHEME.SC_CODE = ?"
                Cmd.Parameters.AddWithValue("SC_CODE", ScCode.Trim)
                StrQuery &= "        AND OPSUROPERATIONSCHEME.SR_CODE = ?"
                Cmd.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                StrQuery &= "        AND OPSUROPERATIONSCHEME.OSC_MHCODE = ?  "
                Cmd.Parameters.AddWithValue("OSC_MHCODE", MH_CODE.Trim)
                StrQuery &= "         ) * NVL (PATINSURANCE.OP_COPAYMENTPER, 0))/100) CopayAmount  "
                StrQuery &= "                FROM PATINSURANCE  "
                StrQuery &= "               WHERE PATINSURANCE.INS_SLNO = ? and PTC_MHCODE =?"
                Cmd.Parameters.AddWithValue("INS_SLNO", InsSlno.Trim)
                Cmd.Parameters.AddWithValue("PTC_MHCODE", MH_CODE)
            Else
                ' The uninsured branch binds six values: three for the subquery, then surgery,
                ' scheme and hospital code again for SURMASTSCHEME.
                StrQuery = "SELECT NVL (SRN_DOCCOPAYPER, 0) COPAYMENTPER ,(((SELECT NVL (OPSUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                StrQuery &= "                 FROM OPSUROPERATIONSCHEME "
                StrQuery &= "  WHERE    OPSUROPERATIONSCHEME.SC_CODE = ?"
                Cmd.Parameters.AddWithValue("SC_CODE", ScCode.Trim)
                StrQuery &= "        AND OPSUROPERATIONSCHEME.SR_CODE = ?"
                Cmd.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                StrQuery &= "        AND OPSUROPERATIONSCHEME.OSC_MHCODE = ?  "
                Cmd.Parameters.AddWithValue("OSC_MHCODE", MH_CODE.Trim)
                StrQuery &= "         ) * NVL (SURMASTSCHEME.SRN_DOCCOPAYPER, 0))/100) CopayAmount  "
                StrQuery &= "                FROM SURMASTSCHEME "
                StrQuery &= "               WHERE     sr_code = ? "
                Cmd.Parameters.AddWithValue("sr_code", SurgCode.Trim)
                StrQuery &= "                     AND sc_code  = ? "
                Cmd.Parameters.AddWithValue("sc_code", ScCode.Trim)
                StrQuery &= "                     AND SRC_MHCODE =?"
                Cmd.Parameters.AddWithValue("SRC_MHCODE", MH_CODE.Trim)

            End If
            Cmd.CommandText = StrQuery
            Using dr As OleDbDataReader = Cmd.ExecuteReader : dt.Load(dr) : End Using : Return dt
        Catch ex As Exception
            Obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
             & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up a user's group key, choosing the source table by a hospital-wide flag that is read
    ''' first.
    ''' </summary>
    Public Function GetgroupCodeForUser(ByVal UserCode As String, ByVal MhCode As String) As DataTable
        Dim Obj As New AppSettings : Dim Cmd As New OleDbCommand : Dim Con As New OleDbConnection
        Dim strSql As String = "" : Dim exeScalar As String = "" : Dim dt As New DataTable
        Try
            Con.ConnectionString = Obj.GetConnectionString() : Con.Open()
            Cmd.Connection = Con : strSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            ' ExecuteScalar returns the first column of the first HOSPITAL row. Convert.ToString
            ' turns Nothing or DBNull into an empty string, so a missing flag is treated like any
            ' value other than "Y".
            Cmd.CommandText = strSql : Dim Result As Object = Convert.ToString(Cmd.ExecuteScalar)
            ' With the flag at "Y", a user's group depends on the hospital code (USERCLINICS);
            ' otherwise there is one key per user in USERS and MhCode is not used. The flag query
            ' took no parameters, so adding them here binds correctly.
            If Result = "Y" Then
                strSql = "SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE=? AND MH_CODE=?"
                Cmd.Parameters.AddWithValue("US_CODE", If(CObj(UserCode), DBNull.Value))
                Cmd.Parameters.AddWithValue("MH_CODE", If(CObj(MhCode), DBNull.Value))
            Else
                strSql = "SELECT GRP_KEY FROM USERS WHERE US_CODE=?"
                Cmd.Parameters.AddWithValue("US_CODE", If(CObj(UserCode), DBNull.Value))
            End If

            Cmd.CommandText = strSql
            Using DR As OleDbDataReader = Cmd.ExecuteReader : dt.Load(DR) : End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            Obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
            & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the active dashboards of one module that a user group has rights to. Each row carries
    ''' the group's own order, graph type and dimension where set, and the master defaults where
    ''' those are null.
    ''' </summary>
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Dim Obj As New AppSettings : Dim Cmd As New OleDbCommand : Dim Con As New OleDbConnection
        Dim strSql As String = "" : Dim exeScalar As String = "" : Dim dt As New DataTable
        Try
            Con.ConnectionString = Obj.GetConnectionString() : Con.Open()
            Cmd.Connection = Con
            strSql = " SELECT DASHBOARDMASTER.DB_CODE, "
            strSql &= "       DASHBOARDMASTER.DBC_DISPLAYNAME, "
            strSql &= "       DASHBOARDMASTER.DBC_DASHBOARDNOTE, "
            ' DASHBOARDNAOTES joins the display name and the note with CHR(10), a line feed, so
            ' the caller gets both as one two-line text.
            strSql &= "       (   DASHBOARDMASTER.DBC_DISPLAYNAME "
            strSql &= "        || CHR (10) "
            strSql &= "        || DASHBOARDMASTER.DBC_DASHBOARDNOTE) "
            strSql &= "          DASHBOARDNAOTES, "
            ' NVL falls back to the master default only when the rights row exists with a null
            ' column. The inner join below drops dashboards that have no rights row for the group
            ' at all.
            strSql &= "       NVL (DASHBOARDRIGHTS.DRN_DISPLAYORDER, "
            strSql &= "            DASHBOARDMASTER.DBN_DEFAULTORDER) "
            strSql &= "          DISPLAYORDER, "
            strSql &= "       NVL (DASHBOARDRIGHTS.DRC_GRAPHTYPE, "
            strSql &= "            DASHBOARDMASTER.DBC_DEFAULTGRAPHTYPE) "
            strSql &= "          GRAPHTYPE, "
            strSql &= "       NVL (DASHBOARDRIGHTS.DRC_GRAPHDIMENSION, "
            strSql &= "            DASHBOARDMASTER.DBC_GRAPHDIMENSION) "
            strSql &= "          GRAPHDIMENSION, "
            strSql &= "          DBC_UNIQUEID "
            strSql &= "  FROM DASHBOARDMASTER, DASHBOARDRIGHTS "
            strSql &= " WHERE     DASHBOARDMASTER.DB_CODE = DASHBOARDRIGHTS.DB_CODE "
            strSql &= "       AND DASHBOARDRIGHTS.UG_KEY = ? "
            Cmd.Parameters.AddWithValue("UG_KEY", If(CObj(UserGrp), DBNull.Value))
            strSql &= "       AND DASHBOARDMASTER.CMODULE = ? "
            Cmd.Parameters.AddWithValue("CMODULE", If(CObj(CModule), DBNull.Value))
            ' A null DBC_ACTIVE counts as 'N', so only dashboards explicitly marked 'Y' are
            ' returned.
            strSql &= "       AND NVL (DASHBOARDMASTER.DBC_ACTIVE, 'N') = 'Y' "
            ' ORDER BY 5 sorts by the fifth select item, DISPLAYORDER. Adding or removing a column
            ' before it changes which value the rows are sorted on.
            strSql &= "       ORDER BY  5 "

            Cmd.CommandText = strSql
            Using DR As OleDbDataReader = Cmd.ExecuteReader : dt.Load(DR) : End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            Obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
          & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose() : Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes dashboard rights for user groups inside one transaction and appends an APPLOG audit
    ''' row, returning True on commit and False after rollback. Type "Add" only inserts. "Edit"
    ''' first removes the group's existing rights on CModule's dashboards and then inserts the list,
    ''' so the list must hold the complete new set.
    ''' </summary>
    Public Function SaveDashboardRights(ByVal LstDashboardDto As List(Of TheatreDasboardRightsDto), ByVal Type As String, Optional ByVal CModule As String = "TH")

        Dim Obj As New AppSettings : Dim Con As New OleDbConnection : Dim Cmd As New OleDbCommand
        Dim Trans As OleDbTransaction : Dim strSql As String = ""
        Dim exeScalar As Object : Dim ExeNonQuery As Integer : ExeNonQuery = 0
        ' The connection and transaction are opened before Try, so a failure here is neither
        ' logged nor turned into False but propagates to the caller.
        Con.ConnectionString = Obj.GetConnectionString() : Con.Open() : Cmd.Connection = Con
        Trans = Con.BeginTransaction : Cmd.Transaction = Trans
        Try
            If Type = "Add" Then
                For Each item In LstDashboardDto
                    Dim X As TheatreDasboardRightsDto = item
                    strSql = " INSERT INTO DASHBOARDRIGHTS (DB_CODE, "
                    strSql &= "                       UG_KEY, "
                    strSql &= "                       DRN_DISPLAYORDER, "
                    strSql &= "                       DRC_GRAPHTYPE, "
                    strSql &= "                       DRC_GRAPHDIMENSION) "
                    strSql &= "     VALUES (?, "
                    strSql &= "             ?, "
                    strSql &= "             ?, "
                    strSql &= "             ?, "
                    strSql &= "             ?) "
                    Cmd.CommandText = strSql
                    ' The same command is reused for every statement, so its parameters are
                    ' cleared before each one; otherwise earlier values would be bound first.
                    Cmd.Parameters.Clear()
                    ' DTO fields that are Nothing are stored as DBNull, which GetDashboardSettings
                    ' later replaces with the master defaults through NVL.
                    Cmd.Parameters.AddWithValue("DB_CODE", If(CObj(X.DSlno), DBNull.Value))
                    Cmd.Parameters.AddWithValue("UG_KEY", If(CObj(X.GrpKey), DBNull.Value))
                    Cmd.Parameters.AddWithValue("DRN_DISPLAYORDER", If(CObj(X.DispOrder), DBNull.Value))
                    Cmd.Parameters.AddWithValue("DRC_GRAPHTYPE", If(CObj(X.GrpType), DBNull.Value))
                    Cmd.Parameters.AddWithValue("DRC_GRAPHDIMENSION", If(CObj(X.GrpDimension), DBNull.Value))
                    ExeNonQuery = Cmd.ExecuteNonQuery
                    X = Nothing
                Next
            ElseIf Type = "Edit" Then
                ' VB indexing on a query takes the first distinct group key only, so the delete
                ' and the audit entry cover one group while each insert uses its own item's key;
                ' the list is expected to hold a single group. An empty list gives the key 0 here.
                Dim GrpKey As String = LstDashboardDto.Select(Function(d) d.GrpKey).Distinct()(0).ToString
                ' The count limits the delete to the group's rights on dashboards of this module,
                ' leaving its rights for other modules untouched.
                strSql = "SELECT COUNT(*) FROM DASHBOARDRIGHTS "
                strSql &= "     WHERE  "
                strSql &= "           UG_KEY  = ?  AND "
                strSql &= "           DB_CODE IN( SELECT DB_CODE FROM DASHBOARDMASTER WHERE CMODULE=?) "
                Cmd.CommandText = strSql
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("UG_KEY", GrpKey.Trim)
                Cmd.Parameters.AddWithValue("CMODULE", If(CObj(CModule), DBNull.Value))
                exeScalar = Cmd.ExecuteScalar
                ' exeScalar is an Object compared late-bound; a count of 0 skips the delete, which
                ' would have removed nothing anyway.
                If exeScalar > 0 Then
                    strSql = ""
                    strSql = " DELETE FROM DASHBOARDRIGHTS   "
                    strSql &= "     WHERE  "
                    strSql &= "           UG_KEY  = ?  AND "
                    strSql &= "           DB_CODE IN( SELECT DB_CODE FROM DASHBOARDMASTER WHERE CMODULE=?) "
                    Cmd.CommandText = strSql
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("UG_KEY", GrpKey.Trim)
                    Cmd.Parameters.AddWithValue("CMODULE", If(CObj(CModule), DBNull.Value))
                    ExeNonQuery = Cmd.ExecuteNonQuery
                End If
                For Each item In LstDashboardDto
                    Dim X As TheatreDasboardRightsDto = item
                    strSql = ""
                    strSql = " INSERT INTO DASHBOARDRIGHTS (DB_CODE, "
                    strSql &= "                       UG_KEY, "
                    strSql &= "                       DRN_DISPLAYORDER, "
                    strSql &= "                       DRC_GRAPHTYPE, "
                    strSql &= "                       DRC_GRAPHDIMENSION) "
                    strSql &= "     VALUES (?, "
                    strSql &= "             ?, "
                    strSql &= "             ?, "
                    strSql &= "             ?, "
                    strSql &= "             ?) "
                    Cmd.CommandText = strSql
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("DB_CODE", If(CObj(X.DSlno), DBNull.Value))
                    Cmd.Parameters.AddWithValue("UG_KEY", If(CObj(X.GrpKey), DBNull.Value))
                    Cmd.Parameters.AddWithValue("DRN_DISPLAYORDER", If(CObj(X.DispOrder), DBNull.Value))
                    Cmd.Parameters.AddWithValue("DRC_GRAPHTYPE", If(CObj(X.GrpType), DBNull.Value))
                    Cmd.Parameters.AddWithValue("DRC_GRAPHDIMENSION", If(CObj(X.GrpDimension), DBNull.Value))
                    Dim RetValue1 As Integer = Cmd.ExecuteNonQuery
                    X = Nothing
                Next
            End If

            ' Only the first distinct group key goes into the audit text, so an Add list spanning
            ' several groups is logged under one of them.
            Dim GrpKeyApp As String = LstDashboardDto.Select(Function(d) d.GrpKey).Distinct()(0).ToString
            ' The audit row is written in the same transaction, so if it fails the rights changes
            ' above are rolled back too.
            strSql = " INSERT INTO APPLOG (APC_MODULE, "
            strSql &= "                    APD_DATE, "
            strSql &= "                    APC_DOCNO, "
            strSql &= "                    APD_DOCDATE, "
            strSql &= "                    APC_TYPE, "
            strSql &= "                    APC_BEFORE, "
            strSql &= "                    APC_ACTION, "
            strSql &= "                    APC_AFTER, "
            strSql &= "                    PT_NO, "
            strSql &= "                    US_CODE, "
            strSql &= "                    APC_REASON, "
            strSql &= "                    CREATED_US_CODE) "
            ' The module column is always 'TH', whatever CModule was passed.
            strSql &= "     VALUES ('TH', "
            strSql &= "             SYSDATE, "
            strSql &= "             '', "
            strSql &= "        sysdate, "
            strSql &= "             'Theatre Dashboard Settings', "
            ' Only "Add" and "Edit" append the before and after fragments and their two
            ' parameters. Any other Type leaves the VALUES list two short of the twelve columns,
            ' so the insert fails and the method rolls back and returns False.
            If Type = "Add" Then
                strSql &= "             'Theatre Dashboard Settings Added   User Group : ' || ?, "
            ElseIf Type = "Edit" Then
                strSql &= "             'Theatre Dashboard Settings Edited  User Group : ' || ?, "
            End If
            strSql &= "             'M', "
            If Type = "Add" Then
                strSql &= "             'Theatre Dashboard Settings Added  User Group : ' || ?, "
            ElseIf Type = "Edit" Then
                strSql &= "             'Theatre Dashboard Settings Edited  User Group : ' || ?, "
            End If

            strSql &= "             '', "
            strSql &= "             ?, "
            strSql &= "             '', "
            strSql &= "             ?) "
            Cmd.CommandText = strSql
            Cmd.Parameters.Clear()
            If Type = "Add" OrElse Type = "Edit" Then
                ' Parameters follow placeholder order: the group key for APC_BEFORE, the same key
                ' for APC_AFTER, then the session user twice.
                Cmd.Parameters.AddWithValue("APC_BEFORE", GrpKeyApp.Trim)
                Cmd.Parameters.AddWithValue("APC_AFTER", GrpKeyApp.Trim)
            End If
            ' A missing "UserCode" session entry is stored as DBNull. This line needs an HTTP
            ' session, and an exception here also rolls back.
            Cmd.Parameters.AddWithValue("US_CODE", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
            Cmd.Parameters.AddWithValue("CREATED_US_CODE", If(HttpContext.Current.Session("UserCode"), DBNull.Value))

            Cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            ' Rollback undoes the delete together with the inserts, so an Edit that fails part-way
            ' never leaves the group with its old rights removed and no new ones.
            Trans.Rollback()
            Obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
             & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Con.Close() : Cmd.Dispose() : Con.Dispose()
        End Try
    End Function
End Class
