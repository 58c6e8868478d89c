' Reads lab-report lookup data from an Oracle database into DataTables: the doctor who approved an
' addendum, a patient's billed tests with their results and derived panic and abnormal flags for a
' date range, and active culture or isolation growth descriptions filtered by search text. Each
' public method opens its own connection from AppSettings, builds the SQL text, binds the caller's
' values as parameters, loads a reader into a new DataTable and closes the connection. On any
' exception the public methods log through SaveTextToFile and return Nothing, so callers must
' check for Nothing. The OleDb commands use positional ? markers, so parameters must be added in
' the order their markers appear in the text.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Partial Public Class LabResultDAL

#Region "Variable"
#End Region

    ''' <summary>
    ''' Finds the user recorded as approver (Aec_Appuscode) for the given bill serial, addendum
    ''' number and one or more test codes, then takes that user's doctor code, 'Dr.'-prefixed name,
    ''' qualification and designation through outer joins. The outer SELECT applies MAX to every
    ''' column with no GROUP BY, so the result is always a single row, with all nulls when nothing
    ''' matches; if several entries match, each column takes its own maximum independently.
    ''' </summary>
    Public Function GetAddendumApprovedDocuser(ByVal BmcSlno As String, ByVal pdcode As String, ByVal sAecno As String)

        Dim oDataTable As DataTable
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Dim oAppSettings As New AppSettings
        Dim strsql As String = ""
        oDataTable = New System.Data.DataTable
        Dim sUserPrefix As String

        sUserPrefix = oAppSettings.GetClinicalUser()
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            strsql = "SELECT "
            strsql = strsql & "  MAX( chkdoccode) do_code, "
            strsql = strsql & "  MAX(chkdocname) doc_name, "
            strsql = strsql & "  MAX(chkdocqul) docqul, "
            strsql = strsql & "  MAX(chkdocspc) spc_desc, "
            strsql = strsql & "  MAX(firstchkdoc) FCHKDOC, "
            strsql = strsql & "  MAX(firstchkdocname) FCHKNAME, "
            strsql = strsql & "  MAX(chkdocname) doc_name, "
            strsql = strsql & "  MAX(firstchkdocqual) FCHKQUAL, "
            strsql = strsql & "  MAX(firstchkdocspc) FCHKSPEC "
            strsql = strsql & "FROM "
            strsql = strsql & "  ( "
            strsql = strsql & "    SELECT "
            strsql = strsql & "      users.do_code chkdoccode, "
            strsql = strsql & "      'Dr.' "
            strsql = strsql & "      ||doctor.doc_name chkdocname, "
            strsql = strsql & "      doctor.DOC_QUAL chkdocqul, "
            strsql = strsql & "      DESIGNATION.DSG_NAME chkdocspc, "
            strsql = strsql & "      ''firstchkdoc, "
            strsql = strsql & "      ''firstchkdocname, "
            strsql = strsql & "      ''firstchkdocqual, "
            strsql = strsql & "      ''firstchkdocspc "
            strsql = strsql & "    FROM "
            strsql = strsql & "      Addendumentry, "
            strsql = strsql & "      users, "
            strsql = strsql & "      doctor, "
            strsql = strsql & "      Designation "
            strsql = strsql & "    WHERE "
            strsql = strsql & "      users.us_code        =Addendumentry.Aec_Appuscode "
            strsql = strsql & "    AND users.do_code(+)   =doctor.do_code "
            strsql = strsql & "    AND users.ds_code =Designation.ds_code(+) "
            ' The helper appends its parameters to the command here, while the text is still being
            ' built, so the IN-list values come before the bill serial and addendum number added
            ' below, which is the order of the ? markers in the finished text.
            strsql = strsql & "    AND Addendumentry.tsc_pdcodesub IN (" & AddInListParametersSkipEmpty(oOleDbCommand, pdcode.Trim()) & ") "
            strsql = strsql & "    AND Addendumentry.bmc_slno       = ? "
            strsql = strsql & "    AND Addendumentry.Aec_No = ?"
            strsql = strsql & "  ) "
            strsql = strsql & "  TESTTAB"
            oOleDbCommand.CommandText = strsql
            ' Added after the IN-list parameters to match marker order; adding these before the IN
            ' clause is built would bind the serial to the first test-code marker.
            oOleDbCommand.Parameters.AddWithValue("?", BmcSlno.Trim())
            oOleDbCommand.Parameters.AddWithValue("?", sAecno)

            ' Hands the full SQL text, which holds ? markers rather than the bound values, to the
            ' same SaveTextToFile writer the catch block uses.
            oAppSettings.SaveTextToFile(strsql)

            ' The Using block disposes the reader before the connection is closed, and the Finally
            ' block disposes command and connection on both the success and failure paths.
            Using oOledbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOledbDataReader)
            End Using
            oOleDbConnection.Close()

            Return oDataTable

        Catch ex As Exception
            ' The log line combines class and method names from reflection, the exception message
            ' and the raw URL of the current web request, so it reads HttpContext.Current and
            ' needs a request in progress.
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated code list into OleDb parameters and returns the matching placeholder
    ''' text for an IN clause. Each piece is trimmed, then one pair of enclosing single quotes is
    ''' removed and doubled inner quotes are collapsed, so quoted literals and bare codes both bind
    ''' as plain values. Example: "'A1', 'B''2',,C3" binds A1, B'2 and C3 and returns "?, ?, ?".
    ''' Only zero-length pieces are skipped; a piece of spaces becomes an empty value, and a comma
    ''' inside quotes still splits.
    ''' </summary>
    Private Shared Function AddInListParametersSkipEmpty(ByVal oCommand As OleDbCommand, ByVal sList As String) As String
        Dim sPlaceholders As String = ""
        For Each sItem As String In sList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sValue As String = sItem.Trim()
            ' The length check keeps a lone quote from counting as both opener and closer, which
            ' would give Substring a negative length.
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
            End If
            oCommand.Parameters.AddWithValue("?", sValue)
            ' The first placeholder goes in bare and later ones with a leading comma, so the
            ' number of markers always equals the number of parameters added.
            sPlaceholders &= If(sPlaceholders.Length = 0, "?", ", ?")
        Next
        Return sPlaceholders
    End Function

    ''' <summary>
    ''' Returns the patient's billed test lines within the date range joined to their test results,
    ''' with bill number, doctor code, result ranges, flags and formatted dates. The optional dates
    ''' default to midnight of the earliest DateTime, so a caller that omits them gets a range
    ''' inside that first day and must pass both dates to reach current bills.
    ''' </summary>
    Public Function GetLabResultsBillDetails(ByVal PatientNo As String, Optional ByVal FromDate As Date = #12:00:00 AM#, Optional ByVal ToDate As Date = #12:00:00 AM#) As System.Data.DataTable
        Dim oAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oOracleConnection As New OracleConnection
        Dim oOracleCommand As New OracleClient.OracleCommand
        Dim oDataTable As New DataTable
        Dim strsql As String = ""
        Dim Prefix As String = ""

        Try
            ' Uses OracleClient with GetConnectionStringForFunc instead of the OleDb connection
            ' string the other methods open.
            oOracleConnection.ConnectionString = oAppsettings.GetConnectionStringForFunc
            oOracleConnection.Open()
            oOracleCommand.Connection = oOracleConnection
            ' Stores the clinical user into the instance field sClinicalUser, so the value stays
            ' on this object after the call.
            sClinicalUser = oAppsettings.GetClinicalUser

            strsql = strsql & "  SELECT billdetl.bmc_slno,"
            strsql = strsql & "     billdetl.bmc_cnt,"
            strsql = strsql & "     billdetl.pd_code,"
            strsql = strsql & "     testresult.tsc_pdcodesub,"
            strsql = strsql & "     TESTRESULT.TSC_MAIN_PDCODESUB,"
            strsql = strsql & "     testresult.TESTREMARKS,"
            strsql = strsql & "     testresult.tsc_units,"
            strsql = strsql & "     testresult.tsc_result,"
            strsql = strsql & "     testresult.tsn_result,"
            strsql = strsql & "     testresult.tsc_normal,"
            ' Missing limits become 0 here, and the Panic and Abnormal expressions below read 0 as
            ' no limit.
            strsql = strsql & "     NVL(testresult.tsn_from_norm,0) tsn_from_norm,"
            strsql = strsql & "     NVL(testresult.panic_from,0) panic_from,"
            strsql = strsql & "     NVL(testresult.panic_to,0) panic_to,"
            strsql = strsql & "     NVL(testresult.tsn_to_norm,0) tsn_to_norm,"
            strsql = strsql & "     NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG,"
            strsql = strsql & "     testresult.bmd_coll,"
            strsql = strsql & "     NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile,"
            strsql = strsql & "     testresult.tsc_resultfilePATH,"
            strsql = strsql & "     testresult.tsc_resultfilename,"
            strsql = strsql & "     billdetl.bmd_date ,"
            strsql = strsql & "     testresult.pt_no,"
            strsql = strsql & "     testresult.TSC_CHECKED,"
            strsql = strsql & "     testresult.tsc_resultsymbol,"
            strsql = strsql & "     testresult.tsc_advice,"
            strsql = strsql & "     NVL(testresult.TSC_RESULTHIDE,'N') TSC_RESULTHIDE,"
            strsql = strsql & "     billmast.Do_Code,"
            strsql = strsql & "     testresult.TGN_NO,"
            ' Result timestamps come back as 12-hour text with an AM/PM marker rather than as date
            ' values.
            strsql = strsql & "     TO_CHAR (testresult.TSD_DOCTORVIEWDATE, 'dd/MM/yyyy hh:mi:ss AM') TSD_DOCTORVIEWDATE,"
            strsql = strsql & "     TO_CHAR (testresult.TSD_RSLTINFORMEDPATIENTDATE, 'dd/MM/yyyy hh:mi:ss AM') TSD_RSLTINFORMEDPATIENTDATE,"
            strsql = strsql & "     NVL(TSC_ABNORMAL,'N') TSC_ABNORMAL,"
            strsql = strsql & "     NVL(TSC_PANIC,'N') TSC_PANIC,"
            ' Panic is 1 when any of three checks hits: TSC_PANIC is 'Y', the result is below a
            ' nonzero PANIC_FROM, or it is above a nonzero PANIC_TO; the outer DECODE maps a sum
            ' of 0 to 0 and any other sum to 1. Example: limits 2 and 8 with result 9 give 0 + 0 +
            ' 1, so Panic is 1. A null result makes SIGN null, which DECODE sends to 0, and a
            ' limit stored as 0 is never checked.
            strsql = strsql & "     DECODE(DECODE(TSC_PANIC,'Y',1,0) " & _
                              "    + DECODE(NVL(PANIC_FROM,0),0,0,DECODE(SIGN(TSN_RESULT-PANIC_FROM),-1,1,0)) " & _
                              "+ DECODE(NVL(PANIC_TO,0),0,0,DECODE(SIGN(PANIC_TO-TSN_RESULT),-1,1,0)), 0,0,1) Panic,"
            ' Same scheme over the normal range: for limits 3.5 to 5.0 a result of 3.1 makes
            ' SIGN(3.1-3.5) equal -1, adding 1, so Abnormal is 1 even when TSC_ABNORMAL is 'N'.
            strsql = strsql & "     DECODE( DECODE(TSC_Abnormal,'Y',1,0) " & _
                              "+ DECODE(NVL(TSN_FROM_NORM,0),0,0,DECODE(SIGN(TSN_RESULT-TSN_FROM_NORM),-1,1,0)) " & _
                              "+ DECODE(NVL(TSN_TO_NORM,0),0,0,DECODE(SIGN(TSN_TO_NORM-TSN_RESULT),-1,1,0)),0,0,1) Abnormal,"
            strsql = strsql & "     TO_CHAR(testresult.bmd_coll,'dd/MM/yyyy') CollectedDate,"
            strsql = strsql & "     TO_CHAR(billdetl.bmd_date,'dd/MM/yyyy') Billdate"
            strsql = strsql & "   FROM testresult,"
            strsql = strsql & "     prodescription,"
            strsql = strsql & "     prodescription prosub,"
            strsql = strsql & "     prodescription promain,"
            strsql = strsql & "     billdetl,"
            strsql = strsql & "     billmast,"
            strsql = strsql & "     testgroup"
            ' The (+) marks testresult as the optional side of the join to billdetl, so billed
            ' lines without a result row can still come back with empty result columns.
            strsql = strsql & "   WHERE testresult.bmc_slno(+)         = billdetl.bmc_slno"
            strsql = strsql & "   AND testresult.bmc_cnt(+)            = billdetl.bmc_cnt"
            strsql = strsql & "   AND testresult.pd_code(+)            = billdetl.pd_code"
            strsql = strsql & "   AND billdetl.bmc_slno                = billmast.bmc_slno"
            strsql = strsql & "   AND testresult.tsc_pdcodesub      = prodescription.pd_code(+)"
            strsql = strsql & "   AND testresult.pd_code            = prosub.pd_code(+)"
            strsql = strsql & "   AND TESTRESULT.TSC_MAIN_PDCODESUB = PROMAIN.PD_CODE(+)"
            strsql = strsql & "   AND testresult.tsc_pdcodesub         =testgroup.tg_pdcode(+)"
            strsql = strsql & "   AND testresult.pd_code               =testgroup.pd_code(+)"
            ' Bound by name through OracleClient, unlike the positional ? markers of the OleDb
            ' methods.
            strsql = strsql & "   AND billmast.pt_no                 = :PatientNo"
            ' Both dates are written with the invariant culture as dd/MM/yyyy to match the TO_DATE
            ' mask, so the thread culture cannot swap day and month; the times 00:00:00 and
            ' 23:59:59 make whole days inclusive, so a bill late on ToDate still counts.
            strsql = strsql & "   AND billdetl.bmd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strsql = strsql & "   AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            oOracleCommand.CommandText = strsql
            ' A Nothing patient number is bound as an empty string instead of leaving the
            ' parameter value unset.
            oOracleCommand.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))

            Using oOleDbDataReader As OracleDataReader = oOracleCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            oOracleConnection.Close()

            Return oDataTable

        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            oOracleCommand.Dispose()
            oOleDbConnection.Dispose()
            oOracleConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active (GRC_STATUS 'Y') growth entries of type 'C', code and description, ordered by
    ''' description. A non-empty search is upper-cased and wrapped in %, so "coli" becomes "%COLI%"
    ''' and matches descriptions whose stored text contains COLI; any % or _ the caller types also
    ''' acts as a wildcard. A Nothing search value throws at Length, which the catch turns into a
    ''' Nothing result.
    ''' </summary>
    Public Function GetCulture(ByVal Searchval As String) As System.Data.DataTable
        Dim oAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim strsql As String = ""
        Dim Prefix As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppsettings.GetConnectionString
            oOleDbConnection.Open()

            oOleDbCommand.Connection = oOleDbConnection

            strsql = "SELECT GROWTH.GR_CODE,  (GROWTH.GRC_DESC) GRC_DESC  "
            strsql = strsql & "FROM GROWTH "
            strsql = strsql & "WHERE GROWTH.GRC_STATUS = 'Y' AND GROWTH.GRC_TYPE= 'C' "
            ' The parameter is added only together with its ? marker, so an empty search sends a
            ' command with no parameters.
            If Searchval.Length > 0 Then
                strsql = strsql & " AND GROWTH.GRC_DESC like ?"
                oOleDbCommand.Parameters.AddWithValue("?", "%" & Searchval.ToUpper & "%")
            End If
            strsql = strsql & " ORDER BY GROWTH.GRC_DESC "
            oOleDbCommand.CommandText = strsql


            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            oOleDbConnection.Close()
            Return oDataTable

        Catch ex As Exception
            ' This log line carries the method name, message and exception Source, without the
            ' request URL the two methods above record.
            oAppsettings.SaveTextToFile("LabResultDAL - Method : " & MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)

            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same query, search and error rules as GetCulture, but for growth entries of type 'I'.
    ''' </summary>
    Public Function GetIsolation(ByVal Searchval As String) As System.Data.DataTable
        Dim oAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim strsql As String = ""
        Dim Prefix As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppsettings.GetConnectionString
            oOleDbConnection.Open()

            oOleDbCommand.Connection = oOleDbConnection

            strsql = "SELECT GROWTH.GR_CODE,  (GROWTH.GRC_DESC) GRC_DESC  "
            strsql = strsql & "FROM GROWTH "
            strsql = strsql & "WHERE GROWTH.GRC_STATUS = 'Y' AND GROWTH.GRC_TYPE= 'I' "
            If Searchval.Length > 0 Then
                strsql = strsql & " AND GROWTH.GRC_DESC like ?"
                oOleDbCommand.Parameters.AddWithValue("?", "%" & Searchval.ToUpper & "%")
            End If
            strsql = strsql & " ORDER BY GROWTH.GRC_DESC "
            oOleDbCommand.CommandText = strsql


            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            oOleDbConnection.Close()
            Return oDataTable

        Catch ex As Exception
            oAppsettings.SaveTextToFile("LabResultDAL - Method : " & MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)

            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

End Class
