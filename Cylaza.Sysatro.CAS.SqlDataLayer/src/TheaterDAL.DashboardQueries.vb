' Reads theatre dashboard data for Theaterdashboard.aspx from an Oracle-style database through
' OleDb and returns each result as a DataTable. Every method follows the same path: open a new
' connection from AppSettings.GetConnectionString, build the SQL text, bind values to positional ?
' markers in the order they appear, load the reader into a new DataTable and close. On any
' exception the method logs the method name, the message and the current request URL through
' AppSettings.SaveTextToFile, then returns Nothing. Callers must therefore tell a failed query
' (Nothing) apart from one with no rows (an empty table). No state is shared between calls, and
' each call creates and disposes its own connection and command.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.CoreLogic
Imports System.Web

Partial Public Class TheaterDAL

#Region "Dashboard for Theaterdashboard.aspx"
    ''' <summary>
    ''' Lists the active dashboard panels for one module, ordered by DBN_DEFAULTORDER. A null
    ''' ModuleName is sent as an empty string.
    ''' </summary>
    Public Function GetDashboardMaster(ModuleName As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql, sCondition As String
        sSql = ""
        sCondition = ""
        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " SELECT DB_CODE, "
            sSql += "         DBC_DISPLAYNAME, "
            sSql += "         DBC_DASHBOARDNOTE, DBC_UNIQUEID, "
            ' Joins the display name and the note with CHR(10), a line feed, into one column. The
            ' result column is named exactly DASHBOARDNAOTES, as spelled here.
            sSql += "         (DBC_DISPLAYNAME || CHR (10) || DBC_DASHBOARDNOTE) DASHBOARDNAOTES, "
            sSql += "         DBN_DEFAULTORDER DISPLAYORDER, "
            sSql += "         DBC_DEFAULTGRAPHTYPE GRAPHTYPE, "
            sSql += "         DBC_GRAPHDIMENSION GRAPHDIMENSION"
            sSql += "    FROM DASHBOARDMASTER "
            ' NVL turns a null DBC_ACTIVE into 'N', so only rows explicitly flagged 'Y' are
            ' returned.
            sSql += "   WHERE CMODULE = ? AND NVL (DBC_ACTIVE, 'N') = 'Y' "
            sSql += "ORDER BY DBN_DEFAULTORDER "
            ' OleDb binds ? markers by position, not by name. This is the only marker, so the "?"
            ' name plays no part.
            oCmd.Parameters.AddWithValue("?", If(ModuleName, ""))
            oCmd.CommandText = sSql

            ' DataTable.Load builds its columns from the reader's schema, so the table's column
            ' names are the SQL aliases above.
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using
            oConn.Close()
            Return DsData
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request.RawUrl, so this path expects to run
            ' inside a web request. The exception is not rethrown after logging.
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, tells the caller that the query failed.
            Return Nothing
        Finally
            ' Disposing the connection also closes it. This covers the exception path, where the
            ' Close in the Try block is skipped.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts active and cancelled bookings per active theatre for one MH code, over the period
    ''' chosen by Type. Each booking row adds 1 to at most one of SBOOKING or SCANCEL: a null or 'N'
    ''' TB_CANCEL counts as a booking, 'Y' counts as a cancellation, and any other value counts
    ''' toward neither.
    ''' </summary>
    Public Function GetTheatreBookingAndCancelDashBoardData(MhCode As String, Type As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql, sCondition As String
        sSql = ""
        sCondition = ""
        Try

            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " SELECT SUM(CASE WHEN  NVL(THEATBOOK.TB_CANCEL,'N')='N'  THEN 1 ELSE 0 END) SBOOKING,    "
            sSql += " SUM(CASE WHEN  NVL(THEATBOOK.TB_CANCEL,'N')='Y'  THEN 1 ELSE 0 END) SCANCEL, "
            sSql += " THEATBOOK.TH_CODE, INITCAP(THEATRE.THC_DESC) THC_DESC "
            ' The join is written in the WHERE clause. Only theatres with THC_STATUS 'Y' are
            ' counted, and bookings without a date are dropped before any period filter applies.
            sSql += " FROM THEATBOOK, THEATRE WHERE THEATBOOK.TH_CODE= THEATRE.TH_CODE AND THEATRE.THC_STATUS='Y' "
            sSql += " AND  THEATBOOK.TBD_DATE  IS NOT NULL "
            ' Type picks an inclusive day range ending today, compared with TRUNC so the time of
            ' day is ignored. 'D' is today only. 'W' spans SYSDATE-7 to today, which is 8 calendar
            ' days: run on the 15th, it covers the 8th to the 15th. 'M' spans 31 days. Any other
            ' value, including lower case or Nothing, adds no date condition and so counts every
            ' dated booking.
            Select Case Type
                Case "D"
                    sSql += "                   AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += "                          TRUNC (SYSDATE) "
                    sSql += "                   AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "M"
                    sSql += "                   AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += "                          TRUNC (SYSDATE - 30) "
                    sSql += "                   AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sSql += "                   AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += "                          TRUNC (SYSDATE - 7) "
                    sSql += "                   AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
            End Select
            ' The date clauses add no markers, so this ? is always the only one and binds to
            ' MhCode whatever Type is.
            sSql += "                   AND THEATBOOK.TBC_MHCODE = ? "
            ' THC_DESC is in the GROUP BY because it is selected. Rows are ordered by most
            ' bookings first, then most cancellations, then theatre name as the tie-break.
            sSql += " GROUP BY THEATBOOK.TH_CODE, THEATRE.THC_DESC  ORDER BY SBOOKING desc, SCANCEL desc, THEATRE.THC_DESC asc"
            oCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            oCmd.CommandText = sSql

            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using

            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts non-cancelled bookings per surgery description for one MH code and period, highest
    ''' count first. The SQL sets no row limit, so every description group is returned.
    ''' </summary>
    Public Function GetTOP10Surgeries(MHCode As String, Type As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql As String
        sSql = ""

        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = "SELECT SURMAST.SRC_DESC, COUNT (*) CNT "
            sSql += "FROM THEATBOOK, SURMAST "
            ' This is an inner join, so bookings whose SR_CODE has no SURMAST row are not counted.
            sSql += "WHERE THEATBOOK.SR_CODE = SURMAST.SR_CODE "
            sSql += " AND THEATBOOK.TBC_MHCODE=? AND NVL(THEATBOOK.TB_CANCEL,'N')='N' "
            ' Uses the same period rules as the booking summary: 'D' is today, 'W' is eight days,
            ' 'M' is thirty-one days, and any other value sets no date limit.
            Select Case Type
                Case "D"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "M"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE - 30) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE - 7) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
            End Select

            ' Grouping by description alone merges different surgery codes that share the same
            ' SRC_DESC into one count.
            sSql += "GROUP BY SURMAST.SRC_DESC "
            sSql += "ORDER BY CNT DESC, SURMAST.SRC_DESC ASC "

            ' The parameter is added after the SQL is built. It still matches the single ? in the
            ' TBC_MHCODE condition because the date clauses bind nothing.
            oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            oCmd.CommandText = sSql
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using

            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close on an already closed connection has no effect, so running it after the Close
            ' on the success path raises no error.
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            ClsAppSettings = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts non-cancelled bookings per diagnosis code for one MH code and period, ordered by
    ''' count and then by description.
    ''' </summary>
    Public Function GetDiagnosisWiseSurgeryDetails(MHCode As String, Type As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql As String
        sSql = ""

        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = "SELECT THEATBOOK.IC_CODE, ICDSCODES.ICC_DESC, ICDSCODES.ICC_ALIAS, COUNT (*) CNT "
            sSql += "FROM THEATBOOK, ICDSCODES "
            sSql += " WHERE THEATBOOK.TBC_MHCODE=? AND NVL(THEATBOOK.TB_CANCEL,'N')='N' "
            ' This is an inner join on IC_CODE, so bookings with no diagnosis code, or with a code
            ' missing from ICDSCODES, are left out.
            sSql += " AND THEATBOOK.IC_CODE = ICDSCODES.IC_CODE "
            Select Case Type
                Case "D"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "M"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE - 30) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE - 7) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
            End Select
            ' ICC_DESC and ICC_ALIAS are in the GROUP BY because they are selected. Grouping stays
            ' per IC_CODE only while each code has a single ICDSCODES row.
            sSql += " GROUP BY THEATBOOK.IC_CODE, ICDSCODES.ICC_DESC, ICDSCODES.ICC_ALIAS "
            sSql += " order by CNT desc, ICDSCODES.ICC_DESC asc"
            oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            oCmd.CommandText = sSql
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using

            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            ClsAppSettings = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts booking resource rows per doctor for one MH code and period. The count is of
    ''' THEATBOOKRESOURCESDETL rows, so a doctor listed twice on one booking adds 2.
    ''' </summary>
    Public Function GetDoctorWiseSurgeryCompletedDetails(MHCode As String, Type As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql As String
        sSql = ""

        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            ' Builds the name from the salutation alias, defaulting to DR, with periods removed,
            ' then '. ', then the name, and applies INITCAP. For example, 'PROF.' and 'JOHN DOE'
            ' give 'Prof. John Doe'.
            sSql = "SELECT INITCAP(DOCTOR.DOC_ALIAS) ALIASNAME, INITCAP(REPLACE(NVL(SALUTATION.SAC_ALIAS,'DR'),'.','')||'. ' || DOCTOR.DOC_NAME) DOCTORNAME , COUNT(*) CNT   "
            sSql += "FROM THEATBOOK, THEATBOOKRESOURCESDETL, DOCTOR, SALUTATION  "
            sSql += "WHERE THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
            sSql += "AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE "
            sSql += "AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE "
            ' (+) is the Oracle outer-join marker, so doctors without a matching salutation row
            ' are kept and fall back to DR.
            sSql += "AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)  "
            sSql += " AND THEATBOOK.TBC_MHCODE=? AND NVL(THEATBOOK.TB_CANCEL,'N')='N' "
            Select Case Type
                Case "D"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "M"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE - 30) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) >= "
                    sSql += " TRUNC (SYSDATE - 7) "
                    sSql += " AND TRUNC (THEATBOOK.TBD_DATE) <= TRUNC (SYSDATE) "
            End Select
            ' Groups by name, salutation and alias rather than by DO_CODE, so two doctors with
            ' identical values are merged into one row.
            sSql += "GROUP BY DOCTOR.DOC_NAME, SALUTATION.SAC_ALIAS, DOCTOR.DOC_ALIAS  "
            ' Rows with the same count are ordered by DOC_ALIAS.
            sSql += "ORDER BY CNT desc, DOCTOR.DOC_ALIAS asc"
            oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            oCmd.CommandText = sSql
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using

            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            ClsAppSettings = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the resources on one or more bookings for an MH code, such as doctors, nurses and
    ''' equipment, together with each booking's diagnoses. tbslno is a comma-separated list of
    ''' booking numbers.
    ''' </summary>
    Public Function GetAnaestAndSurgensForBookingInfo(ByVal MHCode As String, ByVal tbslno As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " SELECT (   REPLACE (NVL (SALUTATION.SAC_ALIAS, 'DR'), '.', '') "
            sSql += "        || '. ' "
            sSql += "        || DOC_NAME) "
            sSql += "          SurgenName, "
            sSql += "       THEATBOOKRESOURCESDETL.TB_SLNO, "
            sSql += "       THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE SurgenType, "
            sSql += "       TBC_TYPE EmpType, "
            sSql += "       EQ_CODE EquipmentCode, "
            ' This scalar subquery may match at most one NURSE row per NR_SLNO; otherwise the
            ' database raises an error and the method returns Nothing. A null NR_SLNO gives a null
            ' NurseName.
            sSql += "       (SELECT NURSE.NR_NAME "
            sSql += "          FROM nurse "
            sSql += "         WHERE NURSE.NR_SLNO = THEATBOOKRESOURCESDETL.NR_SLNO) "
            sSql += "          NurseName, "
            sSql += "          ICDSCODES.ICC_DESC, "
            ' DECODE maps 0 to Primary and 1 to Secondary; any other value, or a missing
            ' diagnosis, gives null. DIAGTYPE below works the same way for Provisional and Final.
            sSql += "          DECODE (SURGDIAGNOSIS.SDN_PRIMARY,  0, 'Primary',  1, 'Secondary') DIAGLEVEL, "
            sSql += "          DECODE (SURGDIAGNOSIS.SDN_REPORT,  0, 'Provisional',  1, 'Final') DIAGTYPE, "
            ' Gives the equipment name followed by the trimmed type in brackets, so 'SCOPE' with
            ' type ' HD ' gives 'SCOPE (HD)'. The type table is outer joined, so equipment without
            ' a type still appears.
            sSql += "       (SELECT    EQUIPMENTS.EQ_NAME "
            sSql += "               || ' (' "
            sSql += "               || TRIM (EQUIPMENT_TYPES.EQ_TYPE) "
            sSql += "               || ')' "
            sSql += "                  EQUIPNAME "
            sSql += "          FROM EQUIPMENTS, EQUIPMENT_TYPES "
            sSql += "         WHERE EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = EQUIPMENTS.EQ_TYPE_CODE "
            sSql += "               AND EQUIPMENTS.EQ_CODE = THEATBOOKRESOURCESDETL.EQ_CODE) "
            sSql += "          EQUIPMENTNAME "
            sSql += "  FROM THEATBOOKRESOURCESDETL, "
            sSql += "       doctor, "
            sSql += "       SALUTATION, "
            sSql += "       SURGDIAGNOSIS, "
            sSql += "       ICDSCODES "
            ' DOCTOR is outer joined, so resource rows with no matching doctor, such as nurse or
            ' equipment rows, are kept with a null DOC_NAME.
            sSql += " WHERE DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            sSql += "       AND DOCTOR.DO_CODE(+) = THEATBOOKRESOURCESDETL.DO_CODE "
            ' SURGDIAGNOSIS is outer joined on TB_SLNO, so each resource row repeats once per
            ' diagnosis of its booking. Three resources and two diagnoses give six rows, and a
            ' booking without diagnoses still gives three rows with null diagnosis columns.
            sSql += "       AND  THEATBOOKRESOURCESDETL.TB_SLNO = SURGDIAGNOSIS.TB_SLNO (+) "
            sSql += "       AND SURGDIAGNOSIS.IC_CODE = ICDSCODES.IC_CODE (+)"
            sSql += " and THEATBOOKRESOURCESDETL.MH_CODE = ?  "
            ' MHCode must be added first, because its ? comes before the IN-list markers in the
            ' final SQL and OleDb binds by position.
            oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            Dim slnoPlaceholders As New List(Of String)
            ' Each list item gets its own ? marker. Surrounding spaces and single quotes are
            ' stripped, so "'101', '102'" and "101,102" both bind 101 and 102. Empty items, such
            ' as the one after a trailing comma, are skipped.
            For Each slno As String In If(tbslno, "").Split(","c)
                Dim slnoValue As String = slno.Trim().Trim("'"c)
                If slnoValue.Length > 0 Then
                    slnoPlaceholders.Add("?")
                    oCmd.Parameters.AddWithValue("?", slnoValue)
                End If
            Next
            ' When no usable item remains, one empty-string value is bound so the IN list is never
            ' written as IN( ), which would be invalid SQL.
            If slnoPlaceholders.Count = 0 Then
                slnoPlaceholders.Add("?")
                oCmd.Parameters.AddWithValue("?", "")
            End If
            ' The IN list is appended after the MH_CODE condition, which keeps the marker order in
            ' step with the order the parameters were added.
            sSql += "AND THEATBOOKRESOURCESDETL.TB_SLNO IN(" & String.Join(", ", slnoPlaceholders) & " ) "

            oCmd.CommandText = sSql
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using
            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            ClsAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the resources recorded on the non-cancelled surgeries of a single booking number for
    ''' one MH code, including the sternal closure flag, nurse, other staff user and equipment
    ''' names. Here tbslno is one value bound directly, not a comma-separated list.
    ''' </summary>
    Public Function GetPostSurgeryAnaestAndSurgens(ByVal MHCode As String, ByVal tbslno As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' A null SRC_STERNALCLOSURE is returned as 'N'.
            sSql = " SELECT (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'DR'), '.', '')|| '. '|| DOC_NAME)SurgenName, nvl(PATSURGERYRESOURCESDETL.SRC_STERNALCLOSURE,'N') SRC_STERNALCLOSURE, "
            sSql += "PATSURGERYRESOURCESDETL.SRC_RESOURCETYPE SurgenType, PATSURGERYRESOURCESDETL.SRC_TYPE EmpType, EQ_CODE EquipmentCode, "
            sSql += "(SELECT NURSE.NR_NAME FROM nurse  WHERE  NURSE.NR_SLNO = PATSURGERYRESOURCESDETL.NR_SLNO) NurseName, "
            ' OtherStaff looks up OT_USCODE in USERS. Like the nurse lookup, it must match at most
            ' one row or the query fails.
            sSql += "(SELECT USERS.USC_NAME FROM USERS  WHERE  USERS.US_CODE = PATSURGERYRESOURCESDETL.OT_USCODE ) OtherStaff, "
            sSql += "(SELECT    EQUIPMENTS.EQ_NAME|| ' ('|| TRIM (EQUIPMENT_TYPES.EQ_TYPE)||')' EQUIPNAME FROM EQUIPMENTS, EQUIPMENT_TYPES "
            sSql += "WHERE EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = EQUIPMENTS.EQ_TYPE_CODE     AND EQUIPMENTS.EQ_CODE = PATSURGERYRESOURCESDETL.EQ_CODE) EQUIPMENTNAME "
            sSql += "FROM PATSURGERYRESOURCESDETL, doctor, SALUTATION, PATSURGERY "
            sSql += "WHERE     DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            ' The inner join to PATSURGERY ties each resource row to its surgery, so the booking
            ' number and cancel flag can be tested.
            sSql += "AND PATSURGERY.SR_SLNO=PATSURGERYRESOURCESDETL.SR_SLNO "
            sSql += "AND DOCTOR.DO_CODE(+) = PATSURGERYRESOURCESDETL.DO_CODE "
            sSql += "AND PATSURGERYRESOURCESDETL.MH_CODE = ?  "
            ' There are two markers: the first binds MHCode and the second binds tbslno, in the
            ' order they are added below. A null cancel flag counts as not cancelled.
            sSql += "AND PATSURGERY.TB_SLNO = ? AND nvl(PATSURGERY.SRC_CANCEL,'N') = 'N' "
            oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            oCmd.Parameters.AddWithValue("?", If(tbslno, ""))
            oCmd.CommandText = sSql
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using
            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            ClsAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the procedures recorded against the surgeries of one booking number, with quantity,
    ''' hours and whether a scheme applies. It filters on booking number only, with no MH code or
    ''' cancellation condition.
    ''' </summary>
    Public Function GetProcedureDetailsForBookingInfo(ByVal tbslno As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim DsData As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = ClsAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " SELECT PRODESCRIPTION.PDC_DESC, "
            sSql += "PATSUROTHER.SRN_QTY, "
            sSql += "PATSUROTHER.PDC_HOUR, "
            ' A null or 'N' RPC_SCHEME shows as No; every other value shows as Yes.
            sSql += "DECODE (NVL (PATSUROTHER.RPC_SCHEME, 'N'), 'N', 'No', 'Yes') "
            sSql += "RPC_SCHEME "
            ' Both joins are inner, so a procedure without a PRODESCRIPTION row, or one whose
            ' surgery has no PATSURGERY row, is left out.
            sSql += "FROM PATSUROTHER, PATSURGERY, prodescription "
            sSql += "WHERE     PATSUROTHER.SR_SLNO = PATSURGERY.SR_SLNO "
            sSql += "AND PATSUROTHER.PD_CODE = PRODESCRIPTION.PD_CODE "
            sSql += "AND PATSURGERY.TB_SLNO =?"

            oCmd.Parameters.AddWithValue("?", If(tbslno, ""))
            oCmd.CommandText = sSql
            Using oDR As OleDbDataReader = oCmd.ExecuteReader()
                DsData.Load(oDR)
            End Using
            oConn.Close()
            Return DsData
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
            ClsAppSettings = Nothing
        End Try
    End Function
#End Region
End Class
