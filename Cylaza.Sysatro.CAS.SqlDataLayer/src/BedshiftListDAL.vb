' Serves two flows from one stateless data class: bed-shift requests that move through status
' columns of BEDSHIFTREQUEST, and discharge bills whose payment is split among payees. The request
' lists differ only in which statuses they demand, and UpdateSave and Delete write the IP approval
' step that those lists read. The allocation methods list pending bills, load one bill, its
' advances and new numbers, and DeleteDisbillPayeeAlloc undoes what the partial class saves. Every
' method opens and disposes its own OleDb connection and turns an exception into a logged return
' value such as Nothing, False, 0, an empty string or a table.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization

Imports Cylaza.Sysatro.CAS.Core
Imports System.IO

''' <summary>
''' The class has no fields, so instances carry no state between calls and methods can be called in
''' any order. Each call builds its own AppSettings, connection and command.
''' </summary>
Public Class BedshiftListDAL

    ''' <summary>
    ''' Reads the IPPARAM row of one hospital code, including IPC_SHIFTREQAUTOAPPROVE, the flag name
    ''' on which UpdateSave chooses its statement. An unknown code gives an empty table; Nothing
    ''' comes only from the Catch, so callers must handle both.
    ''' </summary>
    Public Function GetIPparamdetl(ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT IPD_WDATE,ipn_netdecround,ipn_crdecround, "
            sSqlString += "       IPC_SHIFTREQAUTOAPPROVE  "
            sSqlString += "  FROM IPPARAM "
            ' Single quotes in the code are doubled so the value stays one SQL literal. For
            ' example, O'K becomes 'O''K'. The same escaping is used for every concatenated value
            ' in this class unless noted.
            sSqlString += " WHERE MH_CODE = '" & Replace(mhcode, "'", "''") & "'  "
            oCommand.CommandText = sSqlString
            ' Using closes the reader once DataTable.Load has read every row, before the table is
            ' returned.
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so these methods expect to run
            ' inside a web request.
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists requests whose assessment is complete ('C') and whose IP approval is still pending,
    ''' newest first. Because of NVL, a null approval status counts as 'P' and a null cancel flag as
    ''' 'N', so rows where those columns were never set still appear.
    ''' </summary>
    Public Function GetIPApprvlPending(ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT BSD_DATE, "
            sSqlString += "       BSC_SLNO, "
            sSqlString += "       BEDSHIFTREQUEST.PT_NO, "
            sSqlString += "       BEDSHIFTREQUEST.IP_NO, "
            sSqlString += "       BSC_REQBDCODE, "
            sSqlString += "       BSC_REQRTCODE, "
            sSqlString += "       BSC_REQRCCODE, "
            ' Each description comes from a scalar subquery, so a code with no match yields a null
            ' description instead of dropping the request.
            sSqlString += "       (select RCC_DESC from roomcategory where roomcategory.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) BSC_REQRCCODEDESC, "
            sSqlString += "       BSC_REQNSCODE, "
            sSqlString += "       BSD_REQUSCODE, "
            ' Oracle treats a substr start position of 0 as 1, so this keeps the first 50
            ' characters of the name.
            sSqlString += "       substr(IPADMISS.PTC_PTNAME,0,50) PTC_PTNAME, "
            sSqlString += "       IPADMISS.DO_CODE, "
            sSqlString += "       (select DOC_NAME from doctor where doctor.DO_CODE=ipadmiss.DO_CODE) DOCNAME, "
            sSqlString += "       BEDSHIFTREQUEST.BD_CODE, "
            sSqlString += "       (select bdc_no from bed where bed.bd_code=BEDSHIFTREQUEST.BD_CODE) bdc_no, "
            sSqlString += "       BEDSHIFTREQUEST.RT_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.RC_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.NS_CODE, "
            sSqlString += "       (select NSC_DESC from nurstation where nurstation.NS_CODE= BEDSHIFTREQUEST.NS_CODE) NSC_DESC, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_OCCUPTYPE, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_REMARKS, "
            sSqlString += "       IPADMISS.SA_CODE, "
            sSqlString += "       (select SAC_ALIAS from salutation where salutation.SA_CODE=IPADMISS.SA_CODE) SAC_ALIAS, "
            ' This list returns the assessment remarks, while the approved and later lists return
            ' the IP approval remarks in that position.
            sSqlString += "       BSC_ASSESSREMARKS "
            ' The comma join with the IP_NO equality below is an inner join, so a request without
            ' an IPADMISS row is left out.
            sSqlString += "  FROM BEDSHIFTREQUEST, IPADMISS "
            ' Unlike the other request lists, this one has no ipc_status IS NULL condition, so
            ' requests appear whatever the admission's status.
            sSqlString += " WHERE     NVL (BSC_ASSESSTATUS, 'P') = 'C' "
            sSqlString += "       AND NVL (BSC_IPAPROVSTATUS, 'P') = 'P' "
            sSqlString += "       AND NVL (BSC_CANCEL, 'N') = 'N' "
            sSqlString += "       AND BEDSHIFTREQUEST.MH_CODE = '" & Replace(mhcode, "'", "''") & "' "
            sSqlString += "       AND BEDSHIFTREQUEST.IP_NO = IPADMISS.IP_NO ORDER BY BSD_DATE desc"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists requests that have passed both assessment and IP approval ('C'), newest first. It uses
    ''' the same columns as GetIPApprvlPending, but the last one is the IP approval remarks.
    ''' </summary>
    Public Function GetIPApprvd(ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT BSD_DATE, "
            sSqlString += "       BSC_SLNO, "
            sSqlString += "       BEDSHIFTREQUEST.PT_NO, "
            sSqlString += "       BEDSHIFTREQUEST.IP_NO, "
            sSqlString += "       BSC_REQBDCODE, "
            sSqlString += "       BSC_REQRTCODE, "
            sSqlString += "       BSC_REQRCCODE, "
            sSqlString += "       (select RCC_DESC from roomcategory where roomcategory.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) BSC_REQRCCODEDESC, "
            sSqlString += "       BSC_REQNSCODE, "
            sSqlString += "       BSD_REQUSCODE, "
            sSqlString += "       substr(IPADMISS.PTC_PTNAME,0,50) PTC_PTNAME, "
            sSqlString += "       IPADMISS.DO_CODE, "
            sSqlString += "       (select DOC_NAME from doctor where doctor.DO_CODE=ipadmiss.DO_CODE) DOCNAME, "
            sSqlString += "       BEDSHIFTREQUEST.BD_CODE, "
            sSqlString += "       (select bdc_no from bed where bed.bd_code=BEDSHIFTREQUEST.BD_CODE) bdc_no, "
            sSqlString += "       BEDSHIFTREQUEST.RT_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.RC_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.NS_CODE, "
            sSqlString += "       (select NSC_DESC from nurstation where nurstation.NS_CODE= BEDSHIFTREQUEST.NS_CODE) NSC_DESC, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_OCCUPTYPE, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_REMARKS, "
            sSqlString += "       IPADMISS.SA_CODE, "
            sSqlString += "       (select SAC_ALIAS from salutation where salutation.SA_CODE=IPADMISS.SA_CODE) SAC_ALIAS, "
            sSqlString += "       BSC_IPAPROVREMARKS "
            sSqlString += "  FROM BEDSHIFTREQUEST, IPADMISS "
            sSqlString += " WHERE     NVL (BSC_ASSESSTATUS, 'P') = 'C' "
            ' BSC_SHIFTSTATUS is not checked here, so approved requests stay listed whatever their
            ' shift status. GetNSApprvlPending adds that condition.
            sSqlString += "       AND NVL (BSC_IPAPROVSTATUS, 'P') = 'C' "
            sSqlString += "       AND NVL (BSC_CANCEL, 'N') = 'N' "
            ' Only admissions with an empty ipc_status are kept, so a request disappears from this
            ' list once its admission's status is set.
            sSqlString += "       AND ipadmiss.ipc_status IS NULL "
            sSqlString += "       AND BEDSHIFTREQUEST.MH_CODE = '" & Replace(mhcode, "'", "''") & "' "
            sSqlString += "       AND BEDSHIFTREQUEST.IP_NO = IPADMISS.IP_NO ORDER BY BSD_DATE desc "
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' First stage of the flow: requests with both the assessment and IP approval status still
    ''' pending, where null counts as 'P', for admissions with an empty ipc_status.
    ''' </summary>
    Public Function GetAssmntPending(ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT BSD_DATE, "
            sSqlString += "       BSC_SLNO, "
            sSqlString += "       BEDSHIFTREQUEST.PT_NO, "
            sSqlString += "       BEDSHIFTREQUEST.IP_NO, "
            sSqlString += "       BSC_REQBDCODE, "
            sSqlString += "       BSC_REQRTCODE, "
            sSqlString += "       BSC_REQRCCODE, "
            sSqlString += "       (select RCC_DESC from roomcategory where roomcategory.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) BSC_REQRCCODEDESC, "
            sSqlString += "       BSC_REQNSCODE, "
            sSqlString += "       BSD_REQUSCODE, "
            sSqlString += "       substr(IPADMISS.PTC_PTNAME,0,50) PTC_PTNAME, "
            sSqlString += "       IPADMISS.DO_CODE, "
            sSqlString += "       (select DOC_NAME from doctor where doctor.DO_CODE=ipadmiss.DO_CODE) DOCNAME, "
            sSqlString += "       BEDSHIFTREQUEST.BD_CODE, "
            sSqlString += "       (select bdc_no from bed where bed.bd_code=BEDSHIFTREQUEST.BD_CODE) bdc_no, "
            sSqlString += "       BEDSHIFTREQUEST.RT_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.RC_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.NS_CODE, "
            sSqlString += "       (select NSC_DESC from nurstation where nurstation.NS_CODE= BEDSHIFTREQUEST.NS_CODE) NSC_DESC, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_OCCUPTYPE, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_REMARKS, "
            sSqlString += "       IPADMISS.SA_CODE, "
            ' This list ends with the salutation and returns no remarks column, unlike the
            ' later-stage lists.
            sSqlString += "       (select SAC_ALIAS from salutation where salutation.SA_CODE=IPADMISS.SA_CODE) SAC_ALIAS "
            sSqlString += "  FROM BEDSHIFTREQUEST, IPADMISS "
            ' Once the assessment status becomes 'C' the request leaves this list and, while its
            ' IP approval is pending, appears in GetIPApprvlPending.
            sSqlString += " WHERE     NVL (BSC_ASSESSTATUS, 'P') = 'P' "
            sSqlString += "       AND NVL (BSC_IPAPROVSTATUS, 'P') = 'P' "
            sSqlString += "       AND NVL (BSC_CANCEL, 'N') = 'N' "
            sSqlString += "       AND ipadmiss.ipc_status IS NULL "
            sSqlString += "       AND BEDSHIFTREQUEST.MH_CODE = '" & Replace(mhcode, "'", "''") & "' "
            sSqlString += "       AND BEDSHIFTREQUEST.IP_NO = IPADMISS.IP_NO ORDER BY BSD_DATE desc"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists requests that have passed assessment and IP approval but whose BSC_SHIFTSTATUS is
    ''' still pending, where null counts as 'P', newest first.
    ''' </summary>
    Public Function GetNSApprvlPending(ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT BSD_DATE, "
            sSqlString += "       BSC_SLNO, "
            sSqlString += "       BEDSHIFTREQUEST.PT_NO, "
            sSqlString += "       BEDSHIFTREQUEST.IP_NO, "
            sSqlString += "       BSC_REQBDCODE, "
            sSqlString += "       BSC_REQRTCODE, "
            sSqlString += "       BSC_REQRCCODE, "
            sSqlString += "       (select RCC_DESC from roomcategory where roomcategory.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) BSC_REQRCCODEDESC, "
            sSqlString += "       BSC_REQNSCODE, "
            sSqlString += "       BSD_REQUSCODE, "
            sSqlString += "       substr(IPADMISS.PTC_PTNAME,0,50) PTC_PTNAME, "
            sSqlString += "       IPADMISS.DO_CODE, "
            sSqlString += "       (select DOC_NAME from doctor where doctor.DO_CODE=ipadmiss.DO_CODE) DOCNAME, "
            sSqlString += "       BEDSHIFTREQUEST.BD_CODE, "
            sSqlString += "       (select bdc_no from bed where bed.bd_code=BEDSHIFTREQUEST.BD_CODE) bdc_no, "
            sSqlString += "       BEDSHIFTREQUEST.RT_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.RC_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.NS_CODE, "
            sSqlString += "       (select NSC_DESC from nurstation where nurstation.NS_CODE= BEDSHIFTREQUEST.NS_CODE) NSC_DESC, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_OCCUPTYPE, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_REMARKS, "
            sSqlString += "       IPADMISS.SA_CODE, "
            sSqlString += "       (select SAC_ALIAS from salutation where salutation.SA_CODE=IPADMISS.SA_CODE) SAC_ALIAS, "
            sSqlString += "       bsc_ipaprovremarks "
            sSqlString += "  FROM BEDSHIFTREQUEST, IPADMISS "
            sSqlString += " WHERE     NVL (BSC_ASSESSTATUS, 'P') = 'C' "
            sSqlString += "       AND NVL (BSC_IPAPROVSTATUS, 'P') = 'C' "
            ' A null shift status is treated as pending, so an approved request shows here until
            ' its shift status is written.
            sSqlString += "       AND NVL (BSC_SHIFTSTATUS, 'P') = 'P' "
            sSqlString += "       AND NVL (BSC_CANCEL, 'N') = 'N' "
            sSqlString += "       AND ipadmiss.ipc_status IS NULL "
            sSqlString += "       AND BEDSHIFTREQUEST.MH_CODE = '" & Replace(mhcode, "'", "''") & "' "
            sSqlString += "       AND BEDSHIFTREQUEST.IP_NO = IPADMISS.IP_NO ORDER BY BSD_DATE desc"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same stage as GetNSApprvlPending, but it filters on BSC_REQNSAPPROVAL, the column UpdateSave
    ''' writes when auto-approve is 'Y'.
    ''' </summary>
    Public Function GetREQNSApprvlPending(ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT BSD_DATE, "
            sSqlString += "       BSC_SLNO, "
            sSqlString += "       BEDSHIFTREQUEST.PT_NO, "
            sSqlString += "       BEDSHIFTREQUEST.IP_NO, "
            sSqlString += "       BSC_REQBDCODE, "
            sSqlString += "       BSC_REQRTCODE, "
            sSqlString += "       BSC_REQRCCODE, "
            sSqlString += "       (select RCC_DESC from roomcategory where roomcategory.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) BSC_REQRCCODEDESC, "
            sSqlString += "       BSC_REQNSCODE, "
            sSqlString += "       BSD_REQUSCODE, "
            sSqlString += "       substr(IPADMISS.PTC_PTNAME,0,50) PTC_PTNAME, "
            sSqlString += "       IPADMISS.DO_CODE, "
            sSqlString += "       (select DOC_NAME from doctor where doctor.DO_CODE=ipadmiss.DO_CODE) DOCNAME, "
            sSqlString += "       BEDSHIFTREQUEST.BD_CODE, "
            sSqlString += "       (select bdc_no from bed where bed.bd_code=BEDSHIFTREQUEST.BD_CODE) bdc_no, "
            sSqlString += "       BEDSHIFTREQUEST.RT_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.RC_CODE, "
            sSqlString += "       BEDSHIFTREQUEST.NS_CODE, "
            sSqlString += "       (select NSC_DESC from nurstation where nurstation.NS_CODE= BEDSHIFTREQUEST.NS_CODE) NSC_DESC, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_OCCUPTYPE, "
            sSqlString += "       BEDSHIFTREQUEST.BSC_REMARKS, "
            sSqlString += "       IPADMISS.SA_CODE, "
            sSqlString += "       (select SAC_ALIAS from salutation where salutation.SA_CODE=IPADMISS.SA_CODE) SAC_ALIAS, "
            sSqlString += "       bsc_ipaprovremarks "
            sSqlString += "  FROM BEDSHIFTREQUEST, IPADMISS "
            sSqlString += " WHERE     NVL (BSC_ASSESSTATUS, 'P') = 'C' "
            sSqlString += "       AND NVL (BSC_IPAPROVSTATUS, 'P') = 'C' "
            ' Unlike the NVL-wrapped status tests, this comparison has no default, so a null
            ' BSC_REQNSAPPROVAL never matches and only rows explicitly set to 'P' appear.
            sSqlString += "       AND BSC_REQNSAPPROVAL = 'P' "
            sSqlString += "       AND NVL (BSC_CANCEL, 'N') = 'N' "
            sSqlString += "       AND ipadmiss.ipc_status IS NULL "
            sSqlString += "       AND BEDSHIFTREQUEST.MH_CODE = '" & Replace(mhcode, "'", "''") & "' "
            sSqlString += "       AND BEDSHIFTREQUEST.IP_NO = IPADMISS.IP_NO ORDER BY BSD_DATE desc"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one request by serial while it still awaits IP approval, with the names of the
    ''' requester, assessor and IP approver. A request already approved, marked 'D' by Delete, or
    ''' cancelled gives an empty table.
    ''' </summary>
    Public Function Getbedshiftreq(ByVal bscslno As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT BEDSHIFTREQUEST.BSC_SLNO, "
            sSqlString += "       BEDSHIFTREQUEST.PT_NO, "
            sSqlString += "       BEDSHIFTREQUEST.IP_NO, "
            sSqlString += "       BSC_REQBDCODE, "
            ' This looks up the bed number of the requested bed (BSC_REQBDCODE), whereas the list
            ' queries look up the current BD_CODE.
            sSqlString += "       (SELECT BDC_NO "
            sSqlString += "          FROM bed "
            sSqlString += "         WHERE bed.BD_CODE = BEDSHIFTREQUEST.BSC_REQBDCODE) "
            sSqlString += "          BDC_NO, "
            sSqlString += "       BSC_REQRTCODE, "
            sSqlString += "       (SELECT RTC_DESC "
            sSqlString += "          FROM roomtype "
            sSqlString += "         WHERE roomtype.RT_CODE = BEDSHIFTREQUEST.BSC_REQRTCODE) "
            sSqlString += "          RTC_DESC, "
            sSqlString += "       BSC_REQRCCODE, "
            sSqlString += "       (SELECT RCC_DESC "
            sSqlString += "          FROM roomcategory "
            sSqlString += "         WHERE roomcategory.RC_CODE = BEDSHIFTREQUEST.BSC_REQRCCODE) "
            sSqlString += "          RCC_DESC, "
            sSqlString += "       BSC_REQNSCODE, "
            sSqlString += "       (SELECT NSC_DESC "
            sSqlString += "          FROM nurstation "
            sSqlString += "         WHERE nurstation.NS_CODE = BEDSHIFTREQUEST.BSC_REQNSCODE) "
            sSqlString += "          NSC_DESC, "
            sSqlString += "       BSD_REQUSCODE, "
            sSqlString += "       (SELECT USC_NAME "
            sSqlString += "          FROM users "
            sSqlString += "         WHERE users.US_CODE = BEDSHIFTREQUEST.BSD_REQUSCODE) "
            sSqlString += "          USC_NAME, "
            sSqlString += "       IPADMISS.PTC_PTNAME, "
            sSqlString += "       IPADMISS.DO_CODE, "
            sSqlString += "       (SELECT DOC_NAME "
            sSqlString += "          FROM doctor "
            sSqlString += "         WHERE doctor.DO_CODE = IPADMISS.DO_CODE) "
            sSqlString += "          DOC_NAME, "
            sSqlString += "       BSC_ASSESSUSCODE, "
            sSqlString += "       (SELECT USC_NAME "
            sSqlString += "          FROM users "
            sSqlString += "         WHERE users.US_CODE = BEDSHIFTREQUEST.BSC_ASSESSUSCODE) "
            sSqlString += "          ASSESSUSC_NAME, "
            sSqlString += "       BSD_ASSESSDATE, "
            sSqlString += "       BSC_ASSESSREMARKS, "
            sSqlString += "       BSC_IPAPROVUSCODE, "
            sSqlString += "       (SELECT USC_NAME "
            sSqlString += "          FROM users "
            sSqlString += "         WHERE users.US_CODE = BEDSHIFTREQUEST.BSC_IPAPROVUSCODE) "
            sSqlString += "          IPAPROVUSC_NAME, "
            sSqlString += "       BSC_IPAPROVREMARKS, "
            sSqlString += "       BSC_IPAPROVSTATUS, "
            ' The admission date comes back as 12-hour text with AM/PM (Oracle 'mi' is minutes),
            ' so 14:05 reads as "02:05:00 PM" and callers receive a string, not a date.
            sSqlString += "       TO_CHAR(IPADMISS.IPD_DATE,'dd/MM/yyyy hh:mi:ss AM') IPD_DATE,"
            sSqlString += "       IPADMISS.PTC_SEX, "
            sSqlString += "       IPADMISS.PTN_YEARAGE, "
            sSqlString += "       BEDSHIFTREQUEST.BSD_IPAPROVDATE, "
            sSqlString += "       BSC_REMARKS, "
            sSqlString += "       (SELECT SAC_ALIAS "
            sSqlString += "          FROM SALUTATION "
            sSqlString += "         WHERE SA_CODE = IPADMISS.SA_CODE) "
            ' The column named sa_code holds the salutation alias from the subquery, not the code
            ' itself.
            sSqlString += "          sa_code, PATIENT.PTC_PTTYPE, "
            ' all_bed is always an empty literal column.
            sSqlString += "       '' all_bed "
            ' PATIENT is also inner-joined, so a request whose admission has no patient row
            ' returns nothing.
            sSqlString += "  FROM BEDSHIFTREQUEST, IPADMISS, PATIENT "
            sSqlString += " WHERE     NVL (BSC_ASSESSTATUS, 'P') = 'C' "
            sSqlString += "       AND NVL (BSC_IPAPROVSTATUS, 'P') = 'P' "
            sSqlString += "       AND NVL (BSC_CANCEL, 'N') = 'N' "
            ' Matching is on BSC_SLNO together with the status filters above, so one serial yields
            ' at most the rows of that request.
            sSqlString += "       AND BEDSHIFTREQUEST.BSC_SLNO = '" & Replace(bscslno, "'", "''") & "' "
            sSqlString += "       AND BEDSHIFTREQUEST.IP_NO = IPADMISS.IP_NO "
            sSqlString += "       AND PATIENT.PT_NO = IPADMISS.PT_NO "
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    'Shift request approval
    Public Function Getbedlistdrop(ByVal mhcode As String, Optional ByVal rtcode As String = "", Optional ByVal pttype As String = "") As System.Data.DataTable
        ' Lists active beds (BDC_STATUS 'Y') of one hospital, ordered by bed number, optionally
        ' narrowed by room type and by the patient type's VIP rule.
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The string starts empty, so += here simply begins the statement.
            sSqlString += "SELECT BED.BD_CODE , "
            ' bdcode packs seven values joined by commas, in this order: bed code, station alias,
            ' station code, room type code, room type description, category code and category
            ' description. Callers split it by position, so a comma inside a description shifts
            ' the later fields.
            sSqlString += " (BED.BD_CODE || ',' || NURSTATION.NSC_ALIAS || ',' || NURSTATION.NS_CODE || ',' || ROOMTYPE.RT_CODE || ',' || ROOMTYPE.RTC_DESC || ',' || ROOMTYPE.RC_CODE || ',' || (select RCC_DESC from roomcategory where roomcategory.RC_CODE=ROOMTYPE.RC_CODE) ) bdcode, "
            sSqlString += "  BED.BDC_NO , "
            sSqlString += "  NURSTATION.NSC_ALIAS , NURSTATION.NS_CODE , "
            sSqlString += "  ROOMTYPE.RTC_ALIAS , "
            sSqlString += "  ROOMTYPE.RT_CODE , "
            sSqlString += "  BED.BDC_OCCUP , "
            ' A null hourly flag is returned as 'N'.
            sSqlString += "  NVL(BED.BDC_HOUR,'N') BDC_HOUR, "
            sSqlString += "  BED.BDC_MINHOUR , "
            sSqlString += "  ROOMMASTER.RMC_ALIAS , "
            sSqlString += "  ROOMTYPE.RC_CODE, "
            sSqlString += "  ROOMTYPE.RMC_COMMONOCCUPTYPE "
            sSqlString += "FROM BED , "
            sSqlString += "  NURSTATION , "
            sSqlString += "  ROOMTYPE , "
            sSqlString += "  ROOMMASTER "
            sSqlString += "WHERE ( NURSTATION.NS_CODE      = BED.NS_CODE) "
            sSqlString += "AND ( ROOMTYPE.RT_CODE          = BED.RT_CODE) "
            ' The (+) on ROOMMASTER makes it an outer join, so a bed without a room is kept with a
            ' null RMC_ALIAS.
            sSqlString += "AND (ROOMMASTER.RM_CODE(+)      = BED.RM_CODE) "
            sSqlString += "AND ( ( BED.BDC_STATUS          = 'Y')) "
            ' With a room type, beds of that type or of any type flagged RMC_COMMONOCCUPTYPE 'Y'
            ' qualify, but only when vacant; a null occupancy counts as 'A'. Without a room type,
            ' occupied beds are listed as well.
            If rtcode <> "" Then
                sSqlString += "AND ((BED.RT_CODE                 = '" & Replace(rtcode, "'", "''") & "') "
                sSqlString += "OR ROOMTYPE.RMC_COMMONOCCUPTYPE ='Y') "
                sSqlString += "AND NVL(bed.bdc_occup,'A')     = 'A' "
            End If
            sSqlString += "AND BED.BDC_MHCODE              ='" & Replace(mhcode, "'", "''") & "' "
            If pttype <> "" Then
                ' Patient type "VI" or "VV" keeps VIP beds only, any other non-empty type keeps
                ' non-VIP beds only, and an empty type applies no VIP filter. A bed whose VIP flag
                ' is null matches neither filter.
                If pttype = "VI" Or pttype = "VV" Then
                    sSqlString += "AND BED.BDC_VIPBED              ='Y' "
                Else
                    sSqlString += "AND BED.BDC_VIPBED              ='N' "
                End If
            End If
            sSqlString += "ORDER BY BED.BDC_NO ASC"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the IP approval outcome into one request as a single UPDATE, outside any transaction.
    ''' It returns True whenever the statement runs, even if no row has that BSC_SLNO, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function UpdateSave(ByVal saveDto As PendingBedShiftRequestDto) As Boolean
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim objAppsettings As AppSettings = New AppSettings
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' With auto-approve 'Y', the BSC_REQNSAPPROVAL columns are filled in the same
            ' statement, so GetREQNSApprvlPending sees the DTO's value right away. Otherwise those
            ' columns keep what they had.
            If saveDto.IPC_SHIFTREQAUTOAPPROVE = "Y" Then
                sSqlString = "update BEDSHIFTREQUEST set BSC_REQBDCODE='" + Replace(saveDto.BSC_REQBDCODE, "'", "''") + "', "
                sSqlString += "BSC_REQNSCODE='" + Replace(saveDto.BSC_REQNSCODE, "'", "''") + "',BSC_IPAPROVSTATUS='" + Replace(saveDto.BSC_IPAPROVSTATUS, "'", "''") + "', "
                sSqlString += "BSC_IPAPROVUSCODE='" + Replace(saveDto.BSC_IPAPROVUSCODE, "'", "''") + "',BSC_IPAPROVREMARKS='" + Replace(saveDto.BSC_IPAPROVREMARKS, "'", "''") + "', "
                sSqlString += "BSC_REQNSAPPROVAL='" + Replace(saveDto.BSC_REQNSAPPROVAL, "'", "''") + "',BSC_REQNSAPPUSCODE='" + Replace(saveDto.BSC_REQNSAPPUSCODE, "'", "''") + "', "
                sSqlString += "BSC_REQNSAPPREMARK='" + Replace(saveDto.BSC_REQNSAPPREMARK, "'", "''") + "', "
                ' Dates go as dd/MM/yyyy text in the invariant culture, so the separator is always
                ' '/' to match the to_date mask. The time of day is dropped: an approval at 14:30
                ' stores midnight of that day.
                sSqlString += "BSD_REQNSAPPDATE=to_date('" + saveDto.BSD_REQNSAPPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                sSqlString += "BSD_IPAPROVDATE=to_date('" + saveDto.BSD_IPAPROVDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
                sSqlString += "where BSC_SLNO='" + Replace(saveDto.BSC_SLNO, "'", "''") + "'"
            Else
                ' This branch writes only the requested bed and station, the IP approval status,
                ' user, remarks and date.
                sSqlString = "update BEDSHIFTREQUEST set BSC_REQBDCODE='" + Replace(saveDto.BSC_REQBDCODE, "'", "''") + "', "
                sSqlString += "BSC_REQNSCODE='" + Replace(saveDto.BSC_REQNSCODE, "'", "''") + "',BSC_IPAPROVSTATUS='" + Replace(saveDto.BSC_IPAPROVSTATUS, "'", "''") + "', "
                sSqlString += "BSC_IPAPROVUSCODE='" + Replace(saveDto.BSC_IPAPROVUSCODE, "'", "''") + "',BSC_IPAPROVREMARKS='" + Replace(saveDto.BSC_IPAPROVREMARKS, "'", "''") + "', "
                sSqlString += "BSD_IPAPROVDATE=to_date('" + saveDto.BSD_IPAPROVDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
                sSqlString += "where BSC_SLNO='" + Replace(saveDto.BSC_SLNO, "'", "''") + "'"
            End If

            oCommand.CommandText = sSqlString
            ' Any change to the statement text must keep the status values that the list methods
            ' test: 'C' moves the request to the approved lists, while 'P' keeps it pending.
            oCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Does not remove the row. It sets the IP approval status to 'D', which takes the request out
    ''' of every list that demands 'P' or 'C' for that status.
    ''' </summary>
    Public Function Delete(ByVal bscslno As String) As Boolean
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim objAppsettings As AppSettings = New AppSettings
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = "update BEDSHIFTREQUEST set BSC_IPAPROVSTATUS='D', "
            ' The approval date is today's date on the web server, stored at midnight.
            sSqlString += "BSD_IPAPROVDATE=to_date('" + DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
            sSqlString += "where BSC_SLNO='" + Replace(bscslno, "'", "''") + "'"
            oCommand.CommandText = sSqlString
            oCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when transblckIPlog has no row for this bill serial on module IP, screen DBED,
    ''' with a release flag other than 'Y'. Any such row gives False. A database error also gives
    ''' False, so callers cannot tell a failure from an existing row.
    ''' </summary>
    Public Function Checksystem(ByVal dmcslno As String) As Boolean
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim dtTable As New DataTable
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = " SELECT trc_MACHINE, "
            sSqlString += "       trc_OSUSER, "
            sSqlString += "       trc_EDUSCODE, "
            sSqlString += "       NVL (trc_notrelease, 'N') "
            sSqlString += "  FROM transblckIPlog "
            sSqlString += " WHERE     trc_module = 'IP' "
            sSqlString += "       AND trc_screen = 'DBED' "
            ' NVL makes a null release flag count as not released, so such rows also make the
            ' result False.
            sSqlString += "       AND  NVL (trc_notrelease, 'N') <> 'Y' "
            sSqlString += "       AND trc_pkslno = '" & Replace(dmcslno, "'", "''") & "' "
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                dtTable.Load(rsdr)
            End Using
            ' Only the count matters; the selected machine, OS user and user columns are not read
            ' here.
            If dtTable.Rows.Count > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

#Region "AllocatePayee"
    ''' <summary>
    ''' Lists the discharge bills of one hospital still open for payee allocation in a date range.
    ''' It unions two sets: bills with DMC_CACR 'U' filtered on the prepared date, and bills with
    ''' 'R' sent for approval filtered on the bill date.
    ''' </summary>
    Public Function GetDischargebillPending(ByVal mhcode As String, ByVal FrmDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' In the second branch Dmd_Date is renamed Dmd_Prepareddt so the outer Order By sorts
            ' both sets on one column. The amount adds both sales-tax columns with NVL, so 1000,
            ' 50 and null give 1050. 'Dr.' joined to a null name gives just 'Dr.' in Oracle. The
            ' range runs from 00:00:00 of FrmDate to 23:59:59 of ToDate, so equal dates cover one
            ' whole day. Bills with a non-null Dmc_Cancel are excluded.
            sSqlString = "Select Pt_No,Ptname,Do_Code,Docname,Dmn_Netamt,Dmc_Slno,Dm_No,Ipddate,Dmd_Prepareddt " & _
                         "From ( " & _
                         "Select Pt_No,(Select(Select Sac_Alias From Salutation Where Salutation.Sa_Code = Patient.Sa_Code) || ' ' || Ptc_Ptname From Patient Where Patient.Pt_No = Disbillmast.Pt_No) Ptname," & _
                         "Do_Code,'Dr.' || (Select Doc_Name From Doctor Where Doctor.Do_Code = Disbillmast.Do_Code) Docname, " & _
                         "Nvl(Dmn_Netamt,0) + Nvl(Dmn_Salestaxch,0) + Nvl(Dmn_Salestaxcr,0) Dmn_Netamt, " & _
                         "Dmc_Slno,Dm_No,(Select Ipd_Date From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No) Ipddate," & _
                         "Dmd_Prepareddt From Disbillmast Where Dmc_Cacr = 'U' And Dmc_Cancel Is Null And Mh_Code = '" & Replace(mhcode, "'", "''") & "' " & _
                         "And Dmd_Prepareddt >= To_Date('" & New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                         "And Dmd_Prepareddt <= To_Date('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') " & _
                         "Union All " & _
                         "Select Pt_No,(Select(Select Sac_Alias From Salutation Where Salutation.Sa_Code = Patient.Sa_Code) || ' ' || Ptc_Ptname From Patient Where Patient.Pt_No = Disbillmast.Pt_No) Ptname," & _
                         "Do_Code,'Dr.' || (Select Doc_Name From Doctor Where Doctor.Do_Code = Disbillmast.Do_Code) Docname, " & _
                         "Nvl(Dmn_Netamt,0) + Nvl(Dmn_Salestaxch,0) + Nvl(Dmn_Salestaxcr,0) Dmn_Netamt, " & _
                         "Dmc_Slno,Dm_No,(Select Ipd_Date From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No) Ipddate," & _
                         "Dmd_Date Dmd_Prepareddt From Disbillmast Where Dmc_Cacr = 'R' And Nvl(Dmc_Sendforapproval,'N') = 'Y' And Dmc_Cancel Is Null And Mh_Code = '" & Replace(mhcode, "'", "''") & "' " & _
                         "And Dmd_Date >= To_Date('" & New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                         "And Dmd_Date <= To_Date('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) Order By Dmd_Prepareddt"
            ' SaveDisbillPayeeAlloc sets DMC_SENDFORAPPROVAL to 'N', which removes a bill from the
            ' second branch. DeleteDisbillPayeeAlloc puts a bill back into one of the two
            ' branches.
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Lists the payee allocations of one hospital dated within the range, one row per allocation,
    ''' including cancelled ones with their DPC_CANCEL flag, highest number first.
    ''' </summary>
    Public Function GetDisbillpayeesearch(ByVal mhcode As String, ByVal FrmDate As DateTime, ByVal ToDate As DateTime) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The patient name is built from the salutation alias and the name, so a missing
            ' salutation leaves a leading space.
            sSqlString += "SELECT "
            sSqlString += "  DP_NO, "
            sSqlString += "  (SELECT "
            sSqlString += "    (SELECT SAC_ALIAS FROM salutation WHERE salutation.sa_code=PATIENT.SA_CODE "
            sSqlString += "    ) "
            sSqlString += "    ||' ' "
            sSqlString += "    || PTC_PTNAME "
            sSqlString += "  FROM patient "
            sSqlString += "  WHERE patient.pt_no=Disbillpayeealloc.PT_NO "
            sSqlString += "  ) ptname, "
            sSqlString += "  DPN_TOTALAMT, "
            sSqlString += "  DMC_SLNO, "
            sSqlString += "  DPC_SLNO, "
            sSqlString += "  DPD_DATE, "
            sSqlString += "  PT_NO, "
            sSqlString += "  DPC_CANCEL "
            sSqlString += "FROM Disbillpayeealloc "
            sSqlString += "WHERE "
            ' Only line '1' of each allocation is returned. An allocation whose lines were saved
            ' without a row number of "1" is therefore not listed.
            sSqlString += "MH_CODE     ='" & Replace(mhcode, "'", "''") & "' and DPN_ROWSLNO = '1'"
            ' The dates cover whole days, from 00:00:00 of FrmDate to 23:59:59 of ToDate, on the
            ' allocation date DPD_DATE.
            sSqlString += "AND DPD_DATE >= to_date('" & New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                         "AND DPD_DATE <= to_date('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sSqlString += "ORDER BY DP_NO DESC"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one discharge bill by serial with its patient, customer, amounts, insurance serial and
    ''' claim. On failure it returns the same empty table as for an unknown serial, not Nothing.
    ''' </summary>
    Public Function GetDisbillPendingsingle(ByVal dmcslno As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The dates come back as 12-hour text with AM/PM, so callers must parse strings.
            sSqlString += "SELECT to_char(Disbillmast.DMD_PREPAREDDT,'dd/MM/yyyy hh:mi:ss AM') DMD_PREPAREDDT, "
            sSqlString += "  Disbillmast.DM_NO, "
            sSqlString += " to_char(Disbillmast.DMD_DATE,'dd/MM/yyyy hh:mi:ss AM') DMD_DATE , "
            sSqlString += "  Disbillmast.PT_NO, "
            sSqlString += "  Disbillmast.IP_NO, "
            sSqlString += "  (SELECT "
            sSqlString += "    (SELECT SAC_ALIAS FROM salutation WHERE salutation.sa_code=PATIENT.SA_CODE "
            sSqlString += "    ) "
            sSqlString += "    ||' ' "
            sSqlString += "    || PTC_PTNAME "
            sSqlString += "  FROM patient "
            sSqlString += "  WHERE patient.pt_no=DISBILLMAST.PT_NO "
            ' Decode chooses the customer by the multi-credit flag: 'Y' takes the admission's
            ' customer, 'A' takes the bill's, and any other value (null counts as 'N') gives null.
            ' So a bill flagged 'N' returns a null cucode and cucname.
            sSqlString += "  ) ptname,Decode(Nvl(Dmc_Multicreditdisbill,'N'),'Y',Ipadmiss.Cu_Code,'A',Disbillmast.Cu_Code) cucode,  "
            sSqlString += " (select CUC_NAME from customer where customer.CU_CODE=Decode(Nvl(Dmc_Multicreditdisbill,'N'),'Y',Ipadmiss.Cu_Code,'A',Disbillmast.Cu_Code)) cucname, "
            sSqlString += "  NVL(DMN_FINALCREDIT,0) DMN_FINALCREDIT,NVL(DMN_NETAMT,0) DMN_NETAMT,NVL(DMN_SALESTAXCH,0) DMN_SALESTAXCH,NVL(DMN_SALESTAXCR,0) DMN_SALESTAXCR,DMN_RECVD, DMC_ALLOCREMARKS, "
            ' HIC_SLNO is the insurance serial whose HIN_USEDAMT the save increments and the
            ' delete recomputes.
            sSqlString += " (SELECT HIC_SLNO FROM IPADMISS WHERE IPADMISS.IP_NO=DISBILLMAST.IP_NO ) HIC_SLNO,NVL(DMN_CESSCH,0) DMN_CESSCH,NVL(DMN_CESSCR,0) DMN_CESSCR, "
            sSqlString += " (SELECT IPC_INSCLAIM FROM IPADMISS WHERE IPADMISS.IP_NO=DISBILLMAST.IP_NO ) IPC_INSCLAIM "
            sSqlString += "FROM disbillmast,Ipadmiss "
            sSqlString += "WHERE Disbillmast.dmc_slno='" & Replace(dmcslno, "'", "''") & "'"
            ' The bill is inner-joined to its admission, so a bill without an IPADMISS row returns
            ' no row.
            sSqlString += " And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return oTable
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the payroll flag and the staff credit customer, with its name, for the hospital code
    ''' held in the session under "HoCode". The inner join on customer returns no row when that
    ''' customer code is null or unknown.
    ''' </summary>
    Public Function GetOpParam() As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString = "select OPC_PAYROLL, opc_staffcrcocode,customer.CUC_NAME CUC_NAME from VW_OPPARAM,customer where customer.CU_CODE=VW_OPPARAM.opc_staffcrcocode "
            ' The hospital code comes from HttpContext.Current.Session, so this needs a web
            ' request with session state.
            sSqlString = sSqlString + " and VW_OPPARAM.MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode") & "'"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return oTable
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches active employees whose alias contains the given text, with department, designation,
    ''' company and an age/sex label. An empty text matches every employee whose alias is not null.
    ''' </summary>
    Public Function GetStaffdet(ByVal aliasnm As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString += "SELECT EM_CODE, "
            sSqlString += "  EMC_ALIAS, "
            sSqlString += "  EMC_NAME, "
            sSqlString += "  EMD_DOJ, "
            sSqlString += "  TO_CHAR(emn_ageyrs) "
            sSqlString += "  ||' / ' "
            ' The label joins age and sex. For example, 34 and 'F' give "34 / Female"; any code
            ' other than M, F, T or O gives "Other".
            sSqlString += "  ||DECODE(emc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') years, "
            sSqlString += "  DPC_DESC, "
            sSqlString += "  DSC_DESC , "
            sSqlString += "  EMC_RES_SUS_STATUS, "
            sSqlString += "  COC_NAME "
            sSqlString += "FROM EMPLOYMAST, "
            sSqlString += "  deptmast, "
            sSqlString += "  desigmast, "
            sSqlString += "  company "
            sSqlString += "WHERE EMPLOYMAST.DP_CODE = deptmast.DP_CODE "
            sSqlString += "AND EMPLOYMAST.ds_code   = desigmast.DS_CODE "
            sSqlString += "AND EMPLOYMAST.co_code   = company.co_code "
            ' Without NVL, an employee whose EML_ACTIVE is null is excluded here, whereas
            ' GetEmployee treats a null flag as active.
            sSqlString += "AND EML_ACTIVE          <>'F' "
            ' Only quotes are escaped, so % or _ typed in the alias still act as LIKE wildcards.
            sSqlString += "AND EMC_ALIAS            like '%" & Replace(aliasnm, "'", "''") & "%' "
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return oTable
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds a bill by its bill number on one day for the session hospital. It uses the same two
    ''' branches as GetDischargebillPending: a 'U' bill matched on its prepared date, or an 'R' bill
    ''' sent for approval matched on its bill date.
    ''' </summary>
    Public Function GetDisbillPendingsinglesearchmode(ByVal dmno As String, ByVal PREPAREDDT As DateTime) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim objclsDbfunction As ClassDbFunctions
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        ' Both this helper instance and the inline new ClassDbFunctions() calls below format the
        ' same date, so both branches use the same day.
        objclsDbfunction = New ClassDbFunctions
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' Cucode and Cucname always come from the admission's customer here, unlike
            ' GetDisbillPendingsingle, which chooses by the multi-credit flag. Dmd_Prepareddt is
            ' returned as 12-hour text, and for 'R' bills it holds the bill date.
            sSqlString = "Select Dmd_Prepareddt,Dm_No,Dmc_Slno,Pt_No,Dmd_Date,Ip_No,Ptname,Cucode,Cucname,Dmn_Netamt,Dmn_Salestaxch,Dmn_Salestaxcr, " & _
                         "Hic_Slno,Dmn_Cessch,Dmn_Cesscr,IPC_INSCLAIM From ( " & _
                         "Select To_Char(Dmd_Prepareddt,'dd/MM/yyyy hh:mi:ss AM') Dmd_Prepareddt,Dm_No,Dmc_Slno,Pt_No,Dmd_Date,Ip_No, " & _
                         "(Select (Select Sac_Alias From Salutation Where Salutation.Sa_Code = Patient.Sa_Code) ||' '|| Ptc_Ptname " & _
                         "From Patient Where Patient.Pt_No = Disbillmast.Pt_No) Ptname, " & _
                         "(Select Cu_Code From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No) Cucode, " & _
                         "(Select (Select Cuc_Name From Customer Where Customer.Cu_Code = Ipadmiss.Cu_Code) Cucname " & _
                         "From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No) Cucname, " & _
                         "Nvl(Dmn_Netamt,0) Dmn_Netamt,Nvl(Dmn_Salestaxch,0) Dmn_Salestaxch,Nvl(Dmn_Salestaxcr,0) Dmn_Salestaxcr, " & _
                         "(Select Hic_Slno From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No ) Hic_Slno,Nvl(Dmn_Cessch,0) Dmn_Cessch,Nvl(Dmn_Cesscr,0) Dmn_Cesscr, " & _
                         " (SELECT IPC_INSCLAIM FROM IPADMISS WHERE IPADMISS.IP_NO=DISBILLMAST.IP_NO ) IPC_INSCLAIM " & _
                         "From Disbillmast " & _
                         "Where Dm_No = '" & Replace(dmno, "'", "''") & "' " & _
                         "And Dmd_Prepareddt Between To_Date('" & objclsDbfunction.GetDateString(PREPAREDDT, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                         "And To_Date('" & objclsDbfunction.GetDateString(PREPAREDDT, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') " & _
                         "And Disbillmast.Dmc_Cacr = 'U' And Disbillmast.Dmc_Cancel Is Null " & _
                         "And Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' " & _
                         "Union All " & _
                         "Select To_Char(Dmd_Date,'dd/MM/yyyy hh:mi:ss AM') Dmd_Prepareddt,Dm_No,Dmc_Slno,Pt_No,Dmd_Date,Ip_No, " & _
                         "(Select (Select Sac_Alias From Salutation Where Salutation.Sa_Code = Patient.Sa_Code) ||' '|| Ptc_Ptname " & _
                         "From Patient Where Patient.Pt_No = Disbillmast.Pt_No) Ptname, " & _
                         "(Select Cu_Code From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No) Cucode, " & _
                         "(Select (Select Cuc_Name From Customer Where Customer.Cu_Code = Ipadmiss.Cu_Code) Cucname " & _
                         "From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No) Cucname, " & _
                         "Nvl(Dmn_Netamt,0) Dmn_Netamt,Nvl(Dmn_Salestaxch,0) Dmn_Salestaxch,Nvl(Dmn_Salestaxcr,0) Dmn_Salestaxcr, " & _
                         "(Select Hic_Slno From Ipadmiss Where Ipadmiss.Ip_No = Disbillmast.Ip_No ) Hic_Slno, " & _
                         "Nvl(Dmn_Cessch,0) Dmn_Cessch,Nvl(Dmn_Cesscr,0) Dmn_Cesscr, " & _
                         " (SELECT IPC_INSCLAIM FROM IPADMISS WHERE IPADMISS.IP_NO=DISBILLMAST.IP_NO ) IPC_INSCLAIM " & _
                         "From Disbillmast " & _
                         "Where Dmc_Cacr = 'R' And Dm_No = '" & Replace(dmno, "'", "''") & "' " & _
                         "And Nvl(Dmc_Sendforapproval,'N') = 'Y' " & _
                         "And Dmc_Cancel Is Null " & _
                         "And Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' " & _
                         "And Dmd_Date >= To_Date('" & New ClassDbFunctions().GetDateString(PREPAREDDT, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                         "And Dmd_Date <= To_Date('" & New ClassDbFunctions().GetDateString(PREPAREDDT, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) " & _
                         "Order By Dmd_Prepareddt"
            oCommand.CommandText = sSqlString
            Using rdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            ' As in the other bill lookups, a failure returns the empty table.
            Return oTable
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reloads the live lines of one allocation by allocation number and bill serial, ordered by
    ''' line number. The dmno argument is compared with DP_NO, not DM_NO. After
    ''' DeleteDisbillPayeeAlloc sets DPC_CANCEL to 'Y', this returns no rows.
    ''' </summary>
    Public Function GetDisbillPendingsinglesearchLoadmode(ByVal dmno As String, ByVal dmcslno As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim objclsDbfunction As ClassDbFunctions
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        objclsDbfunction = New ClassDbFunctions
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString += "SELECT DPC_SLNO, "
            sSqlString += "  to_char(DPD_DATE,'dd/MM/yyyy hh:mi:ss AM') DPD_DATE, "
            sSqlString += "  PT_NO, "
            sSqlString += "  DP_NO, "
            sSqlString += "  IP_NO, "
            ' The columns are renamed (cucode, customer, slno, amount), so callers read them by
            ' these names rather than the table's own.
            sSqlString += "  DMC_CACR,CU_CODE cucode,(select CUC_NAME from customer where customer.cu_code=Disbillpayeealloc.CU_CODE) customer, "
            sSqlString += "  DMC_SLNO, DPN_ROWSLNO slno,DPN_CREDIT amount,DPN_PTPAYABLE,DPN_TOTALAMT, "
            sSqlString += "  (SELECT "
            sSqlString += "    (SELECT SAC_ALIAS FROM salutation WHERE salutation.sa_code=PATIENT.SA_CODE "
            sSqlString += "    ) "
            sSqlString += "    ||' ' "
            sSqlString += "    || PTC_PTNAME "
            sSqlString += "  FROM patient "
            sSqlString += "  WHERE patient.pt_no=Disbillpayeealloc.PT_NO "
            sSqlString += "  ) ptname, DPC_STAFFCREDIT, DPC_EMPCODE, DPC_REMARKS, "
            ' The claim number is read from the bill master, where SaveDisbillPayeeAlloc stores it
            ' with NVL so that a blank claim keeps the old one.
            sSqlString += " (Select DMC_INSCLAIM from Disbillmast where Disbillmast.dmc_slno = Disbillpayeealloc.dmc_slno) DMC_INSCLAIM "
            sSqlString += "FROM Disbillpayeealloc "
            sSqlString += "WHERE DP_NO='" & Replace(dmno, "'", "''") & "' and DMC_SLNO='" & Replace(dmcslno, "'", "''") & "' and NVL(DPC_CANCEL,'N')='N' order by DPN_ROWSLNO "
            oCommand.CommandText = sSqlString
            Using rdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return oTable
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the next allocation number from the database function Fn_Getbillno for module 'IP',
    ''' type 'ALC' and the hospital. It runs on its own connection, outside any save transaction.
    ''' </summary>
    Public Function GetAllocbillno(ByVal mhcode As String) As String
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim iRes As String
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString += "SELECT Fn_Getbillno('IP','ALC','" & Replace(mhcode, "'", "''") & "') FROM dual"
            oCommand.CommandText = sSqlString
            ' The scalar result is converted to String. A failure, including a null result, ends
            ' in the Catch and comes back as an empty string.
            iRes = oCommand.ExecuteScalar()
            Return iRes
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return ""
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the next allocation line serial from fn_disbillalloc_SLNO for a financial year and
    ''' hospital, or an empty string on failure.
    ''' </summary>
    Public Function GetDPCSLNO(ByVal fyear As String, ByVal mhcode As String) As String
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim iRes As String
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSqlString += "SELECT fn_disbillalloc_SLNO(?, ?) FROM dual"
            oCommand.CommandText = sSqlString
            ' The parameters bind by position, so the year must come before the hospital code to
            ' match the function's argument order.
            oCommand.Parameters.AddWithValue("?", fyear)
            oCommand.Parameters.AddWithValue("?", mhcode)
            iRes = oCommand.ExecuteScalar()
            Return iRes
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return ""
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the financial year that FN_GETFINYEAR gives for today's date on the web server, or
    ''' an empty string on failure.
    ''' </summary>
    Public Function Getfinyear() As String
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim iRes As String
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' Today is sent as invariant dd/MM/yyyy text to match the to_date mask.
            sSqlString += " select FN_GETFINYEAR(to_date('" & DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) from dual"
            oCommand.CommandText = sSqlString
            iRes = oCommand.ExecuteScalar()
            Return iRes
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return ""
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the uncancelled advances of one admission in one hospital with their net amount.
    ''' AR_SLNO is the key that OPBILLADV links hold.
    ''' </summary>
    Public Function GetAdvance(ByVal ipno As String, ByVal mhcode As String) As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sSqlString As String = ""
        Dim oTable As New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The net amount is the amount minus the refund, with a null refund counted as 0. For
            ' example, 5000 with 1500 refunded gives 3500.
            sSqlString += "SELECT AR_NO, ARC_DESCRIPTION, ARD_DATE, (arn_amount-nvl(arn_refund,0)) totadvamnt, AR_SLNO, DMC_SLNO "
            sSqlString += "FROM ipadvance "
            sSqlString += "WHERE IP_NO                  ='" & Replace(ipno, "'", "''") & "' "
            ' Fully refunded advances (net 0) are left out: 5000 with 5000 refunded does not
            ' appear.
            sSqlString += "AND (arn_amount-nvl(arn_refund,0)) <> 0 "
            sSqlString += "AND IAC_MHCODE               ='" & Replace(mhcode, "'", "''") & "' "
            sSqlString += "AND ARC_CANCEL IS NULL"
            oCommand.CommandText = sSqlString
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return oTable
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels the payee allocation of one bill in one transaction. It recomputes the insurance
    ''' used amount, marks every line cancelled, resets or reopens the bill master according to its
    ''' multi-credit flag, deletes the advance links in the DTO and writes an APPLOG row. Any
    ''' failure rolls all of this back and returns False.
    ''' </summary>
    Public Function DeleteDisbillPayeeAlloc(ByVal dmcslno As String, ByVal mhcode As String, ByVal Dblpayaloc As DisbillpayeeallocDtomast, ByVal DblpayalocDto As DisbillpayeeallocDto, Optional ByVal sReason As String = "") As Boolean
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim objclsDbfunction As ClassDbFunctions
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim objAppsettings As AppSettings = New AppSettings
        ' The variable stays Nothing until BeginTransaction, which the Catch relies on when the
        ' connection fails to open.
        Dim trans As OleDb.OleDbTransaction
        Dim sSqlString As String = ""
        Dim crpaylimit As String = ""
        Dim StrSql_ As String = ""
        Dim CreditLimitDT As New DataTable
        Dim dCredit As Double = 0.0
        Dim ihospinsno As String = ""
        Dim insusedamt As Double = 0.0
        Dim insmaxlimitamt As Double = 0.0
        Dim dRoundedCreditLimit As Double = 0.0
        Dim iroundedPos As Integer = 0
        Dim scustcode As String = ""
        Dim multcreditcode As String = ""
        Dim disbldcucode As String = ""

        objclsDbfunction = New ClassDbFunctions
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            trans = oConnection.BeginTransaction
            oCommand.Transaction = trans
            Dim dtCheckCredit As New DataTable
            ' Reads the uncancelled credit ('R') lines of the bill, with the admission's customer,
            ' IP number and insurance serial, to decide whether insurance must be adjusted.
            StrSql_ = " SELECT NVL(DISBILLPAYEEALLOC.DPN_CREDIT,0) DPN_CREDIT,IPADMISS.CU_CODE CU_CODE,DISBILLPAYEEALLOC.CU_CODE DCU_CODE,IPADMISS.IP_NO,IPADMISS.HIC_SLNO "
            StrSql_ &= " FROM DISBILLPAYEEALLOC,IPADMISS,IPCREDITLIMIT "
            StrSql_ &= " WHERE DISBILLPAYEEALLOC.DMC_SLNO='" & Replace(dmcslno, "'", "''") & "' AND DISBILLPAYEEALLOC.MH_CODE='" & Replace(mhcode, "'", "''") & "'  "
            StrSql_ &= " AND IPCREDITLIMIT.CU_CODE(+)=DISBILLPAYEEALLOC.CU_CODE "
            StrSql_ &= " AND IPCREDITLIMIT.IP_NO(+)=DISBILLPAYEEALLOC.IP_NO AND NVL(DPC_CANCEL,'N')='N' "
            StrSql_ &= " AND DISBILLPAYEEALLOC.DMC_CACR='R' "
            StrSql_ &= " AND IPADMISS.IP_NO=DISBILLPAYEEALLOC.IP_NO "
            oCommand.CommandText = StrSql_

            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader
                dtCheckCredit.Load(rsdr)
            End Using
            ' A bill without credit lines skips the insurance step and goes straight to
            ' cancelling.
            If Not IsNothing(dtCheckCredit) Then
                If dtCheckCredit.Rows.Count > 0 Then
                    ' Only the first row supplies the IP number (held in crpaylimit), the
                    ' insurance serial and both customer codes.
                    crpaylimit = dtCheckCredit.Rows(0).Item("IP_NO").trim
                    ihospinsno = If(IsDBNull(dtCheckCredit.Rows(0).Item("HIC_SLNO")), "", dtCheckCredit.Rows(0).Item("HIC_SLNO").trim)
                    scustcode = If(IsDBNull(dtCheckCredit.Rows(0).Item("CU_CODE")), "", dtCheckCredit.Rows(0).Item("CU_CODE").trim)
                    disbldcucode = If(IsDBNull(dtCheckCredit.Rows(0).Item("DCU_CODE")), "", dtCheckCredit.Rows(0).Item("DCU_CODE").trim)

                    ' The test compares two codes taken from the first row, so it gives the same
                    ' answer on every pass. If they match, the first row's credit is processed and
                    ' Exit For ends the loop; if not, no insurance update happens.
                    For ro As Integer = 0 To dtCheckCredit.Rows.Count - 1
                        If scustcode = disbldcucode Then
                            dCredit = dtCheckCredit.Rows(ro).Item("DPN_CREDIT")
                            ' GetCreditLimit opens its own connection outside this transaction.
                            ' Nothing has been written here yet, so it reads the committed state.
                            ' If it fails it returns Nothing and the insurance step is skipped.
                            CreditLimitDT = GetCreditLimit(crpaylimit, scustcode)
                            If Not IsNothing(CreditLimitDT) Then
                                If CreditLimitDT.Rows.Count > 0 Then
                                    ' Rounding is capped at 3 decimals: a hospital setting of 4
                                    ' gives 3, while 2 stays 2.
                                    iroundedPos = Val(If(CreditLimitDT.Rows(0).Item("HON_DECIMAL") > 2, 3, CreditLimitDT.Rows(0).Item("HON_DECIMAL")))
                                    insusedamt = CreditLimitDT.Rows(0).Item("HIN_USEDAMT")
                                    insmaxlimitamt = CreditLimitDT.Rows(0).Item("CREDIT_LIMIT")
                                    ' The new used amount is the old used amount minus this credit
                                    ' plus CREDIT_LIMIT. For example, used 8000, credit 1500 and
                                    ' limit 0 give 6500. Math.Round on a Decimal uses banker's
                                    ' rounding, so 6500.125 at 2 places gives 6500.12.
                                    dRoundedCreditLimit = Math.Round(Convert.ToDecimal(insusedamt - dCredit + insmaxlimitamt), iroundedPos)
                                    If ihospinsno <> "" Then
                                        ' The used amount is set to the computed figure, whereas
                                        ' the save adds to it.
                                        StrSql_ = " UPDATE HOSPINSURANCEMAST SET HIN_USEDAMT='" & dRoundedCreditLimit & "' WHERE HIC_SLNO='" & ihospinsno & "' "
                                        oCommand.CommandText = StrSql_
                                        Dim RowsAffected As Integer = oCommand.ExecuteNonQuery()
                                        ' No matching insurance row throws, which rolls back the
                                        ' whole cancellation instead of leaving the amount
                                        ' unadjusted.
                                        If RowsAffected = 0 Then
                                            Throw New Exception("NO ROW UPDATED. HOSPINSURANCEMAST " & StrSql_)
                                        End If
                                    End If
                                End If
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Every line of the bill in this hospital is cancelled, whatever its allocation
            ' number.
            sSqlString = "UPDATE DISBILLPAYEEALLOC "
            sSqlString += "SET DPC_CANCEL        =  'Y' "
            sSqlString += "WHERE DMC_SLNO      ='" & Replace(dmcslno, "'", "''") & "' and MH_CODE='" & Replace(mhcode, "'", "''") & "'"
            oCommand.CommandText = sSqlString
            oCommand.ExecuteNonQuery()
            sSqlString = "Select Nvl(Dmc_Multicreditdisbill,'N') Dmc_Multicreditdisbill From Disbillmast Where Dmc_Slno = '" & Replace(dmcslno, "'", "''") & "'"
            oCommand.CommandText = sSqlString
            ' The flag is read inside the transaction, after the lines are cancelled.
            multcreditcode = oCommand.ExecuteScalar()
            sSqlString = "UPDATE disbillmast "
            sSqlString += "SET "
            ' Only 'Y' and 'A' add a SET clause, so the UPDATE is complete only for those two
            ' flags. Any other flag makes it fail and the whole cancellation roll back.
            If multcreditcode = "Y" Then
                sSqlString += "  DMD_DATE           = NULL, "
                sSqlString += "  DMC_CACR           = 'U', "
                sSqlString += "  DMN_ADVANCECH      = '0', "
                sSqlString += "  DMN_ADVANCE        = '0', "
                sSqlString += "  DMN_PTPAYABLE      = '0', "
                sSqlString += "  DMN_FINALPTPAYABLE = '0', "
                sSqlString += "  DMN_CREDIT         = '0', "
                sSqlString += "  DMN_FINALCREDIT    = '0', "
                ' Credit-side tax and cess move back to the charge side. For example, charge 30
                ' and credit 20 become charge 50 and credit 0.
                sSqlString += "  DMN_SALESTAXCH     = NVL(DMN_SALESTAXCH,0) + NVL(DMN_SALESTAXCR,0), "
                sSqlString += "  DMN_SALESTAXCR     = '0', "
                sSqlString += "  DMN_CESSCH         = NVL(DMN_CESSCH,0) + NVL(DMN_CESSCR,0), "
                sSqlString += "  DMN_CESSCR         = '0' "
            ElseIf multcreditcode = "A" Then
                sSqlString += "  Dmc_Sendforapproval = 'Y', "
                sSqlString += "  Cu_Code             = '" & disbldcucode & "' "
            End If
            sSqlString += "WHERE dmc_slno       = '" & Replace(dmcslno, "'", "''") & "' and MH_CODE='" & Replace(mhcode, "'", "''") & "'"
            oCommand.CommandText = sSqlString
            oCommand.ExecuteNonQuery()
            ' Only advances listed in the DTO are unlinked, and only their uncancelled 'IPC' rows
            ' for this bill. Links the DTO does not list remain.
            For Each objdisdto As DisbillpayeeAdvanceDto In Dblpayaloc.DisbillpayeeAdvance
                sSqlString = "Delete From Opbilladv Where Ar_Slno = '" & Replace(objdisdto.AR_SLNO, "'", "''") & "' And Opc_Slno = '" & Replace(dmcslno, "'", "''") & "' And Oac_Module = 'IPC' And Oac_Mhcode = '" & Replace(objdisdto.OAC_MHCODE, "'", "''") & "' And Nvl(Oac_Cancel,'N') = 'N' "
                oCommand.CommandText = sSqlString
                oCommand.ExecuteNonQuery()
            Next
            ' The audit row records action 'C', with the allocation total as both the before and
            ' after value and the given reason.
            sSqlString = " INSERT INTO APPLOG ( APC_MODULE, APD_DATE, APC_DOCNO, APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_ACTION,APC_AFTER,PT_NO,US_CODE, APC_REASON,    "
            sSqlString += "  CREATED_US_CODE, APC_MHCODE, apc_machine, apc_osuser, apc_modulefrom) "
            sSqlString += "VALUES (  "
            sSqlString += " 'IP',  "
            ' The log date is taken from the web server's clock.
            sSqlString += " to_date('" & objclsDbfunction.GetDateString(DateTime.Now.ToString(), "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
            sSqlString += " '" & Replace(DblpayalocDto.DP_NO, "'", "''") & "',  "
            sSqlString += " to_date('" & objclsDbfunction.GetDateString(DblpayalocDto.DPD_DATE, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
            sSqlString += " 'Disbill Payee Allocation',  "
            sSqlString += " '" & Dblpayaloc.DPN_TOTALAMT & "',  "
            sSqlString += " 'C',  "
            sSqlString += " '" & Dblpayaloc.DPN_TOTALAMT & "',  "
            sSqlString += " '" & Replace(DblpayalocDto.PT_NO, "'", "''") & "',"
            sSqlString += " '" & Replace(DblpayalocDto.US_CODE, "'", "''") & "',"
            sSqlString += " '" & Replace(sReason, "'", "''") & "',"
            ' The empty literal is stored as null by Oracle.
            sSqlString += " '',"
            sSqlString += " '" & Replace(mhcode, "'", "''") & "',"
            sSqlString += " '" & Replace(Dblpayaloc.MACHINE, "'", "''") & "',"
            sSqlString += " '" & Replace(Dblpayaloc.OSUSER, "'", "''") & "',"
            sSqlString += " 'IP' ) "
            oCommand.CommandText = sSqlString
            oCommand.ExecuteNonQuery()
            ' Commit comes only after the audit insert, so the cancellation and its log entry
            ' succeed or fail together.
            trans.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists employees with department, designation and company, sorted by name. Employees whose
    ''' active flag is null count as active, and those whose status is null count as 'S'.
    ''' </summary>
    Public Function GetEmployee(ByVal Filter As String) As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oTable As DataTable
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim StrSql As String = ""
        oTable = New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            StrSql = " SELECT INITCAP (EMPLOYMAST.EMC_NAME) EMC_NAME, "
            StrSql += "       EMPLOYMAST.EMC_ALIAS, "
            StrSql += "       INITCAP (DESIGMAST.DSC_DESC) DSC_DESC, "
            StrSql += "       INITCAP (DEPTMAST.DPC_DESC) DPC_DESC, "
            StrSql += "       EMPLOYMAST.EMD_DOJ, "
            StrSql += "       EMPLOYMAST.EM_CODE, "
            StrSql += "       coc_name "
            StrSql += "  FROM EMPLOYMAST, "
            StrSql += "      DEPTMAST, "
            StrSql += "      DESIGMAST, "
            StrSql += "      company "
            StrSql += " WHERE EMPLOYMAST.DP_CODE = DEPTMAST.DP_CODE "
            StrSql += "       AND EMPLOYMAST.DS_CODE = DESIGMAST.DS_CODE "
            StrSql += "       AND EMPLOYMAST.co_code = company.co_code "
            StrSql += "       AND (NVL (EMPLOYMAST.EML_ACTIVE, 'T') <> 'F') "
            StrSql += "       AND NVL (EMPLOYMAST.EMC_RES_SUS_STATUS, 'S') = 'S' "
            ' Filter is appended as raw SQL, so it must start with AND and carry its own quoting,
            ' for example " AND EMPLOYMAST.EMC_ALIAS = 'X1' ".
            If Filter.Trim() <> "" Then
                StrSql += Filter
            End If
            ' The ORDER BY is added after the filter, so the filter must not contain its own ORDER
            ' BY.
            StrSql += "       order by  EMPLOYMAST.EMC_NAME asc"

            oCommand.CommandText = StrSql
            Using Dr1 As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(Dr1)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one employee by exact alias, with the same columns and the same age/sex label as
    ''' GetStaffdet. A null active flag is excluded.
    ''' </summary>
    Public Function GetEmployeeDetails(ByVal empcode As String) As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oTable As DataTable
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim StrSql As String = ""
        oTable = New DataTable
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            StrSql = " SELECT EM_CODE,EMC_ALIAS,EMC_NAME,EMD_DOJ,to_char(emn_ageyrs)||' / '||decode(emc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') years, "
            StrSql += "DPC_DESC,DSC_DESC ,EMC_RES_SUS_STATUS,COC_NAME "
            StrSql += "FROM EMPLOYMAST,deptmast,desigmast,company "
            StrSql += "where EMPLOYMAST.DP_CODE = deptmast.DP_CODE "
            StrSql += "and EMPLOYMAST.ds_code = desigmast.DS_CODE "
            StrSql += "and EMPLOYMAST.co_code = company.co_code  "
            StrSql += "and EML_ACTIVE <>'F' and EMC_ALIAS = '" & Replace(empcode, "'", "''") & "'  "
            oCommand.CommandText = StrSql
            Using Dr1 As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(Dr1)
            End Using
            Return oTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the database function PackageBedAvail for a package, bed and
    ''' admission, with 0 for a null result or a failure.
    ''' </summary>
    Public Function GetPackageBedAvail(ByVal pkCode As String, ByVal bedCode As String, ByVal ipNO As String) As Integer
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oTable As DataTable
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim StrSql As String = ""
        oTable = New DataTable
        Dim chkValue As Integer
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            StrSql = "select PackageBedAvail('" & Replace(pkCode, "'", "''") & "','" & Replace(bedCode, "'", "''") & "','" & Replace(ipNO, "'", "''") & "')  from dual"

            oCommand.CommandText = StrSql
            ' IIf evaluates both arguments, so the function is called twice, once for the null
            ' test and once for the value. A null result gives 0.
            chkValue = IIf(Not IsDBNull(oCommand.ExecuteScalar), oCommand.ExecuteScalar, 0)

            Return chkValue
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return 0
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns "1" when the hospital's latest 'IPP' posting date falls on or after the allocation
    ''' date, otherwise "0". A failure returns Nothing instead.
    ''' </summary>
    Public Function CheckPostingOfIP(ByVal dpno As String, ByVal dmcslno As String) As String
        Dim objAppsettings As AppSettings = New AppSettings
        Dim oTable As DataTable
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim StrSql As String = ""
        Dim dDate As DateTime
        oTable = New DataTable
        Dim Result As String = "0"
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' Trunc drops the time, so an allocation at 15:00 on a day compares as midnight of
            ' that day.
            StrSql = "SELECT Trunc(DPD_DATE) DMD_DATE,Mh_Code "
            StrSql += "FROM Disbillpayeealloc "
            StrSql += "WHERE DP_NO= '" & Replace(dpno, "'", "''") & "' AND DMC_SLNO      = '" & Replace(dmcslno, "'", "''") & "'   "
            oCommand.CommandText = StrSql
            Using rsdr As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(rsdr)
            End Using
            ' An unknown allocation number and bill serial leave the result "0" without checking
            ' postings.
            If oTable.Rows.Count > 0 Then
                StrSql = "SELECT MAX(POD_DATE) POD_DATE "
                StrSql += "FROM post "
                StrSql += "WHERE POC_FLAG = 'IPP' "
                StrSql += "AND MH_CODE= '" & oTable.Rows(0).Item("MH_CODE").ToString & "' "
                StrSql += "GROUP BY MH_CODE "
                oCommand.CommandText = StrSql
                ' With no posting rows, ExecuteScalar returns Nothing, which becomes the default
                ' DateTime and so gives "0".
                dDate = oCommand.ExecuteScalar
                ' Only the first allocation row is compared. For example, allocated on the 10th
                ' with the last posting on the 10th gives "1", and with the last posting on the
                ' 9th gives "0".
                If dDate >= oTable.Rows(0).Item("DMD_DATE") Then
                    Result = "1"
                End If
            End If
            Return Result
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the credit limit, credit given, insurance limits, used amount, premium and hospital
    ''' decimal setting for admissions, with NVL supplying 0 or 2 where a value is missing.
    ''' DeleteDisbillPayeeAlloc reads HON_DECIMAL, HIN_USEDAMT and CREDIT_LIMIT from the first row.
    ''' </summary>
    Public Function GetCreditLimit(ByVal IPNo As String, Optional ByVal CuCode As String = "") As System.Data.DataTable
        Dim objAppsettings As AppSettings = New AppSettings()
        Dim ocommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim sSqlString As String = ""
        Dim otable As DataTable = New DataTable()

        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            ocommand.Connection = oConnection
            sSqlString = " SELECT NVL(IPCREDITLIMIT.CREDIT_LIMIT,0) CREDIT_LIMIT,NVL(IPCREDITLIMIT.CREDIT_GIVEN,0) CREDIT_GIVEN,NVL(HOSPINSURANCEMAST.HIN_MAXLIMIT,0) HIN_MAXLIMIT,IPCREDITLIMIT.CU_CODE, "
            sSqlString &= " NVL(HOSPINSURANCEMAST.HIN_USEDAMT,0) HIN_USEDAMT,NVL(HOSPINSURANCEMAST.HIN_PREMIUM,0)  HIN_PREMIUM,IPADMISS.HIC_SLNO,IPADMISS.IP_NO,NVL(HOSPITAL.HON_DECIMAL,2) HON_DECIMAL "
            sSqlString &= " FROM IPADMISS,IPCREDITLIMIT,HOSPINSURANCEMAST,HOSPITAL "
            ' The outer joins keep an admission that has no credit limit or insurance row.
            sSqlString &= " WHERE IPADMISS.IP_NO=IPCREDITLIMIT.IP_NO(+) "
            sSqlString &= "   AND IPADMISS.HIC_SLNO=HOSPINSURANCEMAST.HIC_SLNO(+) "
            ' An empty IP number adds no admission filter.
            If IPNo.Trim.Length > 0 Then
                sSqlString &= "  AND IPADMISS.IP_NO='" & Replace(IPNo.Trim, "'", "''") & "'   "
            End If
            ' The equality on IPCREDITLIMIT.CU_CODE drops admissions whose limit row is missing,
            ' so with a customer given only matched limit rows are returned.
            If CuCode.Trim.Length > 0 Then
                sSqlString &= "  AND IPCREDITLIMIT.CU_CODE='" & Replace(CuCode.Trim, "'", "''") & "'   "
            End If
            ocommand.CommandText = sSqlString
            Using sdr As OleDbDataReader = ocommand.ExecuteReader()
                otable.Load(sdr)
            End Using

            Return otable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            ocommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding a DataTable. It lists DBED lock
    ''' rows on IP bills with the user's name, machine and OS user in initial capitals, or Nothing
    ''' on failure.
    ''' </summary>
    Public Function GetBlockedBillData(ByVal billNo As String)
        Dim objAppsettings As AppSettings = New AppSettings()
        Dim ocommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim sSqlString As String = ""
        Dim otable As DataTable = New DataTable()

        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString()
            oConnection.Open()
            ocommand.Connection = oConnection
            sSqlString = "SELECT Initcap(USC_NAME)USC_NAME, "
            sSqlString += "  Initcap(TRC_MACHINE)TRC_MACHINE, "
            sSqlString += "  Initcap(TRC_OSUSER)TRC_OSUSER "
            sSqlString += "FROM DISBILLMAST, "
            sSqlString += "  IPADMISS , "
            sSqlString += "  TRANSBLCKIPLOG, "
            sSqlString += "  USERS "
            sSqlString += "WHERE DISBILLMAST.IP_NO  = IPADMISS.IP_NO "
            ' Bills are tied to lock rows through TRC_PKSLNO, the same key Checksystem tests.
            sSqlString += "AND DISBILLMAST.DMC_SLNO = TRC_PKSLNO "
            sSqlString += "AND USERS.US_CODE        = TRC_EDUSCODE "
            sSqlString += "AND TRC_MODULE           ='IP' "
            sSqlString += "AND TRC_SCREEN           ='DBED'"
            ' This matches the release flag 'N' exactly, so rows whose flag is null are not listed
            ' here, although Checksystem counts them as not released.
            sSqlString += "And Trc_Notrelease = 'N' "
            ' A non-empty bill number matches as a substring anywhere in TRC_PKSLNO; an empty one
            ' lists every such lock row.
            If billNo.Trim.Length > 0 Then
                sSqlString &= "  AND TRC_PKSLNO like '%" & Replace(billNo.Trim, "'", "''") & "%'"
            End If
            ocommand.CommandText = sSqlString
            Using sdr As OleDbDataReader = ocommand.ExecuteReader()
                otable.Load(sdr)
            End Using

            Return otable
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            ocommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
