' Reads and writes configuration data: it lists the session hospital's active pharmacies,
' PHCOUNTER rows, nurstation rows and outlets, reads and upserts the CASUALTYPARAM row keyed by
' counter code and hospital, rewrites and reads TRIAGESETTINGS, and resets which pharmacies carry
' the casualty flag. Every method opens its own OleDb connection from AppSettings, binds
' positional "?" values through AddParam in the order they appear in the SQL text, and disposes
' the command and connection in Finally. Errors are logged through AppSettings.SaveTextToFile and
' turned into Nothing, False or an empty table instead of being thrown. The hospital code mostly
' comes from session key "hoCode", and every error path reads the current request's URL, so calls
' belong inside an ASP.NET request.
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Public Class CASettingsDAL
    ''' <summary>
    ''' Prefix for the TRIAGESETTINGS table name, read from GetClinicalUser and concatenated with no
    ''' separator, so any schema dot must already be part of that value. Each triage method reloads
    ''' it before building SQL, so whatever a previous call left here is never relied on.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb binds parameters by position, not by name, so every "?" here is anonymous and the
    ''' order of AddParam calls must follow the order of markers in the command text. Nothing
    ''' becomes DBNull.Value because a parameter holding a null reference is treated as unsupplied
    ''' rather than as SQL NULL.
    ''' </summary>
    Private Sub AddParam(ByVal Comm As OleDbCommand, ByVal Value As Object)
        If Value Is Nothing Then
            Value = DBNull.Value
        End If
        Comm.Parameters.AddWithValue("?", Value)
    End Sub

    ''' <summary>
    ''' Lists the session hospital's active pharmacies ordered by name. _StrFltr adds a
    ''' case-insensitive contains match on the name, and EnablMedReqFrom = "Y" keeps only pharmacies
    ''' whose casualty flag is 'Y'; any other value, including empty, ignores the flag. Returns
    ''' Nothing, not an empty table, when anything fails.
    ''' </summary>
    Public Function LoadPharmacy(Optional ByVal _StrFltr As String = "", Optional ByVal EnablMedReqFrom As String = "") As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        ' The same instance supplies the connection string and, in Catch, the logger.
        Dim objAppSettings As New AppSettings()

        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con

            ' nvl reports a null casualty flag as 'N', so callers never see a null in that column.
            Query = " SELECT PHC_NAME,OU_CODE,PH_CODE,nvl(phc_casualtypharmacy,'N') phc_casualtypharmacy FROM PHARMACY WHERE PRC_MHCODE=? "
            ' The hospital code is the only bound value; the name filter is spliced into the text
            ' after it, so the single "?" stays first and matches this parameter.
            AddParam(Comm, HttpContext.Current.Session("hoCode"))
            ' An empty or Nothing filter skips the clause entirely, so all active pharmacies are
            ' returned.
            If Not String.IsNullOrEmpty(_StrFltr) Then
                ' Trim and ToUpper match the upper() on the column, and doubling quotes keeps a
                ' name inside the literal: " o'ne " becomes LIKE '%O''NE%'. Percent and underscore
                ' in the filter are not escaped and so still act as LIKE wildcards.
                Query = Query & "AND  upper(PHC_NAME) like '%" & _StrFltr.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            ' This fragment ends without a space and relies on the leading space of the status
            ' clause appended next to keep the SQL well formed.
            If EnablMedReqFrom = "Y" Then
                Query = Query & "AND phc_casualtypharmacy='Y'"
            End If
            Query = Query & " AND phc_status = 'Y' ORDER BY PHARMACY.PHC_NAME"
            Comm.CommandText = Query
            ' DataTable.Load reads every row before Using closes the reader; the connection stays
            ' open until Finally.
            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using



            Return dtResult

        Catch ex As Exception
            ' Logs class name, method name, exception message and request URL, and passes the
            ' exception object along too.
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing here, since a query that matches no rows instead
            ' returns an empty table.
            Return Nothing
        Finally
            ' Runs after the Return in Try as well, so the connection is closed on both paths.
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the session hospital's active PHCOUNTER rows as code and description, ordered by
    ''' description, with the same optional contains filter as LoadPharmacy. Returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function LoadPhcounter(Optional ByVal _StrFltr As String = "") As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()

        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con

            Query = " SELECT PC_CNTRCODE, PCC_DESC "
            Query = Query & "  FROM PHCOUNTER "
            Query = Query & "  WHERE PCC_MHCODE = ? "
            ' The only bound value; the filter text joins the SQL after the placeholder, keeping
            ' positions aligned.
            AddParam(Comm, HttpContext.Current.Session("hoCode"))
            If Not String.IsNullOrEmpty(_StrFltr) Then
                Query = Query & "AND  upper(PCC_DESC) like '%" & _StrFltr.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            ' This fragment starts with spaces, so it joins cleanly whether or not the filter
            ' clause, which ends in a space, was added.
            Query = Query & "  AND PCC_STATUS = 'Y'  order by PCC_DESC "
            Comm.CommandText = Query
            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using



            Return dtResult

        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the session hospital's active nurstation rows with code, alias and description, sorted
    ''' by description, optionally narrowed by a contains match on the description. Returns Nothing
    ''' on failure.
    ''' </summary>
    Public Function LoadNurStation(Optional ByVal _StrFltr As String = "") As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()

        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con

            Query = " SELECT ns_code, nsc_alias, nsc_desc "
            Query = Query & "    FROM nurstation "
            Query = Query & "   WHERE NSC_MHCODE =  ? "
            AddParam(Comm, HttpContext.Current.Session("hoCode"))
            If Not String.IsNullOrEmpty(_StrFltr) Then
                Query = Query & "AND  upper(nsc_desc) like '%" & _StrFltr.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            Query = Query & "   AND NURSTATION.NSC_STATUS = 'Y' "
            Query = Query & "ORDER BY nsc_desc ASC "
            Comm.CommandText = Query

            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using
            Return dtResult
        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same query shape over outlet rows: code, alias and description of the session hospital's
    ''' active outlets, sorted by description, with the optional contains filter. Returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function LoadOutlet(Optional ByVal _StrFltr As String = "") As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()

        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con

            Query = " SELECT ou_code, ouc_alias, ouc_desc "
            Query = Query & "    FROM outlet "
            Query = Query & "   WHERE OUC_MHCODE =  ? "
            AddParam(Comm, HttpContext.Current.Session("hoCode"))
            If Not String.IsNullOrEmpty(_StrFltr) Then
                Query = Query & "AND  upper(ouc_desc) like '%" & _StrFltr.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            Query = Query & "   AND OUTLET.OUC_STATUS = 'Y' "
            Query = Query & "ORDER BY ouc_desc ASC "
            Comm.CommandText = Query
            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using
            Return dtResult
        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other lookups, takes the hospital code as an argument instead of from session,
    ''' and has no text filter. Returns active opcounter rows whose casualty flag is set, with
    ''' description, CN_CODE, opdc_code and BL_CODE, sorted by description.
    ''' </summary>
    Public Function LoadOPounter(ByVal _mhcode As String) As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()

        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con

            Query = " SELECT CNC_DESC, CN_CODE,opdc_code,BL_CODE "
            Query = Query & "  FROM opcounter "
            Query = Query & " WHERE OPC_MHCODE = ? "
            AddParam(Comm, _mhcode)
            ' NVL treats a null OPC_CASUALTY as 'N', so only rows explicitly set to 'Y' pass.
            Query = Query & " AND NVL(OPC_CASUALTY,'N') = 'Y' "
            Query = Query & " AND CNC_STATUS = 'Y' ORDER BY CNC_DESC ASC "
            Comm.CommandText = Query
            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using
            Return dtResult
        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads CAC_REQOUCODE from the CASUALTYPARAM row for one counter and hospital; the result is
    ''' empty until SaveParameters has stored such a row.
    ''' </summary>
    Public Function LoadOuCode(ByVal _OpcntrCode As String, ByVal _MhCode As String) As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()
        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()
            Comm.Connection = Con
            Query = " SELECT CASUALTYPARAM.CAC_REQOUCODE "
            Query = Query & "  FROM CASUALTYPARAM "
            Query = Query & " WHERE  CASUALTYPARAM.MH_CODE =? "
            ' _MhCode is bound first although it is the second argument, because its marker
            ' precedes CAC_OPCNTR in the SQL; swapping these calls would silently match the wrong
            ' columns.
            AddParam(Comm, _MhCode)
            Query = Query & "       AND CAC_OPCNTR =? "
            AddParam(Comm, _OpcntrCode)
            Comm.CommandText = Query
            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using
            Return dtResult
        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the saved CASUALTYPARAM row for one counter in the session hospital, with the
    ''' description of each code it references resolved in the same query. The result has zero rows
    ''' when nothing is saved yet and is Nothing on failure.
    ''' </summary>
    Public Function LoadParameters(ByVal _OpcntrCode As String) As DataTable
        Dim dtResult As New DataTable
        Dim Query As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()
        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con

            Query = " SELECT CASUALTYPARAM.CAC_KEY, "
            Query = Query & "       CASUALTYPARAM.CAC_PHCODE, "
            Query = Query & "       CASUALTYPARAM.CAC_PHCNTR, "
            Query = Query & "       CASUALTYPARAM.NS_CODE, "
            Query = Query & "       CASUALTYPARAM.CSN_PENDPROCDGRACEMINTS, "
            Query = Query & "       pharmacy.ph_code, "
            Query = Query & "       PHC_NAME, "
            Query = Query & "       PCC_DESC, "
            Query = Query & "       nsc_desc, "
            ' These scalar subqueries match CAC_DEFLTREQTOPHARM against pharmacy.ou_code and yield
            ' that pharmacy's name and PH_CODE; the database raises an error if more than one
            ' pharmacy shares that outlet code, and yields null if none does.
            Query = Query & "       (SELECT PHC_NAME from pharmacy where pharmacy.ou_code=CASUALTYPARAM.CAC_DEFLTREQTOPHARM) AS MedReqPhName, "
            Query = Query & "       (SELECT PH_CODE from pharmacy where pharmacy.ou_code=CASUALTYPARAM.CAC_DEFLTREQTOPHARM) AS MedReqPharmCode, "
            ' outlet is joined three times, as a for CAC_REQOUCODE, b for CAC_BILLOUCODE and c for
            ' CAC_ADMOUCODE, so the aliased descriptions ouc_desc, boucdesc and aoucdesc tell the
            ' three apart.
            Query = Query & "       a.ouc_desc,a.ou_code,b.ouc_desc boucdesc,CASUALTYPARAM.cac_billoucode,c.ouc_desc aoucdesc,CASUALTYPARAM.CAC_ADMOUCODE, CASUALTYPARAM.cac_billcncode,blcounter.CNC_DESC,CASUALTYPARAM.CAC_DEFLTREQTOPHARM,"
            ' The NVLs make these two flags read 'N' when never set.
            Query = Query & "       CASUALTYPARAM.CAC_QUCKRSLTAUTOVERIFICATION,CASUALTYPARAM.CAC_SHOWPROCEDURERATE,NVL(CASUALTYPARAM.CAC_REQUIREDMULTIPHARMREQ,'N') CAC_REQUIREDMULTIPHARMREQ,NVL(CAC_HIDECOLASSESSMENT,'N')CAC_HIDECOLASSESSMENT "
            Query = Query & "  FROM CASUALTYPARAM, "
            Query = Query & "       pharmacy, "
            Query = Query & "       PHCOUNTER, "
            Query = Query & "       nurstation "
            Query = Query & "       ,outlet a,outlet b,outlet c"
            Query = Query & "       ,blcounter"
            ' The (+) marks outer joins: the CASUALTYPARAM row is returned even when a referenced
            ' code is null or missing from its table, and that table's columns then come back
            ' null. CAC_PHCODE holds the pharmacy's ou_code, not its PH_CODE.
            Query = Query & " WHERE     CASUALTYPARAM.CAC_PHCODE = pharmacy.ou_code(+) "
            Query = Query & "       AND CASUALTYPARAM.CAC_PHCNTR = PHCOUNTER.PC_CNTRCODE(+) "
            Query = Query & "       AND CASUALTYPARAM.NS_CODE = nurstation.NS_CODE(+) "
            Query = Query & "       AND CASUALTYPARAM.CAC_REQOUCODE = a.OU_CODE(+)"
            Query = Query & "       AND CASUALTYPARAM.CAC_BILLCNCODE = blcounter.cn_code(+)"
            Query = Query & "       AND CASUALTYPARAM.CAC_BILLOUCODE = b.OU_CODE(+)"
            Query = Query & "       AND CASUALTYPARAM.CAC_ADMOUCODE = c.OU_CODE(+)"
            Query = Query & "       AND CAC_OPCNTR =? "
            ' Bound in marker order: the counter code first, then the session hospital code.
            AddParam(Comm, _OpcntrCode)
            Query = Query & "       AND CASUALTYPARAM.MH_CODE  =  ? "
            AddParam(Comm, HttpContext.Current.Session("hoCode"))

            Comm.CommandText = Query

            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtResult.Load(dr)
            End Using

            Return dtResult

        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts or updates the CASUALTYPARAM row for the given counter and the session hospital,
    ''' using fields of _CASetting. Returns True once the statement runs without an exception, even
    ''' if an update touched no row, and False after logging any error.
    ''' </summary>
    Public Function SaveParameters(ByVal _CASetting As CASettingsDto, ByVal _OpcntrCode As String) As Boolean
        Dim Query As String
        Dim Key As Integer
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()
        Dim Qrychk As String = ""
        Query = ""
        Key = 0
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()

            Comm.Connection = Con
            ' Finds the existing row's key for this counter and hospital; this pair decides
            ' between update and insert, so one settings row is kept per counter.
            Qrychk = "SELECT CAC_KEY FROM CASUALTYPARAM where CAC_OPCNTR =? AND CASUALTYPARAM.MH_CODE  =  ? "
            AddParam(Comm, _OpcntrCode)
            AddParam(Comm, HttpContext.Current.Session("hoCode"))
            Comm.CommandText = Qrychk
            ' With no matching row ExecuteScalar returns Nothing, which converts to 0 for the
            ' Integer Key; a null CAC_KEY takes the DBNull branch to 0 as well. So Key > 0 means a
            ' row exists to update.
            Key = IIf(IsDBNull(Comm.ExecuteScalar), 0, Comm.ExecuteScalar)
            ' Required: the lookup's two values would otherwise stay at the front of the
            ' collection and shift every placeholder of the next statement.
            Comm.Parameters.Clear()

            If Key > 0 Then
                ' Thirteen SET values follow in column order, then the key for WHERE, fourteen in
                ' all. CAC_OPCNTR and MH_CODE are left unchanged because they identified the row.
                Qrychk = "Update CASUALTYPARAM set CAC_PHCODE=?,CAC_PHCNTR=?,NS_CODE=?,CAC_REQOUCODE=?,CAC_BILLOUCODE=?,CAC_BILLCNCODE=?,CAC_ADMOUCODE=?,CSN_PENDPROCDGRACEMINTS=?,CAC_DEFLTREQTOPHARM=?,CAC_QUCKRSLTAUTOVERIFICATION = ?,CAC_SHOWPROCEDURERATE = ?,CAC_REQUIREDMULTIPHARMREQ =?,CAC_HIDECOLASSESSMENT=? where CAC_KEY =? "
                AddParam(Comm, _CASetting.PhOuCode)
                AddParam(Comm, _CASetting.PhCnCode)
                AddParam(Comm, _CASetting.NsCode)
                AddParam(Comm, _CASetting.OuCode)
                AddParam(Comm, _CASetting.BOuCode)
                AddParam(Comm, _CASetting.BCnCode)
                AddParam(Comm, _CASetting.AOuCode)
                AddParam(Comm, _CASetting.ProcPendMin)
                AddParam(Comm, _CASetting.MedReqToPhOuCode)
                AddParam(Comm, _CASetting.QUCKRSLTAUTOVERIFCATION)
                AddParam(Comm, _CASetting.SHOWPROCEDURERATE)
                AddParam(Comm, _CASetting.RequiredMultiPharmReq)
                AddParam(Comm, _CASetting.HideColumsInAssesment)
                AddParam(Comm, Key)
            Else
                ' On an empty table MAX(CAC_KEY) is NULL and so is NULL+1, so the DBNull branch
                ' gives the first row a key of 1 (a key of 0 would read as "no row" above). For
                ' example, existing keys 3 and 7 give a new key of 8.
                Query = "SELECT max(CAC_KEY)+1 FROM CASUALTYPARAM  "
                ' Runs with the parameter collection already cleared, which this parameterless
                ' query needs.
                Comm.CommandText = Query
                Key = IIf(IsDBNull(Comm.ExecuteScalar), 1, Comm.ExecuteScalar)

                ' Sixteen columns, each paired with the AddParam call right after its placeholder;
                ' MH_CODE sits seventh and takes the session hospital code, matching where it
                ' appears in the column list.
                Qrychk = " INSERT INTO CASUALTYPARAM (CAC_KEY,CAC_OPCNTR,CAC_PHCODE,CAC_PHCNTR,NS_CODE,CSN_PENDPROCDGRACEMINTS,MH_CODE,CAC_REQOUCODE,CAC_BILLOUCODE,CAC_BILLCNCODE,CAC_ADMOUCODE,CAC_DEFLTREQTOPHARM,CAC_QUCKRSLTAUTOVERIFICATION,CAC_SHOWPROCEDURERATE,CAC_REQUIREDMULTIPHARMREQ,CAC_HIDECOLASSESSMENT)"
                Qrychk = Qrychk & "     VALUES (?, "
                AddParam(Comm, Key)
                Qrychk = Qrychk & "             ?, "
                AddParam(Comm, _OpcntrCode)
                Qrychk = Qrychk & "             ?, "
                AddParam(Comm, _CASetting.PhOuCode)
                Qrychk = Qrychk & "             ?, "
                AddParam(Comm, _CASetting.PhCnCode)
                Qrychk = Qrychk & "             ?, "
                AddParam(Comm, _CASetting.NsCode)
                Qrychk = Qrychk & "             ?, "
                AddParam(Comm, _CASetting.ProcPendMin)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, HttpContext.Current.Session("hoCode"))
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.OuCode)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.BOuCode)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.BCnCode)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.AOuCode)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.MedReqToPhOuCode)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.QUCKRSLTAUTOVERIFCATION)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.SHOWPROCEDURERATE)
                Qrychk = Qrychk & "             ?,"
                AddParam(Comm, _CASetting.RequiredMultiPharmReq)
                Qrychk = Qrychk & "             ?)"
                AddParam(Comm, _CASetting.HideColumsInAssesment)
            End If
            ' Both branches leave their statement in Qrychk, so this single execute serves the
            ' update or the insert.
            Comm.CommandText = Qrychk
            Comm.ExecuteNonQuery()
            Return True


        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Replaces the entire TRIAGESETTINGS content with the list: it deletes every row, then inserts
    ''' one row per item in list order. An empty list leaves the table empty. No transaction is
    ''' used, so the delete and any rows inserted before a failing item remain after False is
    ''' returned.
    ''' </summary>
    Public Function SaveTriageMaster(ByVal _CATriageSettingdto As List(Of CASettingsDto)) As Boolean
        Dim Query As String
        Dim Count As String
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim Sql As New AppSettings
        Dim objAppSettings As New AppSettings()
        Dim Qrychk As String = ""
        Query = ""
        ' Count is a String; VB converts "0" + 1 to the number 1 and back to text, so TSC_SLNO is
        ' bound as "1", "2", "3" and so on, following list position.
        Count = 0
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()
            Comm.Connection = Con
            sClinicalUser = Sql.GetClinicalUser()
            ' The delete has no hospital or other condition, unlike the CASUALTYPARAM writes, so
            ' one triage list serves every caller.
            Qrychk = "DELETE FROM " & sClinicalUser & "TRIAGESETTINGS"
            Comm.CommandText = Qrychk
            Comm.ExecuteNonQuery()
            For Each Triage As CASettingsDto In _CATriageSettingdto
                Count = Count + 1
                ' Cleared per item so only this row's six values are bound.
                Comm.Parameters.Clear()
                Qrychk = " INSERT INTO  " & sClinicalUser & "TRIAGESETTINGS (TSC_SLNO,TSC_DEFAULT,TSC_DESC,TSC_LEGENDNAME,TSC_ORDER,TSC_COLOR)"
                Qrychk = Qrychk & "     VALUES (?, "
                AddParam(Comm, Count)
                Qrychk = Qrychk & "?, "
                AddParam(Comm, Triage.TriageDefault)
                Qrychk = Qrychk & "?, "
                AddParam(Comm, Triage.TriageName)
                Qrychk = Qrychk & "?, "
                AddParam(Comm, Triage.LegendName)
                Qrychk = Qrychk & "?, "
                AddParam(Comm, Triage.Priority)
                Qrychk = Qrychk & "?)"
                AddParam(Comm, Triage.triageColour)
                Comm.CommandText = Qrychk
                Comm.ExecuteNonQuery()
            Next
            Con.Close()
            Return True
        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads all triage rows with column aliases TriageDefault, TriageName, LegendName, Priority,
    ''' Color and FontColor; a null font colour comes back as '#FFFFFF'. On failure it returns the
    ''' table created up front rather than Nothing.
    ''' </summary>
    Public Function LoadTriageMaster(Optional ByVal callfrom As String = "") As DataTable
        Dim Query As String
        Dim Count As Integer
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()
        Dim Qrychk As String = ""
        Query = ""
        Count = 0
        Dim dtresult As New DataTable
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()
            Comm.Connection = Con
            sClinicalUser = objAppSettings.GetClinicalUser()
            ' Only "MC" omits ORDER BY, leaving row order to the database; every other value,
            ' including the default empty string, sorts by TSC_ORDER ascending.
            If callfrom = "MC" Then
                Qrychk = "SELECT TSC_DEFAULT TriageDefault,TSC_DESC TriageName,TSC_LEGENDNAME LegendName,TSC_ORDER Priority,TSC_COLOR Color,nvl(TSC_FONTCOLOR, '#FFFFFF') FontColor from " & sClinicalUser & "TRIAGESETTINGS "
            Else
                Qrychk = "SELECT TSC_DEFAULT TriageDefault,TSC_DESC TriageName,TSC_LEGENDNAME LegendName,TSC_ORDER Priority,TSC_COLOR Color,nvl(TSC_FONTCOLOR, '#FFFFFF') FontColor from " & sClinicalUser & "TRIAGESETTINGS ORDER BY TSC_ORDER ASC"
            End If

            Comm.CommandText = Qrychk

            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtresult.Load(dr)
            End Using
            Return dtresult

        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dtresult
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns TSC_COLOR and TSC_DEFAULT from TRIAGESETTINGS, for all rows when Triage is empty,
    ''' otherwise for rows whose TSC_DEFAULT equals it. Like LoadTriageMaster it returns a table,
    ''' not Nothing, on failure.
    ''' </summary>
    Public Function LoadColor(Optional ByVal Triage As String = "") As DataTable
        Dim Query As String
        Dim Count As Integer
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings()
        Dim Qrychk As String = ""
        Query = ""
        Count = 0
        Dim dtresult As New DataTable
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()
            Comm.Connection = Con
            sClinicalUser = objAppSettings.GetClinicalUser()
            Qrychk = "SELECT TSC_COLOR Color,TSC_DEFAULT  from " & sClinicalUser & "TRIAGESETTINGS "
            ' The parameter is added only together with its marker, keeping the count of "?" and
            ' bound values equal.
            If Triage <> "" Then
                Qrychk = Qrychk & " where TSC_DEFAULT =?"
                AddParam(Comm, Triage)
            End If
            Comm.CommandText = Qrychk

            Using dr As OleDbDataReader = Comm.ExecuteReader
                dtresult.Load(dr)
            End Using
            Return dtresult

        Catch ex As Exception
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dtresult
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks exactly the listed pharmacies as casualty pharmacies and clears the flag on the
    ''' session hospital's others. Returns False after a rollback on error.
    ''' </summary>
    Public Function SaveDefaultPharmacy(ByVal _CASettingDto As List(Of CASettingsDto)) As Boolean
        Dim Con As New OleDb.OleDbConnection
        Dim Comm As New OleDb.OleDbCommand
        Dim tran As OleDbTransaction = Nothing
        Dim objAppSettings As New AppSettings()
        Dim Query As String
        Dim Querychk As String = ""
        Query = ""
        Try
            Con.ConnectionString = objAppSettings.GetConnectionString
            Con.Open()
            Comm.Connection = Con
            ' OleDb requires a command on a connection with a pending local transaction to carry
            ' that transaction, so Comm.Transaction is set before any statement runs. The reset
            ' and each mark then commit or roll back together.
            tran = Con.BeginTransaction
            Comm.Transaction = tran
            ' This resets only the session hospital's pharmacies, as LoadPharmacy lists them.
            ' Afterwards only the codes in the list are 'Y' there, and an empty list leaves none
            ' of them marked.
            Query = "Update PHARMACY SET phc_casualtypharmacy='N' WHERE PRC_MHCODE=?"
            AddParam(Comm, HttpContext.Current.Session("hoCode"))
            Comm.CommandText = Query
            Comm.ExecuteNonQuery()
            For Each CASettingsD As CASettingsDto In _CASettingDto
                Comm.Parameters.Clear()
                ' Matches on PH_CODE alone with no hospital condition; PharmacyCode is the only
                ' DTO field read.
                Query = "Update PHARMACY SET phc_casualtypharmacy='Y' where PH_CODE=?"
                AddParam(Comm, CASettingsD.PharmacyCode)
                Comm.CommandText = Query
                Comm.ExecuteNonQuery()
            Next
            tran.Commit()
            Con.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes the reset too, so after a failure every flag is as it was before the
            ' call.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            Dim oSettings As AppSettings
            oSettings = objAppSettings
            oSettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Comm.Dispose()
            Con.Dispose()
        End Try
    End Function
End Class
