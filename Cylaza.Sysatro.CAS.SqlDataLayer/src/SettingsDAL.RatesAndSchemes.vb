' Provides read-only lookups for policy, insurance organisation, room, package, procedure, scheme,
' introduction source and discount authority settings, each returned as a DataTable of rows whose
' status or active flag is 'Y'. Every method opens its own OleDb connection from
' AppSettings.GetConnectionString, builds an Oracle-style SELECT string, fills a table through a
' data reader and disposes the command and connection in Finally. No connection or state is shared
' between calls, so the methods can be called in any order. Filters arrive either as a search term
' bound to positional ? parameters or, in the three rate methods, as a raw SQL fragment appended
' to the WHERE clause. Any exception is logged with the request URL and makes the method return
' Nothing.
Imports System.Data.OleDb
Imports System.Web
Imports System.IO

Partial Public Class SettingsDAL

#Region "policy"

    ''' <summary>
    ''' Returns policy rows whose POC_STATUS is 'Y', renamed to Policy-prefixed aliases and sorted
    ''' by policy name. The rows can be narrowed by a name substring and by an insurance code. An
    ''' empty or all-blank argument skips its condition entirely.
    ''' </summary>
    Public Function GetPolicyMaster(Optional ByVal sFilter As String = "", Optional ByVal InsuaranceCode As String = "") As DataTable

        '*********************************************************
        'Name: GetPolicyMaster
        'Inputs:  sfilter, InsuaranceCode
        'Returns:   DataTable
        'Purpose: TO Select PolicyMaster NAme
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        ' The connection and command are created before Try so that Finally can dispose them even
        ' when setting the connection string or opening the connection throws.
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            ' A failure to open lands in Catch, so a bad connection string shows up to callers
            ' only as a Nothing result.
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            ' Each alias becomes the DataTable column name when the reader is loaded, so renaming
            ' an alias changes the column that callers look up by name.
            selectSQL = "SELECT PO_CODE PolicyCode,"
            selectSQL = selectSQL + "IN_CODE PolicyInsuranceCode,"
            selectSQL = selectSQL + " POC_NAME PolicyName,"
            selectSQL = selectSQL + " POC_TYPE PolicyType,"
            selectSQL = selectSQL + "POC_COVER PolicyCover,"
            selectSQL = selectSQL + " SC_CODE PolicySchemeCode,"
            selectSQL = selectSQL + " PO_MAXLIMIT PolicyMaxLimit,"
            selectSQL = selectSQL + " PO_OPDEDUCTAMT PolicyOPDeductAmt,"
            selectSQL = selectSQL + "PO_OPCOPAYMENTPER PolicyOPCoPayPer,"
            selectSQL = selectSQL + "PO_PHCOPAYMENTPER PolicyPharmacyCoPayPer,"
            selectSQL = selectSQL + "PO_COPAYFORALL PolicyCoPayForAll,"
            selectSQL = selectSQL + " POC_COPERBASEDON PolicyCoPerBasedOn,"
            selectSQL = selectSQL + "PON_MAXCEILING PolicyMaxCeiling,"
            selectSQL = selectSQL + " POC_REMARKS PolicyRemarks,"
            selectSQL = selectSQL + " PO_OPDEDUCTPER PolicyOPDeductPer,"
            selectSQL = selectSQL + "PO_PRODEDUCTPER PolicyProDeductPer,"
            selectSQL = selectSQL + " PO_PHMAXLIMITBASED PolicyPharmacyMaxLimitBased,"
            selectSQL = selectSQL + "PO_PHMAXLIMIT PolicyPharmacyMaxLimit,"
            selectSQL = selectSQL + "POC_OPSHCODE PolicyOPSchemeCode,"
            selectSQL = selectSQL + "POC_PHSHCODE PolicyPharmacySchemeCode,"
            selectSQL = selectSQL + "PO_PRODEDUCTAMT PolicyProDeductAmt,"
            selectSQL = selectSQL + " POC_IPAPPROVALREQ PolicyIPApprovalReq,"
            selectSQL = selectSQL + " POC_PAYERID PolicyPayerID,"
            selectSQL = selectSQL + " US_CODE UserCode,"
            selectSQL = selectSQL + "POD_EDDATE PolicyEdDate"
            selectSQL = selectSQL + " FROM POLICYMASTER"
            ' The trailing space here and after each optional clause is what separates the next
            ' piece of text, because the ORDER BY appended below starts without a space.
            selectSQL = selectSQL + " WHERE POC_STATUS = 'Y' "
            ' OleDb binds ? placeholders by position, not by name. This name parameter must
            ' therefore be added before the insurance-code parameter, matching their order in the
            ' SQL text. Reordering one without the other would swap the values.
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + " And POC_NAME like ? "
                ' The term is uppercased and wrapped in %, so "gold" becomes "%GOLD%" and matches
                ' anywhere in POC_NAME. The column is compared as stored, so only text containing
                ' the uppercase form matches. The term is not trimmed, so " gold " keeps its
                ' spaces inside the wildcards.
                cmdSelect.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            If InsuaranceCode.Trim.Length > 0 Then
                selectSQL = selectSQL + " And IN_CODE=? "
                ' The insurance code is trimmed and matched exactly, unlike the name term, which
                ' is matched as a substring.
                cmdSelect.Parameters.AddWithValue("?", InsuaranceCode.Trim)
            End If

            selectSQL = selectSQL + "ORDER BY POC_NAME"

            cmdSelect.CommandText = selectSQL
            ' DataTable.Load takes its schema from the reader, so column names and types follow
            ' the SELECT list. The Using block closes the reader before the connection is closed.
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            ' Close runs only on the success path; the Dispose in Finally closes the connection on
            ' the failure paths too.
            conSTRING.Close()
            ' Returning from inside Try still runs Finally before the caller receives the table.
            Return dtCommon
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside an ASP.NET request.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On any failure callers get Nothing rather than an empty table, so they must test for
            ' Nothing. An empty table means the query ran but matched no rows.
            Return Nothing

        Finally
            ' Disposal here runs on the success, exception and return paths alike.
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns at most 30 organisations whose ORC_STATUS is 'Y', sorted by description and
    ''' optionally filtered by a description substring bound as the only parameter.
    ''' </summary>
    Public Function GetInsuranceOrganisation(Optional ByVal sFilter As String = "") As DataTable
        '*********************************************************
        'Name: GetInsuranceOrganisation
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select organisationlist
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = "SELECT OR_CODE ORGANISATIONCODE,"
            selectSQL = selectSQL + "ORC_DESC ORGANISATION,"
            selectSQL = selectSQL + "ORC_ALIAS ORGANISATIONALIAS"
            selectSQL = selectSQL + " FROM ORGANISATION"
            selectSQL = selectSQL + " WHERE ORC_STATUS = 'Y'  "
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + " And ORC_DESC like ? "
                ' As in the policy lookup, the filter is uppercased and wrapped in % while
                ' ORC_DESC is compared as stored.
                cmdSelect.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            selectSQL = selectSQL + "ORDER BY ORC_DESC"
            ' The ordered query is wrapped and ROWNUM is applied in the outer SELECT, so the cap
            ' keeps the first 30 rows after sorting. Putting ROWNUM in the inner WHERE would cut
            ' rows before ORDER BY and sort an arbitrary 30.
            selectSQL = "SELECT * FROM (" & selectSQL & ") WHERE ROWNUM <= 30"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the code and description of each room category whose RCC_STATUS is 'Y', in ascending
    ''' description order. It takes no filter and binds no parameters.
    ''' </summary>
    Public Function GetRoomCategory() As DataTable
        '*********************************************************
        'Name: GetRoomCategory
        'Inputs:  none
        'Returns:   DataTable
        'Purpose: TO Select RoomCategoryCode and Room Name
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection

        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING
            ' No aliases are used, so callers read the columns as RC_CODE and RCC_DESC.
            selectSQL = "  SELECT ROOMCATEGORY.RC_CODE, ROOMCATEGORY.RCC_DESC FROM(ROOMCATEGORY) WHERE (ROOMCATEGORY.RCC_STATUS = 'Y') ORDER BY ROOMCATEGORY.RCC_DESC ASC"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns room rate rows for the hospital code held in session, joining each ROOMDETL row to
    ''' its room type, room category and charge category. A non-blank sFilter is appended as raw SQL
    ''' text.
    ''' </summary>
    Public Function GetRoomRate(Optional ByVal sFilter As String = "") As DataTable

        '*********************************************************
        'Name: GetRoomRate
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select RoomRateCode and Room Floor
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = " SELECT ROOMTYPE.RT_CODE, "
            ' Initcap capitalises the first letter of each word for display. The NVL calls on the
            ' next lines turn a missing amount or hourly rate into 0, so both columns always hold
            ' a number.
            selectSQL = selectSQL & "       Initcap(ROOMTYPE.RTC_DESC) ROOMTYPE, "
            selectSQL = selectSQL & "       Initcap(PROCATEGORY.PCC_DESC) CHARGETYPE, "
            selectSQL = selectSQL & "       NVL(ROOMDETL.RDN_AMOUNT,0)RDN_AMOUNT, "
            selectSQL = selectSQL & "       NVL(ROOMDETL.RDN_HOURRATE,0)RDN_HOURRATE, "
            selectSQL = selectSQL & "       ROOMTYPE.RC_CODE, "
            selectSQL = selectSQL & "       ROOMDETL.RT_CODE ,"
            selectSQL = selectSQL + "  Initcap(ROOMCATEGORY.RCC_DESC) RCC_DESC"
            ' The comma joins with equality conditions in WHERE act as inner joins. A ROOMDETL row
            ' without a matching room type, room category or procedure category is left out.
            selectSQL = selectSQL + "  FROM ROOMDETL, ROOMTYPE, ROOMCATEGORY,PROCATEGORY "
            selectSQL = selectSQL + " WHERE     ROOMDETL.RT_CODE = ROOMTYPE.RT_CODE "
            selectSQL = selectSQL + "       AND ROOMTYPE.RC_CODE = ROOMCATEGORY.RC_CODE "
            selectSQL = selectSQL + "       AND ROOMDETL.PC_CODE =  PROCATEGORY.PC_CODE "
            selectSQL = selectSQL + " AND ROOMTYPE.RTC_STATUS='Y'"
            ' This is the statement's only placeholder, and its value is bound on the next line.
            ' The raw filter appended after it must contain no ? marks, because no values are
            ' added for them.
            selectSQL = selectSQL + " AND ROOMTYPE.RTC_MHCODE=? "
            ' HoCode is read from the current ASP.NET session, so this method needs a request with
            ' session state. Convert.ToString yields an empty string, not Nothing, when the key is
            ' absent.
            cmdSelect.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' The whole fragment is uppercased, including any literals inside it, and added as-is.
            ' It must start with its own connector and end with a space, because the ORDER BY that
            ' follows has no leading space; " AND ROOMTYPE.RC_CODE = 5 " fits.
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + sFilter.ToUpper()
            End If
            selectSQL = selectSQL + "ORDER BY ROOMTYPE.RTC_DESC,ROOMCATEGORY.RCC_DESC"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns packages whose PKC_STATUS is 'Y', with text fields title-cased, a missing duration
    ''' read as 0 and the duration type turned into a unit label. A non-blank sFilter is appended as
    ''' raw SQL.
    ''' </summary>
    Public Function GetPackageRate(Optional ByVal sFilter As String = "") As DataTable

        '*********************************************************
        'Name: GetPackageRate
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select PackageRateCode and Package Name,Alias,Amount,Remarks and Duration
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = " SELECT PK_CODE,Initcap(PACKAGEMASTER.PKC_DESC)PKC_DESC, "
            selectSQL = selectSQL & "       Initcap(PACKAGEMASTER.PKC_ALIAS)PKC_ALIAS, "
            selectSQL = selectSQL & "        PACKAGEMASTER.PKN_AMOUNT, "
            selectSQL = selectSQL & "        Initcap(PACKAGEMASTER.PKC_REMARKS)PKC_REMARKS, "
            selectSQL = selectSQL & "       NVL(PACKAGEMASTER.PKN_DURATION,0)PKN_DURATION,"
            ' The label is singular when the duration is 0, null or 1, and plural otherwise. An
            ' unknown or missing type falls back to Day or Days. For example, duration 3 with type
            ' 'M' gives "Months", duration 1 with 'Y' gives "Year", and a null duration with 'X'
            ' gives "Day".
            selectSQL = selectSQL & "       DECODE(NVL(PKN_DURATION,0) ,0, DECODE(PKC_DURTYPE,'M','Month','Y','Year','D','Day','Day'),1,DECODE(PKC_DURTYPE,'M','Month','Y','Year','D','Day','Day'),DECODE(PKC_DURTYPE,'M','Months','Y','Years','D','Days','Days')) PKC_DURTYPE"
            selectSQL = selectSQL & "  FROM PACKAGEMASTER where PACKAGEMASTER.PKC_STATUS='Y'  "

            ' The status clause ends in spaces and ORDER BY starts with spaces, so the fragment
            ' only needs its own leading connector, such as " AND PKN_AMOUNT > 100". It is
            ' uppercased before it is appended.
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + sFilter.ToUpper()
            End If
            selectSQL = selectSQL + "  order by PKC_DESC"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns procedures whose PDC_STATUS and whose category's PCC_STATUS are both 'Y', optionally
    ''' narrowed by a raw SQL fragment and by a list of clinical procedure codes. No ORDER BY is
    ''' added, so row order is whatever the database returns.
    ''' </summary>
    Public Function GetPRrocedureRate(Optional ByVal sFilter As String = "", Optional ByVal _incon As String = "") As DataTable

        '*********************************************************
        'Name: GetPRrocedureRate
        'Inputs:  sfilter, _incon
        'Returns:   DataTable
        'Purpose: TO Select PrecedureCode and Precedure Name, Alias,Category,IPD_Procedure_Code,Amount And Rate
        '************************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = " SELECT PRODESCRIPTION.PD_CODE, "
            selectSQL = selectSQL & "       PRODESCRIPTION.PDC_DESC, "
            selectSQL = selectSQL & "       PRODESCRIPTION.PDC_ALIAS, "
            selectSQL = selectSQL & "       PROCATEGORY.PCC_DESC, "
            selectSQL = selectSQL & "       PRODESCRIPTION.CLINICALPROCCODE, "
            selectSQL = selectSQL & "       PRODESCRIPTION.PDN_AMOUNT, "
            selectSQL = selectSQL & "       PRODESCRIPTION.PDN_RATE, "
            selectSQL = selectSQL & "       PRODESCRIPTION.PC_CODE, "
            selectSQL = selectSQL & "       PRODESCRIPTION.CPT_CODE "
            selectSQL = selectSQL & "  FROM PROCATEGORY, PRODESCRIPTION "
            ' The comma join with a PC_CODE equality drops any procedure whose category row is
            ' missing.
            selectSQL = selectSQL & " WHERE (PRODESCRIPTION.PC_CODE = PROCATEGORY.PC_CODE) and PRODESCRIPTION.PDC_STATUS='Y' AND PROCATEGORY.PCC_STATUS='Y'  "
            If sFilter.Trim.Length > 0 Then
                ' The fragment is uppercased and appended directly after the trailing spaces, so
                ' it must begin with its own AND and contain no ? marks.
                selectSQL = selectSQL + sFilter.ToUpper()
            End If

            ' _incon is expected to be a comma-terminated list of values already quoted as SQL
            ' literals. Remove cuts everything from the last comma onward, so "'P1','P2'," becomes
            ' "'P1','P2'", but "'P1','P2'" becomes "'P1'". With no comma, LastIndexOf returns -1,
            ' Remove throws, and Catch returns Nothing.
            If _incon.Trim.Length > 0 Then
                _incon = _incon.Remove(_incon.LastIndexOf(","))
                ' The codes are inlined into IN(...) rather than bound, so quoting and escaping
                ' each value is left to the caller's string.
                selectSQL = selectSQL + " AND  PRODESCRIPTION.CLINICALPROCCODE IN(" & _incon & " )"
            End If

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the code and title-cased description of each procedure category whose PCC_STATUS is
    ''' 'Y', sorted by description. It binds no parameters.
    ''' </summary>
    Public Function GetProcedureCategory() As DataTable

        '*********************************************************
        'Name: GetProcedureCategory
        'Inputs:  none
        'Returns:   DataTable
        'Purpose: TO Select PrecedureCategory
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING


            selectSQL = "  select   PROCATEGORY.PC_CODE, Initcap(PROCATEGORY.PCC_DESC)PCC_DESC from PROCATEGORY where PCC_STATUS='Y' order by PCC_DESC"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns at most 30 schemes whose SCC_STATUS is 'Y', sorted by description. The rows can be
    ''' narrowed by a description substring that is uppercased, wrapped in % and bound as the only
    ''' parameter.
    ''' </summary>
    Public Function GetScheme(Optional ByVal sFilter As String = "") As DataTable
        '*********************************************************
        'Name: GetScheme
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select SchemeCode and Scheme Name,Alias,Remarks
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = "SELECT SC_CODE SCHEMECODE,"
            selectSQL = selectSQL + "SCC_DESC SCHEMENAME,"
            selectSQL = selectSQL + "SCC_ALIAS SCHEMEALIAS,"
            selectSQL = selectSQL + "SCC_REMARKS SCHEMEREMARKS"
            selectSQL = selectSQL + " FROM SCHEMEMAST"
            selectSQL = selectSQL + " WHERE SCHEMEMAST.SCC_STATUS = 'Y'  "
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + " And SCC_DESC like ?"
                cmdSelect.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            selectSQL = selectSQL + " ORDER BY SCC_DESC"
            ' ROWNUM is applied outside the sorted subquery, so the first 30 schemes in SCC_DESC
            ' order are kept.
            selectSQL = "SELECT * FROM (" & selectSQL & ") WHERE ROWNUM <= 30"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the same scheme query as GetScheme, with the same optional substring filter. It returns
    ''' every matching scheme instead of at most 30, with SCHEMENAME title-cased by Initcap.
    ''' </summary>
    Public Function GetSchemeforpatedit(Optional ByVal sFilter As String = "") As DataTable
        '*********************************************************
        'Name: GetSchemeforpatedit
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select SchemeCode and Scheme Name,Alias,Remarks
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = "SELECT SC_CODE SCHEMECODE,"
            selectSQL = selectSQL + "Initcap(SCC_DESC) SCHEMENAME,"
            selectSQL = selectSQL + "SCC_ALIAS SCHEMEALIAS,"
            selectSQL = selectSQL + "SCC_REMARKS SCHEMEREMARKS"
            selectSQL = selectSQL + " FROM SCHEMEMAST"
            selectSQL = selectSQL + " WHERE SCHEMEMAST.SCC_STATUS = 'Y' "
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + " And SCC_DESC like ?"
                cmdSelect.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            ' No ROWNUM wrapper is added here, so the result size is bounded only by the matching
            ' rows.
            selectSQL = selectSQL + " ORDER BY SCC_DESC"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

#End Region


#Region "Source of Information"
    ''' <summary>
    ''' Returns at most 30 introduction sources whose ACTIVE flag is 'Y', sorted by description and
    ''' optionally filtered by a description substring.
    ''' </summary>
    Public Function GetSourceofInformation(Optional ByVal sFilter As String = "") As DataTable
        '*********************************************************
        'Name: GetSourceofInformation
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select SorceInfoCode and SorceInformation
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = "SELECT IS_CODE SorceInfoCode, IS_DESC SorceInformation"
            selectSQL = selectSQL + " FROM IntroductionSource"
            selectSQL = selectSQL + " WHERE ACTIVE = 'Y'  "
            If sFilter.Trim.Length > 0 Then
                ' Unlike the other lookups, the column is uppercased too, so the match ignores
                ' case: "walk" becomes "%WALK%" and matches a stored "Walk-in".
                selectSQL = selectSQL + " And Upper(IS_DESC) like ? "
                cmdSelect.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            selectSQL = selectSQL + "ORDER BY IS_DESC "
            ' The 30-row cap is applied after sorting, as in the organisation and scheme lookups.
            selectSQL = "SELECT * FROM (" & selectSQL & ") WHERE ROWNUM <= 30"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

#End Region

#Region "Discount Authority"


    ''' <summary>
    ''' Returns every discount authority whose DAC_STATUS is 'Y', sorted by description, with no row
    ''' cap. The rows can be narrowed by a description substring.
    ''' </summary>
    Public Function GetDiscountAuthority(Optional ByVal sFilter As String = "") As DataTable
        '*********************************************************
        'Name: GetDiscountAuthority
        'Inputs:  sfilter
        'Returns:   DataTable
        'Purpose: TO Select DisAuthorityCode and DisAuthorityName,DisAuthorityAlias
        '*********************************************************

        Dim _appSettings As New AppSettings
        Dim selectSQL As String = ""
        Dim cmdSelect As OleDbCommand
        Dim dtCommon As DataTable
        Dim conSTRING As New OleDbConnection


        cmdSelect = New OleDbCommand
        dtCommon = New DataTable

        Try
            conSTRING.ConnectionString = _appSettings.GetConnectionString
            conSTRING.Open()
            cmdSelect.Connection = conSTRING

            selectSQL = "SELECT DA_CODE DisAuthorityCode,"
            selectSQL = selectSQL + "DAC_DESC DisAuthorityName,"
            selectSQL = selectSQL + "DAC_ALIAS DisAuthorityAlias"
            selectSQL = selectSQL + " FROM DISCOUNTAUTHORITY"
            selectSQL = selectSQL + " WHERE DAC_STATUS = 'Y'"
            If sFilter.Trim.Length > 0 Then
                selectSQL = selectSQL + " And DAC_DESC like ? "
                ' The single ? is bound to the uppercased term wrapped in %, and DAC_DESC is
                ' compared as stored.
                cmdSelect.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            selectSQL = selectSQL + "ORDER BY DAC_DESC"

            cmdSelect.CommandText = selectSQL
            Using rdr As OleDbDataReader = cmdSelect.ExecuteReader
                dtCommon.Load(rdr)
            End Using
            conSTRING.Close()
            Return dtCommon
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            conSTRING.Dispose()
        End Try

    End Function

#End Region

End Class
