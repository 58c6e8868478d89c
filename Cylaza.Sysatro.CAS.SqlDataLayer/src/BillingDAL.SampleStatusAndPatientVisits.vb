' Queries an Oracle database through OLE DB for billing screens: pending lab samples and recorded
' results, customer credit balance, procedure rate, the insurance scheme of a visit or admission,
' and patient visit lists and counts. Every method follows the same pattern. It takes a connection
' string from AppSettings.GetConnectionString, builds SQL with positional ? placeholders, adds
' parameters in the same order, executes, and disposes the command and connection in Finally. No
' state is shared between calls, so the methods can be called in any order. Failures are logged
' through AppSettings.SaveTextToFile with the request URL and turned into a fallback return value
' rather than rethrown.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.STForms
Imports Cylaza.Sysatro.CAS.Core.Errors
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class BillingDAL
    ''' <summary>
    ''' Counts the lab-result detail lines of one bill at one hospital whose samples are still
    ''' waiting to be collected. It returns the count as text such as "0" or "3", or Nothing when
    ''' the query fails. A value above "0" means at least one line still qualifies.
    ''' </summary>
    Public Function GetSampleCollectedProcedureStatus(ByVal bmcslno As String, ByVal mhcode As String) As String

        Dim strSQL As String = ""
        Dim strStatus As String = ""

        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim DbFunctions As New ClassDbFunctions
        Try
            ' Each call opens and later disposes its own connection, so no connection outlives the
            ' method.
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            strSQL = "SELECT COUNT(BILLMAST.BMC_SLNO) "
            strSQL = strSQL & "FROM BILLMAST, "
            strSQL = strSQL & "  BILLDETL, "
            strSQL = strSQL & "  PRODESCRIPTION, "
            strSQL = strSQL & "  progroup, "
            strSQL = strSQL & "  MULTIHOSPITAL "
            strSQL = strSQL & "WHERE (BILLMAST.BMC_SLNO              = BILLDETL.BMC_SLNO) "
            strSQL = strSQL & "AND (PRODESCRIPTION.PD_CODE           = BILLDETL.PD_CODE) "
            strSQL = strSQL & "AND (prodescription.pg_code           = progroup.pg_code) "
            strSQL = strSQL & "AND BILLMAST.mh_code                  = MULTIHOSPITAL.mh_code "
            ' Only procedures whose group is flagged 'L' count. A line stays pending while
            ' BMC_COLL is 'N' and BMC_SCOLL is 'N' or null.
            strSQL = strSQL & "AND (progroup.pgc_result              = 'L') "
            strSQL = strSQL & "AND (BILLDETL.BMC_COLL                = 'N') "
            strSQL = strSQL & "AND (NVL (BILLDETL.BMC_SCOLL, 'N')    = 'N') "
            strSQL = strSQL & "AND (BILLMAST.bmc_cancel             IS NULL) "
            ' Fully refunded lines drop out: quantity 2 with 1 refunded still counts, but quantity
            ' 1 with 1 refunded does not. Report type 'O' is also excluded.
            strSQL = strSQL & "AND (billdetl.pdn_qty                 > billdetl.BDN_REFUND) "
            strSQL = strSQL & "AND (PRODESCRIPTION.PDC_REPTYPE      <> 'O') "
            ' A null PKC_STATUS is read as 'Y', so lines with no status are included.
            strSQL = strSQL & "AND ( (NVL (BILLDETL.PKC_STATUS, 'Y') = 'Y')) "
            ' OleDb binds ? placeholders by position, not by the names passed to AddWithValue, so
            ' each parameter is added right after its placeholder to keep the order aligned. If(x,
            ' "") sends an empty string instead of Nothing.
            strSQL = strSQL & "AND BILLMAST.BMC_SLNO                 = ? "
            dbCommand.Parameters.AddWithValue("BMC_SLNO", If(bmcslno, ""))
            strSQL = strSQL & "AND BILLMAST.MH_CODE                 = ? "
            dbCommand.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            ' Keeps only lines whose originating outlet appears as a LABOUTLET value on some
            ' hospital. NVL(..., 'N') with <> 'N' leaves out hospitals that have no lab outlet.
            strSQL = strSQL & "AND BILLDETL.ORIGINAL_OUCODE         IN ( "
            strSQL = strSQL & "  SELECT NVL (LABOUTLET, 'N') "
            strSQL = strSQL & "  FROM MULTIHOSPITAL "
            strSQL = strSQL & "  WHERE NVL (LABOUTLET, 'N') <> 'N' "
            strSQL = strSQL & "  )"

            dbCommand.CommandText = strSQL
            ' COUNT always yields one value. Appending "" converts the returned object to its
            ' string form.
            strStatus = dbCommand.ExecuteScalar() & ""
            Return strStatus
        Catch ex As Exception
            ' Logs the class, method, message and request URL, then returns Nothing, so callers
            ' must check for Nothing before comparing the count.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after both the Return in Try and the Return in Catch, so the command and
            ' connection are released on every path.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts the TESTRESULT rows of a bill at the originating hospital that already carry a sample
    ''' serial (SMC_SLNO not null). Optional arguments narrow the count by patient, procedure, bill
    ''' counter and lab outlet. Returns the count as text, or Nothing on failure.
    ''' </summary>
    Public Function CheckSampleCollectedStatus(ByVal bmcslno As String, ByVal mhcode As String, Optional ByVal pdCode As String = "", Optional ByVal ptNo As String = "", Optional ByVal ouCode As String = "", Optional ByVal bmcCnt As String = "") As String

        Dim strSQL As String = ""
        Dim strStatus As String = ""

        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim DbFunctions As New ClassDbFunctions
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            strSQL = "select count(*) FROM TESTRESULT "
            strSQL = strSQL & " WHERE BMC_SLNO    = ? "
            dbCommand.Parameters.AddWithValue("BMC_SLNO", If(bmcslno, ""))

            ' Each optional filter is appended only when its argument is non-empty, and its
            ' parameter is added in the same branch so positional order holds. For example,
            ' supplying only pdCode gives the parameters BMC_SLNO, PD_CODE and TSC_FRMHCODE in
            ' that order. A Nothing argument compares equal to "" in VB, so it also skips the
            ' filter.
            If ptNo <> "" Then
                strSQL = strSQL & "AND  PT_NO     = ? "
                dbCommand.Parameters.AddWithValue("PT_NO", ptNo)
            End If

            If pdCode <> "" Then
                strSQL = strSQL & "AND PD_CODE     = ? "
                dbCommand.Parameters.AddWithValue("PD_CODE", pdCode)
            End If

            If bmcCnt <> "" Then
                strSQL = strSQL & "AND BMC_CNT    = ? "
                dbCommand.Parameters.AddWithValue("BMC_CNT", bmcCnt)
            End If

            If ouCode <> "" Then
                strSQL = strSQL & "AND TSC_FRlaboutlet= ? "
                dbCommand.Parameters.AddWithValue("TSC_FRLABOUTLET", ouCode)
            End If

            ' The hospital condition is always appended after the optional ones, so its parameter
            ' has to stay last among the placeholders.
            strSQL = strSQL & "AND TESTRESULT.TSC_FRMHCODE= ? "
            dbCommand.Parameters.AddWithValue("TSC_FRMHCODE", If(mhcode, ""))
            strSQL = strSQL & "AND TESTRESULT.SMC_SLNO IS NOT NULL"

            dbCommand.CommandText = strSQL
            strStatus = dbCommand.ExecuteScalar() & ""
            Return strStatus
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a customer's credit limit and remaining balance at a hospital as a DataTable with
    ''' the columns Cun_Limit and BALANCEAMT. Customers without a positive limit give an empty
    ''' table, and errors give Nothing.
    ''' </summary>
    Public Function GetCreditlimtCustomer(ByVal cucode As String, ByVal mhcode As String) As DataTable
        Dim dtStatus As New DataTable
        Dim strSQL As String = ""
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim DbFunctions As New ClassDbFunctions
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The balance is the limit minus the amount given, floored at zero. A limit of 5000
            ' with 1200 given yields 3800; with 6200 given it yields 0. Null amounts count as
            ' zero.
            strSQL += "SELECT Nvl(CUN_LIMIT,0) Cun_Limit,CASE WHEN (nvl(CUN_LIMIT,'0')-nvl(CUN_AMTGIVEN,'0')) <= 0 THEN 0"
            strSQL += "  ELSE nvl(CUN_LIMIT,'0')-nvl(CUN_AMTGIVEN,'0') END AS BALANCEAMT "
            strSQL += "FROM CUSTOMER_MULTI "
            strSQL += "WHERE CU_CODE= ?  "
            dbCommand.Parameters.AddWithValue("CU_CODE", If(cucode, ""))
            strSQL += "AND MH_CODE  = ?  "
            dbCommand.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            ' Rows with a null or zero limit are excluded, so an empty table means the customer
            ' has no credit limit, not that the limit is used up.
            strSQL += "And Nvl(CUN_LIMIT,0) > 0"
            dbCommand.CommandText = strSQL
            Using drow As OleDbDataReader = dbCommand.ExecuteReader()
                dtStatus.Load(drow)
            End Using
            ' The connection is closed once the table is filled; Finally still disposes both
            ' objects.
            dbConnection.Close()

            Return dtStatus
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up a procedure's rate at a hospital from VW_PRODESCRIPTION, reporting a null rate as
    ''' "0".
    ''' </summary>
    Public Function GetHospitalRateByProcedure(ByVal mhcode As String, ByVal oucode As String, ByVal pdcode As String) As String
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim DbFunctions As New ClassDbFunctions

        Try
            Dim strQuery As String = ""
            Dim dtStatus As New DataTable
            Dim pdnRate As String
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            pdnRate = "0"

            strQuery = "select nvl(VW_PRODESCRIPTION.PDN_RATE,'0')PDN_RATE FROM VW_PRODESCRIPTION " _
                  & " where VW_PRODESCRIPTION.MH_CODE(+) = ? " _
                  & " and VW_PRODESCRIPTION.PD_CODE = ? "
            dbCommand.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            dbCommand.Parameters.AddWithValue("PD_CODE", If(pdcode, ""))

            dbCommand.CommandText = strQuery
            ' ExecuteScalar returns Nothing when no row matches, and appending "" turns that into
            ' "". Callers therefore see a rate, "" for no match, or Nothing for an error.
            pdnRate = dbCommand.ExecuteScalar() & ""

            Return pdnRate

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the insurance serial, scheme code and scheme description for a patient. It reads
    ''' outpatient visits on a given day, or the inpatient admission when ipNo is supplied. Both
    ''' branches return columns named Ins_Slno, Sc_Code and Scc_Desc, so callers can read the result
    ''' the same way.
    ''' </summary>
    Public Function GetRPInsslno(ByVal visitdate As Date, ByVal ptno As String, ByVal mhcode As String, Optional ByVal vscSlno As String = "", Optional ByVal ipNo As String = "") As DataTable

        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim strsql As String = ""
        Dim dtRPInsName As New DataTable
        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            'Getting insurance name for particular appointment
            If ipNo = "" Then
                ' The date is written into the SQL text and spans the whole day, from 00:00:00 to
                ' 23:59:59. The invariant culture keeps the dd/MM/yyyy text matching the TO_DATE
                ' mask whatever the thread culture is.
                strsql = " select INS_SLNO , VISITKEY.SC_CODE,schememast.scc_desc from VISITKEY ,schememast "
                strsql = strsql & "where schememast.sc_code= VISITKEY.SC_CODE and VISITKEY.VSD_DATE between TO_DATE('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') " _
                            & " and TO_DATE('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  and VISITKEY.pt_no = ? and vsc_mhcode = ?  "
                dbCommand.Parameters.AddWithValue("PT_NO", If(ptno, ""))
                dbCommand.Parameters.AddWithValue("VSC_MHCODE", If(mhcode, ""))
                ' The optional vscSlno narrows the result to one visit. Its parameter follows
                ' PT_NO and VSC_MHCODE, matching the placeholder order.
                If vscSlno <> "" Then
                    strsql = strsql & " And Vsc_Slno = ? "
                    dbCommand.Parameters.AddWithValue("VSC_SLNO", vscSlno)
                End If
                ' Latest visit time first, so row 0 is the patient's last visit of that day.
                strsql = strsql & " order by VISITKEY.VSD_DATE desc "
            Else
                ' The (+) markers make Schememast an outer join, including the Scc_Status = 'Y'
                ' test. An admission whose scheme is missing or inactive therefore still returns a
                ' row, with a null description, instead of vanishing.
                strsql = "Select Ins_Slno,Ipadmiss.Sc_Code,Schememast.Scc_Desc " & _
                        "From Ipadmiss,Schememast " & _
                        "Where Ipadmiss.Sc_Code = Schememast.Sc_Code(+) " & _
                        "And Schememast.Scc_Status(+) = 'Y' " & _
                        "And Ipadmiss.Ip_No = ? " & _
                        "And Ipc_Mhcode = ? "
                dbCommand.Parameters.AddWithValue("IP_NO", ipNo)
                dbCommand.Parameters.AddWithValue("IPC_MHCODE", If(mhcode, ""))
            End If
            dbCommand.CommandText = strsql
            Using drRPInsName As OleDbDataReader = dbCommand.ExecuteReader
                dtRPInsName.Load(drRPInsName)
            End Using

            Return dtRPInsName

        Catch ex As Exception
            ' On failure this logs and returns Nothing, not an empty table.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the customer's Cuc_Visitrequired value as text. An unknown customer or a failed
    ''' query both give "N". A null value gives "", since DBNull converts to an empty string.
    ''' </summary>
    Public Function VisitReqForCustomer(ByVal cuCode As String) As String
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtVisitReq As New DataTable
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            strQuery = "Select Cuc_Visitrequired VisitReq From Customer Where Cu_Code = ? "
            dbCommand.Parameters.AddWithValue("CU_CODE", If(cuCode, ""))
            dbCommand.CommandText = strQuery
            Using drVisitReq As OleDbDataReader = dbCommand.ExecuteReader
                dtVisitReq.Load(drVisitReq)
            End Using
            If dtVisitReq.Rows.Count > 0 Then
                Return dtVisitReq.Rows(0)("VisitReq").ToString
            Else
                Return "N"
            End If

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "N"
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's non-cancelled VISITMAST rows linked through Vsc_Slnouniq to that
    ''' patient's VISITKEY entries on the given day at the hospital. Returns 0 when there are none
    ''' and also on failure, so those two cases look the same to the caller.
    ''' </summary>
    Public Function GetPatientVisitCount(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String) As Integer
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtPatientDetails As New DataTable
        Dim PatientVisitCount As Integer = 0
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The inner select gathers the day's visit serials for the patient and hospital, and
            ' the outer count skips cancelled ones. Two visits with one cancelled give 1.
            strQuery = "Select Nvl(Count(Visitmast.Vsc_Slno),0) VisitCount From Visitmast " & _
                           "Where Visitmast.Vsc_Cancel Is Null And" & vbTab & _
                           "Visitmast.Vsc_Slnouniq In " & _
                           "(Select Visitkey.Vsc_Slno From Visitkey " & _
                           "Where Visitkey.Vsd_Date between TO_DATE('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  and TO_DATE('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')" & _
                           " And Visitkey.Pt_No = ? " & _
                           " And Vsc_Mhcode = ? )"
            dbCommand.Parameters.AddWithValue("PT_NO", If(ptNo, ""))
            dbCommand.Parameters.AddWithValue("VSC_MHCODE", If(mhCode, ""))
            dbCommand.CommandText = strQuery
            Using drPatientDetails As OleDbDataReader = dbCommand.ExecuteReader
                dtPatientDetails.Load(drPatientDetails)
            End Using

            If dtPatientDetails.Rows.Count > 0 Then
                ' The count arrives as a database numeric that CInt converts. The Rows.Count check
                ' leaves the default 0 if the table is empty.
                PatientVisitCount = CInt(dtPatientDetails.Rows(0)("VisitCount"))
            End If

            Return PatientVisitCount

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return PatientVisitCount
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads two outpatient settings for the hospital: Opc_Visitbasedopcredit (default 'N') and
    ''' opc_newregtype (default 'C'). The first column is returned under the alias
    ''' Opc_Visitbasedonopcredit, which callers must use when reading it. Returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function GetVisitReqFromOpparm() As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtVisitReq As New DataTable
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            strQuery = "Select Nvl(Opc_Visitbasedopcredit,'N') Opc_Visitbasedonopcredit,nvl(opc_newregtype,'C')opc_newregtype From VW_OPPARAM "
            strQuery = strQuery & "where MH_CODE= ? "
            ' The hospital code comes from the session key "HoCode" rather than an argument, so
            ' this needs a current HTTP request with session state. Appending "" turns a missing
            ' key into an empty string.
            dbCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode") & "")

            dbCommand.CommandText = strQuery
            Using drVisitReq As OleDbDataReader = dbCommand.ExecuteReader
                dtVisitReq.Load(drVisitReq)
            End Using
            Return dtVisitReq
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's visits on one day at a hospital that have not yet generated a bill,
    ''' highest visit serial first. Each row carries its doctor, bill status, scheme and reopen
    ''' flag. Without doCode every doctor row is returned; with it, only that doctor's rows with the
    ''' requested bill status (default "N").
    ''' </summary>
    Public Function GetPatientVisitDetails(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String, Optional ByVal doCode As String = "", Optional ByVal strStatus As String = "N") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim doctorFilter As String
        Dim dtPatientDetails As New DataTable
        Dim PatientVisitCount As Integer = 0
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' When doCode is empty, doctorFilter stays Nothing and concatenating it adds no text,
            ' so the query goes straight to ORDER BY.
            If doCode <> "" Then
                doctorFilter = " And Visit_Doctors.Do_Code = ? " & _
                               "And Vsc_Billstatus = ? "
            End If
            ' Visit_Doctors and schememast are outer-joined, so a visit with no doctor row still
            ' appears, with a null Do_Code and Vsc_Billstatus shown as 'N'. Once the doctor filter
            ' is added, those rows drop out, because a null Do_Code never equals the parameter.
            strQuery = "Select Vsc_Slno,Nvl(Visit_Doctors.Vsc_Billstatus,'N') Vsc_Billstatus, " & _
                              "INS_SLNO, VISITKEY.SC_CODE, schememast.scc_desc,Do_Code, Nvl(Vsd_Billgenerated,'N')Vsd_Billgenerated,Opc_Visitcompletion,nvl(Vsc_Reopened,'N') Vsc_Reopened From Visitkey,Visit_Doctors,schememast " & _
                              "Where Visitkey.Vsc_Slno = Visit_Doctors.Vsc_Slnouniq(+) " & _
                              "AND schememast.sc_code(+)= VISITKEY.SC_CODE " & _
                              "And Vsd_Billgenerated = 'N' " & _
                              "And Pt_No = ? " & _
                              "And Vsd_Date between TO_DATE('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') " _
                              & " and TO_DATE('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')" _
                              & " And Visitkey.Vsc_Mhcode = ? " & _
                              doctorFilter & _
                              "Order By Vsc_Slno Desc"
            ' Parameters follow placeholder order: PT_NO, then VSC_MHCODE, then DO_CODE and
            ' VSC_BILLSTATUS only when the doctor filter text was added.
            dbCommand.Parameters.AddWithValue("PT_NO", If(ptNo, ""))
            dbCommand.Parameters.AddWithValue("VSC_MHCODE", If(mhCode, ""))
            If doCode <> "" Then
                dbCommand.Parameters.AddWithValue("DO_CODE", doCode)
                dbCommand.Parameters.AddWithValue("VSC_BILLSTATUS", If(strStatus, ""))
            End If
            dbCommand.CommandText = strQuery
            Using drPatientDetails As OleDbDataReader = dbCommand.ExecuteReader
                dtPatientDetails.Load(drPatientDetails)
            End Using

            Return dtPatientDetails
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors return the table as far as it was loaded, usually empty, rather than Nothing.
            Return dtPatientDetails
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists all unbilled visits of the patient at the hospital with no restriction to a day,
    ''' latest Vsd_Date first, so row 0 is the most recent one. The optional doctor and bill-status
    ''' filter works as in GetPatientVisitDetails. Vsc_Reopened is returned without NVL here, so it
    ''' can be DBNull where the day-based method gives 'N'.
    ''' </summary>
    Public Function GetPatientLastVisitDetails(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String, Optional ByVal doCode As String = "", Optional ByVal strStatus As String = "N") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim doctorFilter As String
        Dim dtPatientDetails As New DataTable
        Dim PatientVisitCount As Integer = 0
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            If doCode <> "" Then
                doctorFilter = " And Visit_Doctors.Do_Code = ? " & _
                               "And Vsc_Billstatus = ? "
            End If
            strQuery = "Select Vsc_Slno,Nvl(Visit_Doctors.Vsc_Billstatus,'N') Vsc_Billstatus, " & _
                              "INS_SLNO, VISITKEY.SC_CODE, schememast.scc_desc,Do_Code, Nvl(Vsd_Billgenerated,'N')Vsd_Billgenerated,Opc_Visitcompletion,Vsc_Reopened From Visitkey,Visit_Doctors,schememast " & _
                              "Where Visitkey.Vsc_Slno = Visit_Doctors.Vsc_Slnouniq(+) " & _
                              "AND schememast.sc_code(+)= VISITKEY.SC_CODE " & _
                              "And Vsd_Billgenerated = 'N' " & _
                              "And Pt_No = ? " & _
                              "And Visitkey.Vsc_Mhcode = ? " & _
                              doctorFilter & _
                              "Order By Vsd_Date Desc"
            dbCommand.Parameters.AddWithValue("PT_NO", If(ptNo, ""))
            dbCommand.Parameters.AddWithValue("VSC_MHCODE", If(mhCode, ""))
            ' The doctor and bill-status parameters are added only alongside the doctorFilter
            ' text, keeping them after PT_NO and VSC_MHCODE in placeholder order.
            If doCode <> "" Then
                dbCommand.Parameters.AddWithValue("DO_CODE", doCode)
                dbCommand.Parameters.AddWithValue("VSC_BILLSTATUS", If(strStatus, ""))
            End If
            dbCommand.CommandText = strQuery
            Using drPatientDetails As OleDbDataReader = dbCommand.ExecuteReader
                dtPatientDetails.Load(drPatientDetails)
            End Using

            Return dtPatientDetails
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the day-based variant, a failure returns the possibly empty table instead of
            ' Nothing.
            Return dtPatientDetails
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
