' Reads dialysis lookup lists and dialysis prescription records from an OLE DB database into
' DataTables. Each public function opens its own connection using the connection string from
' AppSettings, builds its SQL text piece by piece, and binds user-supplied filter values as
' positional "?" parameters. It then loads the reader into a DataTable and disposes the command
' and connection in Finally. The lookup functions return only rows whose status column is 'Y',
' sorted by description; on error they log through AppSettings.SaveTextToFile and return Nothing.
' The two prescription functions use Oracle (+) outer joins and, on error, wrap the exception and
' rethrow it.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

''' <summary>
''' Used to store and retrieve Dialysis related information
''' </summary>
Partial Public Class DialysisDAL

    ''' <summary>
    ''' Clinical user (schema prefix) used in queries
    ''' </summary>
    Private sClinicalUser As String = ""

    Private _OleDbCommand As OleDbCommand
    Private _OleConn As OleDbConnection

    ''' <summary>
    ''' Loads all Therapy from THERAPY table.
    ''' </summary>
    Public Function LoadAllTherapy()
        ' Runs a fixed query with no parameters and returns every active therapy ordered by
        ' description. The function declares no return type, so callers receive the DataTable
        ' typed as Object.
        Dim oleCmd As New OleDbCommand, dt As New DataTable
        Dim conn As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            ' Each call builds a new connection from the configured string, so calls share no
            ' connection or transaction.
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            oleCmd.Connection = conn

            SelectQuery = "  SELECT THERAPY.THC_DESC, THERAPY.THC_ALIAS, THERAPY.TH_CODE"
            SelectQuery += " FROM THERAPY WHERE THERAPY.THC_STATUS = 'Y'"
            SelectQuery += " ORDER BY THERAPY.THC_DESC ASC"

            oleCmd.CommandText = SelectQuery
            ' DataTable.Load reads every row and the column schema. The reader is closed at End
            ' Using, before the connection is closed.
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(drr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run during a web request. After logging, the caller gets Nothing instead of an
            ' exception.
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in both the Try and the Catch, so the command and
            ' connection are disposed on every path.
            oleCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads all dialysis access types from DIALACCESS table.
    ''' </summary>
    Public Function LoadAllDialAcceess(Optional ACCTYPE As String = "")
        ' ACCTYPE narrows the result to one access code. With the default "" the query returns all
        ' active access types; with "AV" it adds "AND DIALACCESS.AS_CODE=?" and binds "AV". Like
        ' LoadAllTherapy, the result is typed as Object.
        Dim oleCmd As New OleDbCommand, dt As New DataTable
        Dim conn As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            oleCmd.Connection = conn

            SelectQuery = "  SELECT DIALACCESS.ASC_DESC,DIALACCESS.ASC_ALIAS, DIALACCESS.AS_CODE"
            SelectQuery += " FROM DIALACCESS WHERE DIALACCESS.ASC_STATUS = 'Y'"

            If ACCTYPE <> "" Then
                SelectQuery += " AND DIALACCESS.AS_CODE=? "
                ' OLE DB binds "?" placeholders by position, and the parameter name is ignored.
                ' Each value must therefore be added in the same order as its placeholder appears
                ' in the text.
                oleCmd.Parameters.AddWithValue("?", ACCTYPE)
            End If
            SelectQuery += " ORDER BY DIALACCESS.ASC_DESC ASC"

            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(drr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads all Anticoagulants. 
    ''' </summary>
    Public Function GetAllAnticoagulants(Optional ByVal Searchval As String = "") As DataTable
        ' Returns active anticoagulants, optionally filtered by a substring of ACC_DESC. A Nothing
        ' Searchval throws at .Length; the catch logs that error and the function returns Nothing.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM ANTICOAGULATION WHERE ANTICOAGULATION.ACC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                ' The '%' wildcards are joined around the bound value with Oracle's || operator,
                ' so the value itself needs no wildcards. For example, Searchval "hep" is bound as
                ' "HEP" and matches any ACC_DESC containing HEP as stored.
                SelectQuery += " AND ANTICOAGULATION.ACC_DESC like '%' || ? || '%'"
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            SelectQuery += " order by ANTICOAGULATION.ACC_DESC"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            ' There is no explicit Close here; the Dispose call in Finally closes the connection.
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads all Anticoagulants type. 
    ''' </summary>
    Public Function GetAllAnticoagType(ByVal AntiCoag As String, Optional ByVal Searchval As String = "") As DataTable
        ' Filters active anticoagulation types by an optional substring of ACC_TYPE and by
        ' anticoagulant code. AntiCoag must be passed, but an empty string skips the code filter.
        ' A Nothing value for either argument fails at .Length, and the function returns Nothing.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM ANTICOAGULATIONTYPE WHERE ANTICOAGULATIONTYPE.ACC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                SelectQuery += " AND ANTICOAGULATIONTYPE.ACC_TYPE like '%' || ? || '%'"
                ' The search value is added before the code so that the parameter order matches
                ' the placeholder order. For Searchval "lo" and AntiCoag "H1", the bound values
                ' are "LO" then "H1".
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            If (AntiCoag.Length > 0) Then
                SelectQuery += " AND ANTICOAGULATIONTYPE.AC_CODE =?"
                oleCmd.Parameters.AddWithValue("?", AntiCoag)
            End If
            SelectQuery += " order by ANTICOAGULATIONTYPE.ACC_TYPE"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads all Dialyser. 
    ''' </summary>
    Public Function GetAllDialyser(Optional ByVal Searchval As String = "") As DataTable
        ' Applies the same active-only, upper-cased substring search pattern to
        ' DIALYZERBRAND.DBC_DESC, ordered by that description.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM DIALYZERBRAND WHERE DIALYZERBRAND.DBC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                SelectQuery += " AND DIALYZERBRAND.DBC_DESC like '%' || ? || '%'"
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            SelectQuery += " order by DIALYZERBRAND.DBC_DESC"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads all DialysateType. 
    ''' </summary>
    Public Function GetDialysateType(Optional ByVal Searchval As String = "") As DataTable
        ' Applies the same pattern to DIALYSATETYPE. The mixed-case DtC_ spelling refers to the
        ' same DTC_ columns, because unquoted Oracle identifiers are not case-sensitive.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM DIALYSATETYPE WHERE DIALYSATETYPE.DtC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                SelectQuery += " AND DIALYSATETYPE.DTC_DESC like '%' || ? || '%'"
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            SelectQuery += " order by DIALYSATETYPE.DtC_DESC"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads all DialysisFrequency. 
    ''' </summary>
    Public Function GetAllDialysisFrequency(Optional ByVal Searchval As String = "") As DataTable
        ' Applies the same active-only, upper-cased substring search pattern to
        ' DIALFREQUENCY.DFC_DESC.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM DIALFREQUENCY WHERE DIALFREQUENCY.DFC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                SelectQuery += " AND DIALFREQUENCY.DFC_DESC like '%' || ? || '%'"
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            SelectQuery += " order by DIALFREQUENCY.DFC_DESC"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads all SodiumModeling. 
    ''' </summary>
    Public Function GetSodiumModelCode(Optional ByVal Searchval As String = "") As DataTable
        ' Applies the same active-only, upper-cased substring search pattern to
        ' SODIUMMODELING.SMC_DESC.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM SODIUMMODELING WHERE SODIUMMODELING.SMC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                SelectQuery += " AND SODIUMMODELING.SMC_DESC like '%' || ? || '%'"
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            SelectQuery += " order by SODIUMMODELING.SMC_DESC"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads all Machines. 
    ''' </summary>
    Public Function GetMachineCodes(Optional ByVal Searchval As String = "") As DataTable
        ' Applies the same active-only, upper-cased substring search pattern to
        ' DIALYSISMACHINE.MAC_DESC.
        Dim oleCmd = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim SelectQuery As String = ""
        Try
            bd.ConnectionString = objAppSettings.GetConnectionString()
            bd.Open()
            oleCmd.Connection = bd
            SelectQuery = " SELECT * FROM DIALYSISMACHINE WHERE DIALYSISMACHINE.MAC_STATUS='Y'"
            If (Searchval.Length > 0) Then
                SelectQuery += " AND DIALYSISMACHINE.MAC_DESC like '%' || ? || '%'"
                oleCmd.Parameters.AddWithValue("?", Searchval.ToUpper())
            End If
            SelectQuery += " order by DIALYSISMACHINE.MAC_DESC"
            oleCmd.CommandText = SelectQuery
            Using drr As OleDbDataReader = oleCmd.ExecuteReader
                dt1.Load(drr)
            End Using
            Return dt1
        Catch e As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, e, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            bd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sub function for retriving Dialysis prescription informations
    ''' </summary>
    ''' <param name="opnKey">Encounter identifier</param>
    ''' <param name="PatId">Patient identifier(Optional)</param>
    ''' <param name="DPSlno">Prescription serial number on the day of encounter(Optional)</param>
    ''' <returns>Dialysis prescription informations as an object</returns>
    Public Function GetDialPrescriptions(ByVal opnKey As Long, Optional ByVal PatId As String = "", Optional ByVal DPSlno As Integer = 0)
        ' Picks one query by priority: opnKey > 0 first, then DPSlno > 0, then a non-empty PatId.
        ' For example, opnKey 0 with DPSlno 3 takes the second branch. If none of these apply,
        ' SelectQuery stays empty, ExecuteReader fails, and the wrapped exception reaches the
        ' caller.
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim sqlcmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim SelectQuery As String = ""
        Try
            ' The clinical user is stored in the instance field and placed directly before
            ' "oppatientconsult" with no separator added. Any separator the name needs must
            ' therefore already be part of the returned value.
            sClinicalUser = appset.GetClinicalUser()
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()
            sqlcmd.Connection = conn

            If (opnKey > 0) Then
                ' The (+) marks make dialysate, anticoagulant, type, frequency, doctor and consult
                ' optional, so prescriptions missing those still appear. Patient and salutation
                ' are inner joins, so a row is returned only when both exist.
                SelectQuery = "SELECT A.*,P.*, D.DTC_DESC, C.ACC_DESC, T.ACC_TYPE, F.DFC_DESC,DOC.DOC_NAME,S.SAC_ALIAS, oppatientconsult.vsc_slno,oppatientconsult.vsd_date "
                SelectQuery += " FROM dialysis_prescription A, DIALYSATETYPE D, anticoagulation C,salutation S,"
                SelectQuery += " anticoagulationtype T, dialfrequency F,patient P,doctor DOC," & sClinicalUser & "oppatientconsult WHERE "
                SelectQuery += "  A.DT_CODE = D.DT_CODE(+) AND C.AC_CODE(+) = A.AC_CODE"
                SelectQuery += " AND T.AC_TYCODE(+) = A.AC_TYCODE and F.DF_CODE(+)=A.DF_CODE"
                SelectQuery += " AND P.PT_NO=A.PT_NO"
                SelectQuery += " and A.DO_CODE=DOC.DO_CODE(+) AND p.SA_CODE=S.SA_CODE "
                SelectQuery += "AND A.opn_key=oppatientconsult.opn_key(+) "
                If (opnKey > 0) Then
                    ' opnKey is a Long, so it is written into the text as plain digits. For
                    ' example, 1201 produces " AND A.opn_key = 1201".
                    SelectQuery += " AND A.opn_key = " & opnKey & ""
                End If
                ' For an Integer, Nothing equals 0, so the serial filter is added only when DPSlno
                ' is nonzero. opnKey 5 with DPSlno 2 returns only serial 2 of encounter 5, while
                ' DPSlno 0 returns every prescription of the encounter.
                If (DPSlno <> Nothing) Then
                    SelectQuery += " AND DP_SLNO=" & DPSlno & ""
                End If
            ElseIf (DPSlno > 0) Then
                ' Without an encounter key, the prescription is selected by DP_SLNO alone, across
                ' all encounters. The same joins and columns as the first branch are used.
                SelectQuery = "SELECT A.*,P.*, D.DTC_DESC, C.ACC_DESC, T.ACC_TYPE, F.DFC_DESC,DOC.DOC_NAME,S.SAC_ALIAS, oppatientconsult.vsc_slno,oppatientconsult.vsd_date "
                SelectQuery += " FROM dialysis_prescription A, DIALYSATETYPE D, anticoagulation C,salutation S,"
                SelectQuery += " anticoagulationtype T, dialfrequency F,patient P,doctor DOC," & sClinicalUser & "oppatientconsult WHERE "
                SelectQuery += "  A.DT_CODE = D.DT_CODE(+) AND C.AC_CODE(+) = A.AC_CODE"
                SelectQuery += " AND T.AC_TYCODE(+) = A.AC_TYCODE and F.DF_CODE(+)=A.DF_CODE AND p.SA_CODE=S.SA_CODE "
                SelectQuery += " AND A.opn_key=oppatientconsult.opn_key(+) "
                SelectQuery += " AND P.PT_NO=A.PT_NO"
                SelectQuery += " and A.DO_CODE=DOC.DO_CODE(+)"
                If (DPSlno <> Nothing) Then
                    SelectQuery += " AND DP_SLNO=" & DPSlno & ""
                End If
            ElseIf (PatId <> "") Then
                ' This branch omits P.* and the salutation join. The returned DataTable therefore
                ' has different columns from the other two branches, and callers must not rely on
                ' patient columns here.
                SelectQuery = "SELECT A.*, D.DTC_DESC, C.ACC_DESC, T.ACC_TYPE, F.DFC_DESC, DOC.DOC_NAME, oppatientconsult.vsc_slno,oppatientconsult.vsd_date"
                SelectQuery += " FROM dialysis_prescription A, DIALYSATETYPE D, anticoagulation C,"
                SelectQuery += " anticoagulationtype T, dialfrequency F,doctor DOC," & sClinicalUser & "oppatientconsult WHERE (A.PT_No = ?)"
                ' This is the only placeholder in this branch, so a single bound parameter matches
                ' it.
                sqlcmd.Parameters.AddWithValue("?", PatId)
                SelectQuery += " AND A.DT_CODE = D.DT_CODE(+) AND C.AC_CODE(+) = A.AC_CODE"
                SelectQuery += " AND T.AC_TYCODE(+) = A.AC_TYCODE and F.DF_CODE(+)=A.DF_CODE"
                SelectQuery += " AND A.opn_key=oppatientconsult.opn_key(+) "
                SelectQuery += " and A.DO_CODE=DOC.DO_CODE(+)"
            End If
            sqlcmd.CommandText = SelectQuery
            Using rdr = sqlcmd.ExecuteReader
                dt.Load(rdr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            ' Unlike the lookup functions, failures here are not logged or swallowed. The caller
            ' receives a new exception with the original as its InnerException.
            Throw New Exception("Failed to load Dialysis Prescription.", ex)
        Finally
            sqlcmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists dialysis requests with patient, doctor and status text. A pendingstatus of "N" returns
    ''' scheduled ('N') and closed ('C') rows; any other value returns pending ('Y') rows. Results
    ''' are ordered by patient name.
    ''' </summary>
    Public Function LoadDialysisRequestsByStatus(ByVal pendingstatus As String, Optional patientid As String = "", Optional fromdate As Date = Nothing, Optional todate As Date = Nothing)
        Dim ObjAppSettings = New AppSettings()
        Dim dal = New OleDbCommand()
        Dim bd As New OleDbConnection
        Dim dt1 As New DataTable
        Dim DbFunc = New ClassDbFunctions()
        Dim SelectQuery As String = ""
        Dim fd As Date
        Try
            bd.ConnectionString = ObjAppSettings.GetConnectionString()
            bd.Open()
            dal.Connection = bd
            ' VISITDATE and STARTDATE are returned as dd/mm/yyyy text. The salutation alias and
            ' the name are joined with a dot, and REPLACE collapses a doubled dot. For example,
            ' alias "Mr." and name "RAO" give "Mr..RAO", which becomes "Mr.RAO".
            SelectQuery = "select A.*,to_char(DPD_REQDATE,'dd/mm/yyyy')as VISITDATE,to_char( DPD_STARTDATE,'dd/mm/yyyy') as STARTDATE,P.PT_NO, REPLACE( S.SAC_ALIAS || '.'|| P.PTC_PTNAME ,'..', '.'  )as PTC_PTNAME,"
            ' Any sex code other than M, F, O or T, including NULL, falls to the default 'Other'.
            SelectQuery += "       DECODE(P.PTC_SEX,'M','Male','F','Female','O','Other','T','Transgender','Other') PTC_SEX,  "
            ' Only nonzero age parts are included, each followed by a space. Year 2, month 0 and
            ' day 5 give "2Y 5D ", and all-zero or NULL parts give an empty string.
            SelectQuery += "   DECODE (NVL (P.PTN_YEARAGE, 0),  "
            SelectQuery += "               0, '', P.PTN_YEARAGE || 'Y ') "
            SelectQuery += "       || DECODE (NVL (P.PTN_MONTHAGE, 0), "
            SelectQuery += "                  0, '', "
            SelectQuery += "                  P.PTN_MONTHAGE || 'M ') "
            SelectQuery += "       || DECODE (NVL (P.PTN_DAYAGE, 0), "
            SelectQuery += "                  0, '', "
            SelectQuery += "                  P.PTN_DAYAGE || 'D ') "
            SelectQuery += "          AS PtAge, "
            ' The doctor name gets a " Dr. " prefix. A DPC_PENDING value other than Y, N or C
            ' yields a NULL status, and a NULL contagious flag is reported as 'N'.
            SelectQuery += " ' Dr. '|| D.DOC_NAME as DOC_NAME,decode (A.DPC_PENDING,'Y','Pending','N','Scheduled','C','Closed')  status,nvl(DPC_CONTAGIOUS,'N') DPC_CONTAGIOUS  "
            SelectQuery += "from dialysis_prescription A,Patient P,Doctor D, SALUTATION S "
            SelectQuery += " where A.PT_No=P.PT_No "
            If (pendingstatus = "N") Then
                SelectQuery += " and A.DPC_PENDING In ('N','C') "
            Else
                SelectQuery += " and A.DPC_PENDING In ('Y') "
            End If
            If (patientid.Length > 0) Then
                ' The patient number is matched as a substring without upper-casing. For example,
                ' "102" matches any PT_NO containing 102.
                SelectQuery += " and A.PT_NO like '%' || ? || '%' "
                dal.Parameters.AddWithValue("?", patientid)

            End If


            ' An omitted Date equals Nothing (the minimum Date value), so these checks test
            ' whether each bound was supplied. With both bounds, the range covers the whole
            ' from-day through 23:59:59 of the to-day. A todate on its own adds no date filter.
            If (fromdate <> Nothing And todate <> Nothing) Then
                ' Formatting with the invariant culture keeps the dd/MM/yyyy text matching the
                ' to_date mask whatever the server culture is.
                SelectQuery += " AND DPD_REQDATE BETWEEN  TO_DATE ('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00" & "', 'dd/mm/yyyy hh24:mi:ss') "
                SelectQuery += " AND TO_DATE ('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59" & "', 'dd/mm/yyyy hh24:mi:ss') "

            ElseIf fromdate <> Nothing Then
                DbFunc.ConvertToDate(CStr(fromdate), fd, "dd/MM/yyyy")
                ' With only a start date, requests from midnight of that day onward are returned.
                SelectQuery += " and DPD_REQDATE >=to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00" & "', 'dd/mm/yyyy hh24:mi:ss') "

            End If
            ' This fragment has no leading space and relies on every earlier fragment ending in
            ' one. The doctor and salutation joins are inner joins, so requests without a matching
            ' doctor or salutation are excluded.
            SelectQuery += "and D.do_code=A.do_code And P.SA_CODE=S.SA_CODE"
            SelectQuery += " order by P.PTC_PTNAME"
            dal.CommandText = SelectQuery

            Using drr As OleDbDataReader = dal.ExecuteReader
                dt1.Load(drr)
            End Using
            bd.Close()
            Return dt1
        Catch ex As Exception

            ' As in GetDialPrescriptions, the failure is rethrown with the same message and the
            ' original error kept as InnerException.
            Throw New Exception("Failed to load Dialysis Prescription.", ex)
        Finally
            dal.Dispose()
            bd.Dispose()
        End Try

    End Function


End Class
