' Reads the audit history of three kinds of lab result (free-form reports in REPORTDEF, urine
' microscopy in URINEMICRO, differential counts in DCRESULT) from an OLE DB database into
' DataTables. Each kind has a pair of methods. A "Serail" method maps a sample serial, product
' code and count to the result's own serial number. The matching "Details" method takes that
' serial and returns the logged versions followed by the current version, with user and technician
' codes turned into names. Every method opens and disposes its own connection, shares no state
' with the others, and returns Nothing after logging any exception.
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

#Region "Get data functions"

   ''' <summary>
   ''' Returns every version of one free-form report: REPORTDEF_LOG rows first, then the live
   ''' REPORTDEF row. The SQL uses positional "?" placeholders, which OLE DB binds by the order the
   ''' parameters are added, not by name. Each AddWithValue call therefore sits right after the text
   ''' holding its placeholder, and all three receive the same trimmed serial. With the default ""
   ''' the query matches only rows whose RPC_SLNO equals an empty string.
   ''' </summary>
   Public Function GetFreeFormLogDetails(Optional ByVal RPCSLNO As String = "") As DataTable

        ''Connection oledbobject created with connection string  
        Dim dbcon As New AppSettings
        Dim adocom As New OleDbCommand
        Dim adocon As New OleDbConnection
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            adocon.ConnectionString = dbcon.GetConnectionString

            adocon.Open()
            adocom.Connection = adocon


            SQL += "SELECT RPC_SLNO, "
            ' The outer query turns the inner TESTCODE into a test description with a scalar
            ' subquery. If PRODESCRIPTION has no row for the code, TESTNAME is null. If it has
            ' more than one row, the database raises an error and the method returns Nothing.
            SQL += "  (SELECT PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE= TESTCODE "
            SQL += "  ) TESTNAME , "
            SQL += "  ETDATE, "
            SQL += "  EDDATE, "
            SQL += "  CHKDATE, "
            SQL += "  DFC_DESC, "
            SQL += "  REPORTHEAD, "
            SQL += "  RESULTDETAIL, "
            ' The inner query exposes raw codes under the aliases DONEBY, ENUSCODE, EDUSCODE and
            ' CHKUSCODE. The outer query reuses those names for the looked-up technician and user
            ' names, so callers see names, or null where no match exists, under the code column
            ' names.
            SQL += "  (SELECT LTC_DESC FROM LABTECHNICIAN WHERE LT_CODE= DONEBY "
            SQL += "  ) DONEBY, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=ENUSCODE "
            SQL += "  ) ENUSCODE, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=EDUSCODE "
            SQL += "  ) EDUSCODE, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=CHKUSCODE "
            SQL += "  ) CHKUSCODE "
            SQL += "FROM "
            SQL += "  (SELECT RPC_SLNO, "
            ' Log rows don't supply their own test code. Every row, logged or current, takes
            ' PD_CODE from the live REPORTDEF row for this serial. If that row is gone, TESTNAME
            ' is null throughout. If several exist, the subquery fails.
            SQL += "    ( SELECT PD_CODE FROM REPORTDEF WHERE RPC_SLNO=? "
            ' Binds the first placeholder, the one inside the TESTCODE subquery.
            adocom.Parameters.AddWithValue("?", Trim(RPCSLNO))
            SQL += "    ) TESTCODE, "
            SQL += "    RPD_ENTDATE ETDATE, "
            SQL += "    RPD_EDDATE EDDATE, "
            SQL += "    RPD_CHECKDATE CHKDATE, "
            SQL += "    RPC_CHECKUSCODE CHKUSCODE, "
            SQL += "    RPC_OLDUSCODE ENUSCODE, "
            SQL += "    RPC_EDUSCODE EDUSCODE, "
            SQL += "    DEFREPO.DFC_DESC, "
            SQL += "    RPC_HEAD REPORTHEAD, "
            SQL += "    RPC_DETAILS1 RESULTDETAIL, "
            SQL += "    RPC_DONE DONEBY, "
            ' SEQ is a constant tag: 1 for history rows and 2 for the live row. The final ORDER BY
            ' uses it to put all history before the current version.
            SQL += "    1 SEQ "
            ' The comma join with DEFREPO acts as an inner join. A log row whose DF_CODE has no
            ' DEFREPO entry is left out of the result.
            SQL += "  FROM REPORTDEF_LOG, "
            SQL += "    DEFREPO "
            SQL += "  WHERE DEFREPO.DF_CODE=REPORTDEF_LOG.DF_CODE "
            SQL += "  AND RPC_SLNO         = ? "
            ' Binds the second placeholder, the serial filter on the log branch.
            adocom.Parameters.AddWithValue("?", Trim(RPCSLNO))
            SQL += "  UNION ALL "
            SQL += "  SELECT RPC_SLNO, "
            SQL += "    REPORTDEF.PD_CODE TESTCODE, "
            SQL += "    RPD_DATE ETDATE, "
            ' The live row has no edit date. The null is cast to DATE so that this UNION ALL
            ' branch has the same column type as RPD_EDDATE in the log branch. The '' EDUSCODE
            ' below finds no user name in the outer lookup.
            SQL += "    CAST(NULL AS DATE) EDDATE, "
            ' The check date for the live row comes from the TESTRESULT row with the same sample
            ' serial, product code and count. Because this is a subquery and not a join, the live
            ' row still appears, with a null CHKDATE, when no TESTRESULT row exists.
            SQL += "    (SELECT TSD_CHECKDATE "
            SQL += "    FROM TESTRESULT "
            SQL += "    WHERE TESTRESULT.BMC_SLNO   =REPORTDEF.BMC_SLNO "
            SQL += "    AND TESTRESULT.TSC_PDCODESUB=REPORTDEF.PD_CODE "
            SQL += "    AND TESTRESULT.BMC_CNT      =REPORTDEF.BMC_CNT "
            SQL += "    ) CHKDATE, "
            SQL += "    RPC_CHECK CHKUSCODE, "
            SQL += "    REPORTDEF.US_CODE ENUSCODE, "
            SQL += "    '' EDUSCODE, "
            SQL += "    DEFREPO.DFC_DESC, "
            SQL += "    RPC_HEAD REPORTHEAD, "
            SQL += "    RPC_DETAILS1 RESULTDETAIL, "
            SQL += "    RPC_DONE DONEBY, "
            SQL += "    2 SEQ "
            SQL += "  FROM REPORTDEF, "
            SQL += "    DEFREPO "
            SQL += "  WHERE DEFREPO.DF_CODE=REPORTDEF.DF_CODE "
            SQL += "  AND RPC_SLNO         = ? "
            ' Binds the third placeholder, the serial filter on the live branch.
            adocom.Parameters.AddWithValue("?", Trim(RPCSLNO))
            SQL += "  ) "
            ' Sorting is by branch first, then by entry date. Suppose two log rows were entered on
            ' the 5th and the 3rd and the live row on the 1st. The result order is log 3rd, log
            ' 5th, live 1st, because SEQ outranks the date.
            SQL += "ORDER BY SEQ, "
            SQL += "  ETDATE "


            adocom.CommandText = SQL
            ' Load reads every row into the table. The Using block disposes the reader before the
            ' connection is closed.
            Using datareader As OleDbDataReader = adocom.ExecuteReader
                dt.Load(datareader)
            End Using
            ' Close runs only on success. The Finally block disposes the command and connection on
            ' both paths.
            adocon.Close()

            Return dt

        Catch ex As Exception
            Dim objAppSettings = dbcon
            ' The log message includes HttpContext.Current.Request.RawUrl, so this error path
            ' depends on being inside an HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure returns Nothing, while a serial with no rows returns an empty table. Callers
            ' must check for Nothing before using the result.
            Return Nothing
        Finally
            adocom.Dispose()
            adocon.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Finds the RPC_SLNO of the free-form report for a sample serial, product code and count, for
    ''' use as the key of GetFreeFormLogDetails. The inner join to TESTRESULT on the same three keys
    ''' means a report with no matching test result yields an empty table. Each matching TESTRESULT
    ''' row produces one output row, so duplicates appear if TESTRESULT holds several rows for the
    ''' key.
    ''' </summary>
    Public Function GetFreeFormLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        ''Connection oledbobject created with connection string  
        Dim dbcon As New AppSettings
        Dim adocom As New OleDbCommand
        Dim adocon As New OleDbConnection
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            adocon.ConnectionString = dbcon.GetConnectionString

            adocon.Open()

            adocom.Connection = adocon

            SQL += "SELECT RPC_SLNO "
            SQL += "FROM REPORTDEF, "
            SQL += "  TESTRESULT "
            SQL += "WHERE TESTRESULT.BMC_SLNO   =REPORTDEF.BMC_SLNO "
            SQL += "AND TESTRESULT.TSC_PDCODESUB=REPORTDEF.PD_CODE "
            SQL += "AND TESTRESULT.BMC_CNT      =REPORTDEF.BMC_CNT "
            SQL += "AND REPORTDEF.BMC_SLNO      =? "
            ' The three parameters must be added in the same order as the placeholders: serial,
            ' product code, count. Each value is trimmed, and VB's Trim turns Nothing into "".
            adocom.Parameters.AddWithValue("?", Trim(BmcSlno))
            SQL += "AND REPORTDEF.PD_CODE       =? "
            adocom.Parameters.AddWithValue("?", Trim(PdCode))
            SQL += "AND REPORTDEF.BMC_CNT       =?"
            adocom.Parameters.AddWithValue("?", Trim(BmcCnt))

            adocom.CommandText = SQL
            Using datareader As OleDbDataReader = adocom.ExecuteReader
                dt.Load(datareader)
            End Using


            adocon.Close()

            Return dt

        Catch ex As Exception
            ' Same logging and Nothing-on-failure contract as the details query.
            Dim objAppSettings = dbcon
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocom.Dispose()
            adocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Same lookup as GetFreeFormLogSerail, run against URINEMICRO, returning URC_SLNO as the key
    ''' for GetUrineMicroLogDetails. The result is empty unless both the URINEMICRO row and a
    ''' matching TESTRESULT row exist.
    ''' </summary>
    Public Function GetUrineMicroLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        ''Connection oledbobject created with connection string  
        Dim dbcon As New AppSettings
        Dim adocom As New OleDbCommand
        Dim adocon As New OleDbConnection
        Dim SQL As String = ""

        Dim dt As New DataTable
        Try
            adocon.ConnectionString = dbcon.GetConnectionString

            adocon.Open()

            adocom.Connection = adocon

            SQL = "SELECT URC_SLNO "
            SQL += "FROM URINEMICRO, "
            SQL += "  TESTRESULT "
            SQL += "WHERE TESTRESULT.BMC_SLNO   =URINEMICRO.BMC_SLNO "
            SQL += "AND TESTRESULT.TSC_PDCODESUB=URINEMICRO.PD_CODE "
            SQL += "AND TESTRESULT.BMC_CNT      =URINEMICRO.BMC_CNT "
            SQL += "AND URINEMICRO.BMC_SLNO     =? "
            ' Bound by position in the order serial, product code, count, matching the
            ' placeholders above.
            adocom.Parameters.AddWithValue("?", Trim(BmcSlno))
            SQL += "AND URINEMICRO.PD_CODE      =? "
            adocom.Parameters.AddWithValue("?", Trim(PdCode))
            SQL += "AND URINEMICRO.BMC_CNT      =?"
            adocom.Parameters.AddWithValue("?", Trim(BmcCnt))

            adocom.CommandText = SQL

            Using datareader As OleDbDataReader = adocom.ExecuteReader
                dt.Load(datareader)
            End Using


            adocon.Close()

            Return dt

        Catch ex As Exception
            ' Same logging and Nothing-on-failure contract as the other queries.
            Dim objAppSettings = dbcon
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocom.Dispose()
            adocon.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Returns every version of one urine microscopy result: URINEMICRO_LOG rows (SEQ 1), then the
    ''' live row (SEQ 2), with the same outer name lookups and ordering as the free-form history.
    ''' Unlike that query, there is no DEFREPO join, so no log row is filtered out. The live row
    ''' also joins TESTRESULT directly, so it is missing from the result when no matching TESTRESULT
    ''' row exists.
    ''' </summary>
    Public Function GetUrineMicroLogDetails(Optional ByVal URCSLNO As String = "") As DataTable

        ''Connection oledbobject created with connection string  
        Dim dbcon As New AppSettings
        Dim adocom As New OleDbCommand
        Dim adocon As New OleDbConnection
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            adocon.ConnectionString = dbcon.GetConnectionString

            adocon.Open()
            adocom.Connection = adocon

            SQL = "SELECT URC_SLNO, "
            SQL += "  (SELECT PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE= TESTCODE "
            SQL += "  ) TESTNAME , "
            SQL += "  ETDATE, "
            SQL += "  EDDATE, "
            SQL += "  CHKDATE, "
            SQL += "  URC_PUS, "
            SQL += "  URC_RBC, "
            SQL += "  URC_EPITH, "
            SQL += "  URC_CRYSTAL, "
            SQL += "  URC_CAST, "
            SQL += "  URC_PARASITE, "
            SQL += "  REMARKS, "
            SQL += "  (SELECT LTC_DESC FROM LABTECHNICIAN WHERE LT_CODE= DONEBY "
            SQL += "  ) DONEBY, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=ENUSCODE "
            SQL += "  ) ENUSCODE, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=EDUSCODE "
            SQL += "  ) EDUSCODE, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=CHKUSCODE "
            SQL += "  ) CHKUSCODE "
            SQL += "FROM "
            SQL += "  (SELECT URC_SLNO, "
            ' As with free-form reports, every row's test code comes from the live URINEMICRO row.
            ' All three placeholders are bound to the same trimmed serial, in text order.
            SQL += "    ( SELECT PD_CODE FROM URINEMICRO WHERE URC_SLNO=? "
            adocom.Parameters.AddWithValue("?", Trim(URCSLNO))
            SQL += "    ) TESTCODE, "
            SQL += "    URD_ENTDATE ETDATE, "
            SQL += "    URD_EDDATE EDDATE, "
            SQL += "    URD_CHECKDATE CHKDATE, "
            SQL += "    URC_CHECKUSCODE CHKUSCODE, "
            SQL += "    URC_OLDUSCODE ENUSCODE, "
            SQL += "    URC_EDUSCODE EDUSCODE, "
            SQL += "    URC_PUS, "
            SQL += "    URC_RBC, "
            SQL += "    URC_EPITH, "
            SQL += "    URC_CRYSTAL, "
            SQL += "    URC_CAST, "
            SQL += "    URC_PARASITE, "
            SQL += "    REMARKS, "
            SQL += "    URD_DONE DONEBY, "
            SQL += "    1 SEQ "
            SQL += "  FROM URINEMICRO_LOG "
            SQL += "  WHERE URC_SLNO = ? "
            adocom.Parameters.AddWithValue("?", Trim(URCSLNO))
            SQL += "  UNION ALL "
            SQL += "  SELECT URC_SLNO, "
            SQL += "    URINEMICRO.PD_CODE TESTCODE, "
            SQL += "    URD_DATE ETDATE, "
            ' The typed null keeps the EDDATE column compatible with URD_EDDATE in the log branch.
            ' The live row's check date and check user come from TESTRESULT, whose check-user
            ' column is spelled TSC_CHEKUSCODE.
            SQL += "    CAST(NULL AS DATE) EDDATE, "
            SQL += "    TSD_CHECKDATE CHKDATE, "
            SQL += "    TSC_CHEKUSCODE CHKUSCODE, "
            SQL += "    URINEMICRO.US_CODE ENUSCODE, "
            SQL += "    '' EDUSCODE, "
            SQL += "    URC_PUS, "
            SQL += "    URC_RBC, "
            SQL += "    URC_EPITH, "
            SQL += "    URC_CRYSTAL, "
            SQL += "    URC_CAST, "
            SQL += "    URC_PARASITE, "
            SQL += "    REMARKS, "
            SQL += "    URD_DONE DONEBY, "
            SQL += "    2 SEQ "
            SQL += "  FROM URINEMICRO, "
            SQL += "    TESTRESULT "
            ' This placeholder comes before the join conditions in the text, so it is the third
            ' one bound.
            SQL += "  WHERE URC_SLNO              = ? "
            adocom.Parameters.AddWithValue("?", Trim(URCSLNO))
            SQL += "  AND TESTRESULT.BMC_SLNO     =URINEMICRO.BMC_SLNO "
            SQL += "  AND TESTRESULT.TSC_PDCODESUB=URINEMICRO.PD_CODE "
            SQL += "  AND TESTRESULT.BMC_CNT      =URINEMICRO.BMC_CNT "
            SQL += "  ) "
            SQL += "ORDER BY SEQ, "
            ' Ordered by SEQ and then entry date, so history rows come first in entry order and
            ' the live row comes last.
            SQL += "  ETDATE"

            adocom.CommandText = SQL
            Using datareader As OleDbDataReader = adocom.ExecuteReader
                dt.Load(datareader)
            End Using

            ' Close runs only on success. The Finally block disposes on every path.
            adocon.Close()

            Return dt

        Catch ex As Exception
            Dim objAppSettings = dbcon
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure, and an empty table means no rows for the serial.
            Return Nothing
        Finally
            adocom.Dispose()
            adocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Same lookup pattern for differential counts: DCRESULT joined to TESTRESULT on serial,
    ''' product code and count, returning DCC_SLNO as the key for GetDCLogDetails. The result is
    ''' empty when either side is missing.
    ''' </summary>
    Public Function GetDCLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        ''Connection oledbobject created with connection string  
        Dim dbcon As New AppSettings
        Dim adocom As New OleDbCommand
        Dim adocon As New OleDbConnection
        Dim SQL As String = ""

        Dim dt As New DataTable
        Try
            adocon.ConnectionString = dbcon.GetConnectionString

            adocon.Open()

            adocom.Connection = adocon

            SQL = "SELECT DCC_SLNO "
            SQL += "FROM DCRESULT, "
            SQL += "  TESTRESULT "
            SQL += "WHERE TESTRESULT.BMC_SLNO   =DCRESULT.BMC_SLNO "
            SQL += "AND TESTRESULT.TSC_PDCODESUB=DCRESULT.PD_CODE "
            SQL += "AND TESTRESULT.BMC_CNT      =DCRESULT.BMC_CNT "
            SQL += "AND DCRESULT.BMC_SLNO       =? "
            ' Bound by position in the order serial, product code, count.
            adocom.Parameters.AddWithValue("?", Trim(BmcSlno))
            SQL += "AND DCRESULT.PD_CODE        =? "
            adocom.Parameters.AddWithValue("?", Trim(PdCode))
            SQL += "AND DCRESULT.BMC_CNT        =?"
            adocom.Parameters.AddWithValue("?", Trim(BmcCnt))

            adocom.CommandText = SQL
            Using datareader As OleDbDataReader = adocom.ExecuteReader
                dt.Load(datareader)
            End Using

            adocon.Close()

            Return dt

        Catch ex As Exception
            Dim objAppSettings = dbcon
            ' Same logging and Nothing-on-failure contract as the other queries.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocom.Dispose()
            adocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns every version of one differential count: DCRESULT_LOG rows (SEQ 1), then the live
    ''' DCRESULT row (SEQ 2), with the count columns passed through unchanged. The structure matches
    ''' GetUrineMicroLogDetails. The live row needs a matching TESTRESULT row, and the test code for
    ''' all rows comes from the live DCRESULT row.
    ''' </summary>
    Public Function GetDCLogDetails(Optional ByVal DCCSLNO As String = "") As DataTable

        ''Connection oledbobject created with connection string  
        Dim dbcon As New AppSettings
        Dim adocom As New OleDbCommand
        Dim adocon As New OleDbConnection
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            adocon.ConnectionString = dbcon.GetConnectionString

            adocon.Open()
            adocom.Connection = adocon


            SQL = "SELECT DCC_SLNO, "
            SQL += "  (SELECT PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE= TESTCODE "
            SQL += "  ) TESTNAME , "
            SQL += "  ETDATE, "
            SQL += "  EDDATE, "
            SQL += "  CHKDATE, "
            SQL += "  DCC_NEUTRO, "
            SQL += "  DCC_LYMPH, "
            SQL += "  DCC_EOSIN, "
            SQL += "  DCC_MONO, "
            SQL += "  DCC_BASO, "
            SQL += "  DCC_BLAST, "
            SQL += "  DCC_PMYELO, "
            SQL += "  DCC_MYELO, "
            SQL += "  DCC_MMYELO, "
            SQL += "  DCC_STAB, "
            SQL += "  DCC_OTHERS, "
            SQL += "  (SELECT LTC_DESC FROM LABTECHNICIAN WHERE LT_CODE= DONEBY "
            SQL += "  ) DONEBY, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=ENUSCODE "
            SQL += "  ) ENUSCODE, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=EDUSCODE "
            SQL += "  ) EDUSCODE, "
            SQL += "  (SELECT USC_NAME FROM USERS WHERE US_CODE=CHKUSCODE "
            SQL += "  ) CHKUSCODE "
            SQL += "FROM "
            SQL += "  (SELECT DCC_SLNO, "
            SQL += "    ( SELECT PD_CODE FROM DCRESULT WHERE DCC_SLNO=?  "
            ' The first of three placeholders, all bound to the same trimmed serial in text order.
            adocom.Parameters.AddWithValue("?", Trim(DCCSLNO))
            SQL += "    ) TESTCODE, "
            SQL += "    DCD_ENTDATE ETDATE, "
            SQL += "    DCD_EDDATE EDDATE, "
            SQL += "    DCD_CHECKDATE CHKDATE, "
            SQL += "    DCC_CHECKUSCODE CHKUSCODE, "
            SQL += "    DCC_OLDUSCODE ENUSCODE, "
            SQL += "    DCC_EDUSCODE EDUSCODE, "
            SQL += "    DCC_NEUTRO, "
            SQL += "    DCC_LYMPH, "
            SQL += "    DCC_EOSIN, "
            SQL += "    DCC_MONO, "
            SQL += "    DCC_BASO, "
            SQL += "    DCC_BLAST, "
            SQL += "    DCC_PMYELO, "
            SQL += "    DCC_MYELO, "
            SQL += "    DCC_MMYELO, "
            SQL += "    DCC_STAB, "
            SQL += "    DCC_OTHERS, "
            ' The technician code is read from a column named RPC_DONE in DCRESULT_LOG, and in
            ' DCRESULT in the live branch. It is renamed DONEBY and then resolved to a name
            ' through LABTECHNICIAN.
            SQL += "    RPC_DONE DONEBY, "
            SQL += "    1 SEQ "
            SQL += "  FROM DCRESULT_LOG "
            SQL += "  WHERE DCC_SLNO = ? "
            adocom.Parameters.AddWithValue("?", Trim(DCCSLNO))
            SQL += "  UNION ALL "
            SQL += "  SELECT DCC_SLNO, "
            SQL += "    DCRESULT.PD_CODE TESTCODE, "
            SQL += "    DCD_DATE ETDATE, "
            ' The typed null keeps the UNION ALL column types aligned with DCD_EDDATE in the log
            ' branch. The '' EDUSCODE means the live row never shows an editing user.
            SQL += "    CAST(NULL AS DATE) EDDATE, "
            SQL += "    TSD_CHECKDATE CHKDATE, "
            SQL += "    TSC_CHEKUSCODE CHKUSCODE, "
            SQL += "    DCRESULT.US_CODE ENUSCODE, "
            SQL += "    '' EDUSCODE, "
            SQL += "    DCC_NEUTRO, "
            SQL += "    DCC_LYMPH, "
            SQL += "    DCC_EOSIN, "
            SQL += "    DCC_MONO, "
            SQL += "    DCC_BASO, "
            SQL += "    DCC_BLAST, "
            SQL += "    DCC_PMYELO, "
            SQL += "    DCC_MYELO, "
            SQL += "    DCC_MMYELO, "
            SQL += "    DCC_STAB, "
            SQL += "    DCC_OTHERS, "
            SQL += "    RPC_DONE DONEBY, "
            SQL += "    2 SEQ "
            SQL += "  FROM DCRESULT, "
            SQL += "    TESTRESULT "
            SQL += "  WHERE DCC_SLNO              = ? "
            ' This third placeholder binds the serial on the live branch, before the TESTRESULT
            ' join conditions.
            adocom.Parameters.AddWithValue("?", Trim(DCCSLNO))
            SQL += "  AND TESTRESULT.BMC_SLNO     =DCRESULT.BMC_SLNO "
            SQL += "  AND TESTRESULT.TSC_PDCODESUB=DCRESULT.PD_CODE "
            SQL += "  AND TESTRESULT.BMC_CNT      =DCRESULT.BMC_CNT "
            SQL += "  ) "
            SQL += "ORDER BY SEQ, "
            ' History rows come before the live row, each group ordered by entry date.
            SQL += "  ETDATE"

            adocom.CommandText = SQL

            Using datareader As OleDbDataReader = adocom.ExecuteReader
                dt.Load(datareader)
            End Using

            ' Close runs only on success, and the Finally block disposes the command and
            ' connection in all cases.
            adocon.Close()

            Return dt

        Catch ex As Exception
            Dim objAppSettings = dbcon
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure is reported as Nothing, not as an empty table.
            Return Nothing
        Finally
            adocom.Dispose()
            adocon.Dispose()
        End Try


    End Function


#End Region

End Class
