' Handles outlet damage requests: a header row in PHADAREQMAST and one item line per PHADAREQDETL
' row, plus the hospital settings and approval parameter that the workflow reads. Each method
' opens its own OLE DB connection from AppSettings, builds Oracle SQL text by concatenation with
' string values passed through EscapeSqlLiteral, and disposes the command and connection in
' Finally. The listing queries scope rows to the outlet or hospital code in the web session, so
' they need HttpContext.Current with those session keys set. Save and update run all their
' statements in one transaction and return True or False. On any exception a method logs through
' AppSettings.SaveTextToFile and returns Nothing or False instead of rethrowing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Text
Imports System.Web
Partial Public Class CssdDAL

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal, for example it's
    ''' becomes it''s. Convert.ToString turns Nothing into an empty string, so a missing session
    ''' value becomes an empty literal and does not raise an exception.
    ''' </summary>
    Private Function EscapeSqlLiteral(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads every row of HOSPITAL into one DTO. Each row overwrites the fields, so with several
    ''' rows the last row read wins, and with no rows the DTO keeps its default values.
    ''' </summary>
    Public Function GetHospitalSettings() As CSSDHospitalSettingsDto
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim sSQLst As String = ""

        Dim objHospSettings As CSSDHospitalSettingsDto = New CSSDHospitalSettingsDto

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSQLst = " SELECT "
            sSQLst += "       HO_CODE, "
            sSQLst += "       HOC_NAME as HospName, "
            ' NVL supplies fallbacks for null columns (month 4, central flag 'N', decimals '2'),
            ' so of the IsDBNull checks below only the ones for the code and the name can actually
            ' skip a value.
            sSQLst += "       NVL(HON_FMONTH,4) HON_FMONTH, "
            sSQLst += "       NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, "
            sSQLst += "       NVL(HON_DECIMAL,'2') HON_DECIMAL  "
            sSQLst += "  FROM HOSPITAL  "
            cmd.CommandText = sSQLst
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                While sdr.Read()
                    if Not sdr.IsDBNull(0) Then objHospSettings.HospitalCode = sdr.GetValue(0)
                    If Not sdr.IsDBNull(1) Then objHospSettings.HospitalName = sdr.GetValue(1)
                    ' A stored month of 0 is also mapped to 4. IIf evaluates both branches, so
                    ' GetValue(2) is read either way.
                    If Not sdr.IsDBNull(2) Then objHospSettings.FinYearStartingMonth = IIf(sdr.GetValue(2) = 0, 4, sdr.GetValue(2))
                    ' Only an exact "Y" counts as central. A lowercase "y" or any other value
                    ' gives False.
                    If Not sdr.IsDBNull(3) Then objHospSettings.CentralHospital = IIf(sdr.GetString(3) = "Y", True, False)
                    If Not sdr.IsDBNull(4) Then objHospSettings.HospitalDecimal = IIf(sdr.GetValue(4) = 2, 2, sdr.GetValue(4))
                End While
            End Using
            cn.Close()
            Return objHospSettings
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler and the same
            ' handler in every other method depend on running inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists requests with DRC_APPROVED 'N' for the outlet in Session("OutletCode"), optionally
    ''' narrowed to one DRC_SLNO and to a date condition. sPeriodFilter must be a comparison
    ''' fragment because it is appended raw after TRUNC(DRD_DATE): "= TRUNC(SYSDATE)" yields " AND
    ''' TRUNC(DRD_DATE) = TRUNC(SYSDATE)". Returns a DataTable, or Nothing after a logged failure.
    ''' </summary>
    Public Function GetDamageRequest(Optional ByVal sPeriodFilter As String = "", Optional ByVal DrcSlNo As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSQLst As String = ""

        Try
            ' Stores the clinical user in the class-level sClinicalUser field shared across the
            ' partial class. The query below does not read it.
            sClinicalUser = objAppSettings.GetClinicalUser()
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSQLst += "SELECT PHADAREQMAST.DRC_SLNO, "
            sSQLst += "  OUTLET.OUC_DESC, "
            sSQLst += "  PHADAREQMAST.OU_CODE, "
            sSQLst += "  PHADAREQMAST.DRD_DATE, "
            sSQLst += "  PHADAREQMAST.DRC_DESCRIPTION, "
            sSQLst += "  PHADAREQMAST.DRN_AMOUNT, "
            sSQLst += "  USERS.USC_NAME "
            sSQLst += "FROM PHADAREQMAST, "
            sSQLst += "  OUTLET, "
            sSQLst += "  USERS "
            ' The (+) marks are Oracle outer joins, so a request whose outlet or user code has no
            ' match still appears, with OUC_DESC or USC_NAME null.
            sSQLst += "WHERE PHADAREQMAST.OU_CODE=OUTLET.OU_CODE(+) "
            sSQLst += "AND PHADAREQMAST.US_CODE  =USERS.US_CODE(+)"
            sSQLst += "AND DRC_APPROVED          ='N'"
            sSQLst += "and PHADAREQMAST.OU_CODE='" & EscapeSqlLiteral(HttpContext.Current.Session("OutletCode")) & "'"

            ' sPeriodFltWhere starts empty, so this branch always runs and builds the fragment
            ' even when sPeriodFilter is empty. The fragment is appended only when the filter is
            ' non-empty.
            Dim sPeriodFltWhere As String = ""
            If sPeriodFltWhere.Trim().Length = 0 Then
                sPeriodFltWhere = " AND TRUNC(DRD_DATE) " & sPeriodFilter.Trim()
            End If
            If DrcSlNo <> "" Then
                sSQLst += "AND DRC_SLNO              ='" & EscapeSqlLiteral(DrcSlNo) & "' "
            End If
            ' The descending DRC_SLNO ordering is added only together with a period filter.
            ' Without one, rows come back in whatever order the database returns them.
            If sPeriodFilter <> "" Then
                sSQLst += sPeriodFltWhere
                sSQLst += "ORDER BY PHADAREQMAST.DRC_SLNO DESC"
            End If

            cmd.CommandText = sSQLst
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Works like GetDamageRequest but lists requests for the session outlet that are approved
    ''' (DRC_APPROVED 'Y') and whose DMC_SLNO is still null. The period filter and DrcSlNo behave
    ''' the same way.
    ''' </summary>
    Public Function GetApprovedDamage(Optional ByVal sPeriodFilter As String = "", Optional ByVal DrcSlNo As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSQLst As String = ""

        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSQLst += "SELECT PHADAREQMAST.DRC_SLNO, "
            sSQLst += "  OUTLET.OUC_DESC, "
            sSQLst += "  PHADAREQMAST.OU_CODE, "
            sSQLst += "  PHADAREQMAST.DRD_DATE, "
            sSQLst += "  PHADAREQMAST.DRC_DESCRIPTION, "
            sSQLst += "  PHADAREQMAST.DRN_AMOUNT, "
            sSQLst += "  USERS.USC_NAME "
            sSQLst += "FROM PHADAREQMAST, "
            sSQLst += "  OUTLET, "
            sSQLst += "  USERS "
            sSQLst += "WHERE PHADAREQMAST.OU_CODE=OUTLET.OU_CODE(+) "
            sSQLst += "AND PHADAREQMAST.US_CODE  =USERS.US_CODE(+) "
            sSQLst += "AND DRC_APPROVED          ='Y'"
            ' Rows that already carry a DMC_SLNO are excluded, so an approved request drops off
            ' this list once that column is set.
            sSQLst += "AND PHADAREQMAST.DMC_SLNO IS NULL "
            sSQLst += " and PHADAREQMAST.OU_CODE='" & EscapeSqlLiteral(HttpContext.Current.Session("OutletCode")) & "'"

            Dim sPeriodFltWhere As String = ""
            If sPeriodFltWhere.Trim().Length = 0 Then
                sPeriodFltWhere = " AND TRUNC(DRD_DATE) " & sPeriodFilter.Trim()
            End If
            If DrcSlNo <> "" Then
                sSQLst += "AND DRC_SLNO              ='" & EscapeSqlLiteral(DrcSlNo) & "' "
            End If
            If sPeriodFilter <> "" Then
                sSQLst += sPeriodFltWhere
                sSQLst += "ORDER BY PHADAREQMAST.DRC_SLNO DESC"
            End If

            cmd.CommandText = sSQLst
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the MHC_CSSDDAREQAPPROVAL value for one MULTIHOSPITAL code as a one-column table,
    ''' with zero rows when no code matches. Oracle treats '' as NULL, so an empty hocode compares
    ''' against NULL and yields no rows.
    ''' </summary>
    Public Function GetParamData(Optional ByVal hocode As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSQLst As String = ""

        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()

            cmd.Connection = cn
            ' hocode is trimmed before escaping, so spaces around the caller's value do not
            ' prevent a match.
            sSQLst += "SELECT MHC_CSSDDAREQAPPROVAL FROM MULTIHOSPITAL WHERE MH_CODE='" & EscapeSqlLiteral(Trim(hocode)) & "' "

            cmd.CommandText = sSQLst
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Asks the database function FN_PHADAREQMAST for a request number, using the server clock's
    ''' current year and Session("HoCode"), and returns it as a string. SaveDamageRequestForOutlet
    ''' calls the function again itself and overwrites DRC_SLNO with that result, so a number
    ''' returned here is not carried into the insert.
    ''' </summary>
    Public Function GetDamageRequestSlNo() As String
        Dim dtParam As DataTable = New DataTable
        Dim objAppSettings As New AppSettings
        Dim DamageCode As String = ""
        Dim SQLst As String = ""
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim objSettingsDal As SettingsDAL = New SettingsDAL
        Try
            Dim objsettingDAL As SettingsDAL = New SettingsDAL
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The year is passed unquoted as a number. SaveDamageRequestForOutlet instead passes
            ' it quoted and takes it from the request date, not the clock.
            SQLst = "select FN_PHADAREQMAST(" + Now.ToString("yyyy", CultureInfo.InvariantCulture) & " ,'" & EscapeSqlLiteral(HttpContext.Current.Session("HoCode")) & "') from dual"
            cmd.CommandText = SQLst
            ' ExecuteScalar returns Object, so assigning it to a String relies on late-bound
            ' conversion.
            DamageCode = cmd.ExecuteScalar
            Return DamageCode
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one damage request inside a single transaction: a PHADAREQMAST header and one
    ''' PHADAREQDETL line per entry in DamageRequestItem. It returns True only after commit. The
    ''' request number is generated by FN_PHADAREQMAST within the same transaction and written back
    ''' into _damageDto.DRC_SLNO, so the caller can read it from the DTO afterwards.
    ''' </summary>
    Public Function SaveDamageRequestForOutlet(ByVal _damageDto As CSSDDamageRequestDto) As Boolean

        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim objSettingsDal As SettingsDAL = New SettingsDAL
        Dim trn As OleDbTransaction = Nothing

        Try
            Dim SQLst As String
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The command is enlisted before any statement runs. An OLE DB command on a connection
            ' with a pending local transaction must carry that transaction, otherwise execution
            ' fails.
            trn = cn.BeginTransaction
            cmd.Transaction = trn

            SQLst = "SELECT  FN_PHADAREQMAST('" & _damageDto.DRD_DATE.Year.ToString & "','" & EscapeSqlLiteral(_damageDto.DRC_MHCODE) & "') FROM DUAL"
            cmd.CommandText = SQLst
            ' The trimmed result is stored on the DTO and reused as the key of the header and of
            ' every detail line.
            _damageDto.DRC_SLNO = cmd.ExecuteScalar.ToString.Trim

            SQLst = "INSERT INTO PHADAREQMAST ( "
            SQLst += "    DRC_SLNO , "
            SQLst += "    OU_CODE , "
            SQLst += "    DRD_DATE , "
            SQLst += "    DRC_DESCRIPTION , "
            SQLst += "    DRN_AMOUNT , "
            SQLst += "    DRC_CANCEL , "
            SQLst += "    US_CODE , "
            SQLst += "    DRC_MHCODE , "
            SQLst += "    DRC_APPROVED , "
            SQLst += "    DMC_SLNO ) "
            SQLst += "  VALUES ( "
            SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_SLNO) & "',"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.OU_CODE) & "',"
            ' Dates are written with the invariant dd/MM/yyyy pattern and parsed by to_date with
            ' the matching mask, whatever the server culture. For example, day 5 of month 3 is
            ' sent as 05/03 followed by the four-digit year.
            SQLst += "to_date('" & _damageDto.DRD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',' dd/MM/yyyy ') ,"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_DESCRIPTION) & "',"
            ' Numeric amounts are sent as quoted text and left to Oracle's implicit conversion.
            ' Their digits come from the default .NET string conversion, not from
            ' EscapeSqlLiteral.
            SQLst += "'" & _damageDto.DRN_AMOUNT & "',"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_CANCEL) & "',"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.US_CODE) & "',"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_MHCODE) & "',"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_APPROVED) & "',"
            SQLst += "'" & EscapeSqlLiteral(_damageDto.DMC_SLNO) & "' )"

            cmd.CommandText = SQLst
            cmd.ExecuteNonQuery()

            ' Each item line repeats the header's request number, date, outlet and hospital code,
            ' so detail rows join back to their header on DRC_SLNO. With an empty item list only
            ' the header is inserted.
            For Each RstOrder As CSSDDamageRequestItemDto In _damageDto.DamageRequestItem()
                SQLst = "INSERT INTO PHADAREQDETL ( "
                SQLst += "    DRC_SLNO , "
                SQLst += "    DRD_DATE , "
                SQLst += "    OU_CODE , "
                SQLst += "    IT_CODE , "
                SQLst += "    ITC_DOCTYPE , "
                SQLst += "    ITC_DOCNO , "
                SQLst += "    ITC_SLNO , "
                SQLst += "    DRC_BATCHRQD , "
                SQLst += "    DRC_BATCHNO , "
                SQLst += "    DRD_EXPDATE , "
                SQLst += "    DRN_QTY , "
                SQLst += "    DRN_PRATE , "
                SQLst += "    DRN_AMOUNT , "
                SQLst += "    DRC_CANCEL , "
                SQLst += "    DRC_MHCODE  "
                SQLst += " ) VALUES ( "
                SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_SLNO) & "',"
                SQLst += "to_date('" & _damageDto.DRD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',' dd/MM/yyyy ') ,"
                ' These fields are trimmed before escaping. Trim on a field left as Nothing
                ' throws, which lands in the Catch and rolls back the whole request.
                SQLst += "'" & EscapeSqlLiteral(_damageDto.OU_CODE.Trim) & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.IT_CODE.Trim) & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.ITC_DOCTYPE) & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.ITC_DOCNO.Trim) & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.ITC_SLNO.Trim) & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.DRC_BATCHRQD) & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.DRC_BATCHNO.Trim) & "',"
                SQLst += "to_date('" & RstOrder.DRD_EXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',' dd/MM/yyyy ') ,"
                SQLst += "'" & RstOrder.DRN_QTY & "',"
                SQLst += "'" & RstOrder.DRN_PRATE & "',"
                SQLst += "'" & RstOrder.DRN_AMOUNT & "',"
                SQLst += "'" & EscapeSqlLiteral(RstOrder.DRC_CANCEL) & "',"
                SQLst += "'" & EscapeSqlLiteral(_damageDto.DRC_MHCODE.Trim) & "'"
                SQLst += "  )"

                cmd.CommandText = SQLst
                cmd.ExecuteNonQuery()
            Next

            ' The commit runs only after the header and all lines succeed, so a failure before
            ' this point leaves no part of the request stored.
            trn.Commit()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' trn is still Nothing when opening the connection or starting the transaction failed,
            ' so in that case there is nothing to roll back.
            If trn IsNot Nothing Then trn.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the item lines of one request for the session hospital in Session("HoCode"), joined to
    ''' item descriptions and stock. Passing Type "A" limits the result to approved lines.
    ''' </summary>
    Public Function GetDamageRequestDetails(ByVal DrcSlNo As String, Optional ByVal Type As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSQLst As String = ""

        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()

            cmd.Connection = cn
            ' rownum numbers the rows 1, 2, 3 in the order Oracle returns them. No ORDER BY is
            ' applied.
            sSQLst = "SELECT rownum Slno, "
            sSQLst += "  PHADAREQDETL.ITC_SLNO ItemSlno, "
            ' These constant columns only shape the result. ItemCancel is always 'N', and the ''
            ' columns come back null because Oracle treats an empty string as NULL.
            sSQLst += "  '' DbSerialNo , "
            sSQLst += "  'N' ItemCancel, "
            sSQLst += "  '' ItemOrder, "
            sSQLst += "  PHADAREQDETL.IT_CODE MedCode, "
            sSQLst += "  MEDDESC.ITC_DESC MedName, "
            sSQLst += "  DRC_BATCHNO BatchCode, "
            sSQLst += "  DRD_EXPDATE ExpDate, "
            sSQLst += "  PHAMEDSTOCK.ITN_QTY BatchQty, "
            sSQLst += "  DRN_QTY Qty , "
            sSQLst += "  '' TypeCode, "
            sSQLst += "  '' Type, "
            sSQLst += "  DRN_PRATE Rate, "
            sSQLst += "  DRN_AMOUNT Amount, "
            sSQLst += "  PHADAREQDETL.OU_CODE "
            sSQLst += "FROM PHADAREQDETL, "
            sSQLst += "  MEDDESC, "
            sSQLst += "  PHAMEDSTOCK "
            ' These are inner joins, so a line with no MEDDESC row, or with no PHAMEDSTOCK row for
            ' the same item, outlet and ITC_DOCNO, is dropped. If several stock rows match, the
            ' line appears once per stock row, and BatchQty shows that row's ITN_QTY.
            sSQLst += "WHERE PHADAREQDETL.IT_CODE=MEDDESC.IT_CODE "
            sSQLst += "AND phamedstock.it_code   =PHADAREQDETL.IT_CODE "
            sSQLst += "AND PHAMEDSTOCK.OU_CODE   =PHADAREQDETL.OU_CODE "
            sSQLst += "and PHAMEDSTOCK.ITC_DOCNO=PHADAREQDETL.ITC_DOCNO "

            sSQLst += "AND DRC_SLNO              ='" & EscapeSqlLiteral(DrcSlNo) & "' "
            sSQLst += "AND DRC_MHCODE            ='" & EscapeSqlLiteral(HttpContext.Current.Session("HoCode")) & "'"
            ' Any Type other than "A", including the default "", returns lines regardless of their
            ' approval state.
            If Type = "A" Then
                sSQLst += "AND PHADAREQDETL.DRC_APPROVED   ='Y' "
            End If
            cmd.CommandText = sSQLst
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Records an approval decision in one transaction. It first sets the header's DRC_APPROVED,
    ''' then for each item writes the approval and rejection flags, the decision date and the user
    ''' onto the matching detail line. Returns True after commit, or False after rollback and
    ''' logging.
    ''' </summary>
    Public Function UpdateDamageRequestForOutlet(ByVal _damageDto As CSSDDamageRequestDto) As Boolean
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim objSettingsDal As SettingsDAL = New SettingsDAL
        Dim trn As OleDbTransaction = Nothing
        Try
            Dim SQLst As String
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn

            ' The header is matched by DRC_SLNO alone, with no outlet or hospital condition.
            SQLst = "UPDATE PHADAREQMAST SET DRC_APPROVED ='" & EscapeSqlLiteral(_damageDto.DRC_APPROVED) & "' WHERE DRC_SLNO   ='" & EscapeSqlLiteral(_damageDto.DRC_SLNO) & "'"
            cmd.CommandText = SQLst
            cmd.ExecuteNonQuery()

            For Each RstOrder As CSSDDamageRequestItemDto In _damageDto.DamageRequestItem()
                SQLst = "UPDATE PHADAREQDETL "
                SQLst += "SET DRC_APPROVED ='" & EscapeSqlLiteral(RstOrder.DRC_APPROVED) & "', "
                SQLst += "  DRC_REJECTED   ='" & EscapeSqlLiteral(RstOrder.DRC_REJECTED) & "' , "
                SQLst += "  DRD_APPREJDATE = to_date('" & RstOrder.DRD_APPREJDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',' dd/MM/yyyy '), "
                SQLst += "  DRC_APREJUSCODE='" & EscapeSqlLiteral(RstOrder.DRC_APREJUSCODE) & "'  "
                ' Detail rows are matched by request number, outlet and item code. If a request
                ' holds several lines for the same item and outlet, each of them receives the
                ' values of every matching item DTO, and the last DTO processed wins.
                SQLst += "WHERE DRC_SLNO   ='" & EscapeSqlLiteral(_damageDto.DRC_SLNO) & "' "
                SQLst += "AND OU_CODE      ='" & EscapeSqlLiteral(RstOrder.OU_CODE) & "' "
                SQLst += "AND IT_CODE      ='" & EscapeSqlLiteral(RstOrder.IT_CODE) & "'"
                cmd.CommandText = SQLst
                cmd.ExecuteNonQuery()
            Next

            trn.Commit()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trn IsNot Nothing Then trn.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
