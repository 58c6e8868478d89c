' Runs read-only lookups for billing screens through OLE DB: insurance details for one patient
' insurance record, admission discharge status, whether a bill still carries a positive balance,
' who holds a transaction lock, how many drug requests are still unbilled, and the tax-required
' flags for inpatient and outpatient visits. Each query method opens its own connection from
' AppSettings.GetConnectionString, binds values to positional "?" placeholders in the order they
' are added, and disposes the command and connection in Finally. Several queries take the hospital
' code from the web session, so they need a live HttpContext holding that session value.
' GetAdvanceDetails moves payment fields from a BillingDto into an OPAdvanceDto, calling
' GetLabOutlet for outpatient advances, and then clears those fields on the billing DTO. Failures
' are logged through SaveTextToFile and mostly turned into Nothing, False or 0, while
' GetLockDetails rethrows.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Partial Public Class BillingDAL

    ''' <summary>
    ''' Builds one of two query shapes from the "Multi" setting and the central-hospital flag, then
    ''' loads the matching rows into a DataTable. A Nothing serial binds as an empty string. Any
    ''' exception is logged and Nothing is returned, so callers must test for Nothing and not only
    ''' for an empty table.
    ''' </summary>
    Public Function GetPatientInsurance(ByVal insSlno As String) As DataTable

        Dim appSet As New AppSettings
        Dim oledbCon As New OleDb.OleDbConnection
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim strSql As String = ""
        Dim strSelectSql As String = ""
        Dim objSchemeDt As New DataTable
        Try
            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            ''CheckHospital
            strSelectSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            ' The scalar runs before any parameter is added to this reused command; CommandText is
            ' replaced later. With no HOSPITAL row ExecuteScalar gives Nothing, Convert.ToString
            ' turns it into "", and no hospital filter is added.
            oledbCmd.CommandText = strSelectSql
            Dim hocentral As Object = oledbCmd.ExecuteScalar()

            ' A missing "Multi" setting counts as "N". Any other value selects the multi-hospital
            ' UNION query.
            Dim multihosp As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(multihosp) Then
                multihosp = "N"
            End If

            ' Single-hospital shape: Tpamaster is outer-joined with (+), so an insurance record
            ' without a TPA still returns a row with a null Tpa_Name. The Decode takes Cu_Code
            ' from the insurer when Tp_Code is null (Nvl maps it to 'N') and from the TPA
            ' otherwise.
            If multihosp = "N" Then
                strSql = strSql & "Select Tpa_Name,Poc_Name , "
                strSql = strSql & "  Ins_Policyno, "
                strSql = strSql & "  Patinsurance.Ins_Slno, "
                strSql = strSql & "  Insurancemaster.Inc_Desc, "
                strSql = strSql & "  Schememast.Scc_Desc, "
                strSql = strSql & "  Schememast.Sc_Code,Patinsurance.In_Code, "
                strSql = strSql & "  Ptc_Copayded_Insslno, "
                ' Null copay basis becomes 'N' and a null copay percentage becomes the string '0',
                ' so callers can parse these columns without a null check.
                strSql = strSql & "  Nvl(Ip_Coperbasedon ,'N')Ip_Coperbasedon, "
                strSql = strSql & "  Nvl(Ip_Copaymentper ,'0')Ip_Copaymentper, "
                strSql = strSql & "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code "
                strSql = strSql & "From Patinsurance , "
                strSql = strSql & "  Policymaster , "
                strSql = strSql & "  Insurancemaster, "
                strSql = strSql & "  Schememast, "
                strSql = strSql & "  Tpamaster "
                strSql = strSql & "Where Patinsurance.In_Code =Policymaster.In_Code "
                strSql = strSql & "And Patinsurance.Po_Code   =Policymaster.Po_Code "
                strSql = strSql & "And Patinsurance.In_Code   = Insurancemaster.In_Code "
                strSql = strSql & "And Patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                strSql = strSql & "And Policymaster.Sc_Code   = Schememast.Sc_Code "
                strSql = strSql & "And Patinsurance.Ins_Slno  = ? "
                ' OLE DB ignores parameter names and matches values to "?" by position, so each
                ' AddWithValue must come in the same order as its placeholder in the text.
                oledbCmd.Parameters.AddWithValue("pInsSlno", If(insSlno, ""))

                ' Only a central hospital ("Y") restricts both the patient insurance and the
                ' policy to the session hospital code. A missing session value throws here, and
                ' the catch returns Nothing.
                If Convert.ToString(hocentral) = "Y" Then
                    strSql = strSql & "And Patinsurance.Ptc_Mhcode = ? "
                    oledbCmd.Parameters.AddWithValue("pPtcMhcode", HttpContext.Current.Session("Hocode").ToString.Trim())
                    strSql = strSql & "And Policymaster.Mh_Code    = ? "
                    oledbCmd.Parameters.AddWithValue("pMhCode", HttpContext.Current.Session("Hocode").ToString.Trim())
                End If
            Else
                ' Multi-hospital shape: two halves joined by UNION ALL, split on
                ' Patinsurance.Tp_Code being null or not null, so a record can match only one
                ' half. This half covers records without a TPA, emits a blank Tpa_Name and reaches
                ' Customer through the insurer's Cu_Code.
                strSql = strSql & "Select '' Tpa_Name,Poc_Name , "
                strSql = strSql & "  Ins_Policyno, "
                strSql = strSql & "  Patinsurance.Ins_Slno, "
                strSql = strSql & "  Insurancemaster.Inc_Desc, "
                strSql = strSql & "  Schememast.Scc_Desc, "
                strSql = strSql & "  Schememast.Sc_Code,Patinsurance.In_Code, "
                strSql = strSql & "  Ptc_Copayded_Insslno, "
                strSql = strSql & "  Nvl(Ip_Coperbasedon ,'N')Ip_Coperbasedon, "
                strSql = strSql & "  Nvl(Ip_Copaymentper ,'0')Ip_Copaymentper, "
                strSql = strSql & "  Insurancemaster.Cu_Code "
                strSql = strSql & "From Patinsurance , "
                strSql = strSql & "  Policymaster , "
                strSql = strSql & "  Insurancemaster, "
                strSql = strSql & "  Schememast, "
                strSql = strSql & "  Customer "
                strSql = strSql & "Where Patinsurance.In_Code  =Insurancemaster.In_Code "
                strSql = strSql & "And Patinsurance.Po_Code    = Policymaster.Po_Code "
                strSql = strSql & "And Patinsurance.In_Code    = Policymaster.In_Code "
                strSql = strSql & "And Policymaster.Sc_Code    = Schememast.Sc_Code "
                strSql = strSql & "And Insurancemaster.Cu_Code = Customer.Cu_Code "
                ' The hospital filters here are always applied, unlike the single-hospital shape.
                ' Bind order for this half is serial, hospital, hospital, and the second half
                ' repeats the same three.
                strSql = strSql & "And Patinsurance.Ins_Slno   = ? "
                oledbCmd.Parameters.AddWithValue("pInsSlno1", If(insSlno, ""))
                strSql = strSql & "And Patinsurance.Ptc_Mhcode = ? "
                oledbCmd.Parameters.AddWithValue("pPtcMhcode1", HttpContext.Current.Session("Hocode").ToString.Trim())
                strSql = strSql & "And Policymaster.Mh_Code    = ? "
                oledbCmd.Parameters.AddWithValue("pMhCode1", HttpContext.Current.Session("Hocode").ToString.Trim())
                strSql = strSql & "And Patinsurance.Tp_Code Is Null "
                strSql = strSql & "Union All "
                strSql = strSql & "Select Tpa_Name,Poc_Name , "
                strSql = strSql & "  Ins_Policyno, "
                strSql = strSql & "  Patinsurance.Ins_Slno, "
                strSql = strSql & "  Insurancemaster.Inc_Desc, "
                strSql = strSql & "  Schememast.Scc_Desc, "
                strSql = strSql & "  Schememast.Sc_Code,Patinsurance.In_Code, "
                strSql = strSql & "  Ptc_Copayded_Insslno, "
                strSql = strSql & "  Nvl(Ip_Coperbasedon ,'N')Ip_Coperbasedon, "
                strSql = strSql & "  Nvl(Ip_Copaymentper ,'0')Ip_Copaymentper, "
                strSql = strSql & "  Insurancemaster.Cu_Code "
                strSql = strSql & "From Patinsurance, "
                strSql = strSql & "  Insurancemaster, "
                strSql = strSql & "  Policymaster, "
                strSql = strSql & "  Schememast, "
                strSql = strSql & "  Tpamaster, "
                strSql = strSql & "  Customer "
                strSql = strSql & "Where Patinsurance.In_Code =Insurancemaster.In_Code "
                strSql = strSql & "And Patinsurance.Po_Code   = Policymaster.Po_Code "
                ' The TPA half also requires the policy to carry the same Tp_Code as the patient
                ' record, a condition the non-TPA half does not check.
                strSql = strSql & "And Patinsurance.Tp_Code   = Policymaster.Tp_Code "
                strSql = strSql & "And Patinsurance.Tp_Code   = Tpamaster.Tp_Code "
                strSql = strSql & "And Policymaster.Sc_Code   = Schememast.Sc_Code "
                ' Customer is reached through Tpamaster here, so a TPA with no matching customer
                ' row drops the record. The selected Cu_Code is still the insurer's, as in the
                ' first half.
                strSql = strSql & "And Tpamaster.Cu_Code      = Customer.Cu_Code "
                strSql = strSql & "And Patinsurance.Tp_Code  Is Not Null "
                strSql = strSql & "And Patinsurance.Ins_Slno  = ? "
                oledbCmd.Parameters.AddWithValue("pInsSlno2", If(insSlno, ""))
                strSql = strSql & "And Patinsurance.Ptc_Mhcode = ? "
                oledbCmd.Parameters.AddWithValue("pPtcMhcode2", HttpContext.Current.Session("Hocode").ToString.Trim())
                strSql = strSql & "And Policymaster.Mh_Code   = ? "
                oledbCmd.Parameters.AddWithValue("pMhCode2", HttpContext.Current.Session("Hocode").ToString.Trim())
            End If
            oledbCmd.CommandText = strSql

            ' The reader is disposed before the table is returned. The table keeps the loaded rows
            ' after the connection closes in Finally.
            Using myDr As OleDbDataReader = oledbCmd.ExecuteReader()
                objSchemeDt.Load(myDr)
            End Using
            Return objSchemeDt

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the Ipc_Status rows for one admission number, left for the caller to interpret. An
    ''' unknown number gives an empty table, and an error gives Nothing.
    ''' </summary>
    Public Function CheckDischargeStatus(ByVal ipNo As String) As DataTable
        Dim strSelectSql As String = ""
        Dim objDtCheckDischargeStatus As New DataTable
        Dim appSet As New AppSettings
        Dim oledbCon As New OleDb.OleDbConnection
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim classDb As New ClassDbFunctions
        Try
            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            strSelectSql = "Select Ipc_Status From Ipadmiss Where Ip_No = ?"
            oledbCmd.CommandText = strSelectSql
            oledbCmd.Parameters.AddWithValue("pIpNo", If(ipNo, ""))

            Using myDr As OleDbDataReader = oledbCmd.ExecuteReader()
                objDtCheckDischargeStatus.Load(myDr)
            End Using

            ' The explicit Close runs only on success. Finally disposes the connection on every
            ' path.
            oledbCon.Close()
            Return objDtCheckDischargeStatus


        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            oledbCmd.Dispose()
            oledbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when a BILLMAST row with this serial and hospital has net amount minus
    ''' refund above zero, with nulls counted as 0. For example, net 500 and refund 500 gives 0 and
    ''' False, while net 500 with a null refund gives 500 and True.
    ''' </summary>
    Public Function AmountRemainigInBill(ByVal _BmcSlno As String, ByVal _MhCode As String) As Boolean
        Dim strSelectSql As String = ""
        Dim objTable As New DataTable
        Dim appSet As New AppSettings
        Dim oledbCon As New OleDb.OleDbConnection
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim classDb As New ClassDbFunctions
        Try
            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            strSelectSql = "SELECT BMC_SLNO FROM BILLMAST WHERE (NVL(BMN_NETAMT,0)-NVL(BMN_REFUND,0))>0 AND BMC_SLNO=? AND MH_CODE=? "
            oledbCmd.CommandText = strSelectSql
            oledbCmd.Parameters.AddWithValue("pBmcSlno", If(_BmcSlno, ""))
            oledbCmd.Parameters.AddWithValue("pMhCode", If(_MhCode, ""))
            Using myDr As OleDbDataReader = oledbCmd.ExecuteReader()
                objTable.Load(myDr)
            End Using
            oledbCon.Close()
            If objTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error also yields False, so the caller cannot tell a failed lookup from a bill
            ' with no balance left.
            Return False
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists the machine, OS user, editing user code and name, and web session id for locks on one
    ''' module, screen and key. The inner join with USERS leaves out a lock whose user code has no
    ''' USERS row.
    ''' </summary>
    Public Function GetLockDetails(ByVal TRC_MODULE As String, ByVal TRC_SCREEN As String, ByVal TRC_PKSLNO As String) As DataTable
        Dim objDtGetLockDetails As New DataTable
        Dim strSelectSql As String = ""
        Dim appSet As New AppSettings
        Dim oledbCon As New OleDb.OleDbConnection
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim classDb As New ClassDbFunctions
        Try
            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon

            strSelectSql = " SELECT TRC_MACHINE , TRC_OSUSER , TRC_EDUSCODE,USERS.USC_NAME,TRC_WEBSESSIONID  FROM TRANSBLCKLOG,USERS "
            strSelectSql = strSelectSql + " WHERE  USERS.US_CODE = TRANSBLCKLOG.TRC_EDUSCODE  AND  TRC_MODULE =? AND TRC_SCREEN =? AND TRC_PKSLNO =?   "
            oledbCmd.CommandText = strSelectSql
            oledbCmd.Parameters.AddWithValue("pTrcModule", If(TRC_MODULE, ""))
            oledbCmd.Parameters.AddWithValue("pTrcScreen", If(TRC_SCREEN, ""))
            oledbCmd.Parameters.AddWithValue("pTrcPkslno", If(TRC_PKSLNO, ""))

            Using myDr As OleDbDataReader = oledbCmd.ExecuteReader()
                objDtGetLockDetails.Load(myDr)
            End Using
            oledbCon.Close()
            Return objDtGetLockDetails

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other lookups, this method rethrows after logging, wrapping the original
            ' exception as the inner exception.
            Throw New Exception("Failed to BillingDAL GetLockDetails.", ex)
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts drug-request headers for one patient and visit that are neither cancelled nor linked
    ''' to a bill, limited to the session hospital. Errors return 0, the same value as "nothing
    ''' pending".
    ''' </summary>
    Public Function LoadPendingMedicines(ByVal VisitNo As String, ByVal Patno As String) As Integer
        Dim dtLoadPendingMedicines As New DataTable
        Dim strSql As String = ""
        Dim pendingorderCount As Integer = 0
        Dim appSet As New AppSettings
        Dim oledbCon As New OleDb.OleDbConnection
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim classDb As New ClassDbFunctions
        Try
            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            strSql = strSql & " SELECT COUNT(*) "
            strSql = strSql & " FROM PATDRGREQMST "
            strSql = strSql & " WHERE pt_no     = ? "
            oledbCmd.Parameters.AddWithValue("pPtNo", If(Patno, ""))
            strSql = strSql & " AND VSC_SLNO  =? "
            oledbCmd.Parameters.AddWithValue("pVscSlno", If(VisitNo, ""))
            strSql = strSql & " AND DRC_CANCEL IS NULL "
            strSql = strSql & " AND BMC_SLNO   IS NULL "
            strSql = strSql & " AND DRC_MHCODE  = ?"
            ' Concatenating with "" turns a missing session value into an empty string, so this
            ' method binds "" rather than throwing on a missing hospital code.
            oledbCmd.Parameters.AddWithValue("pDrcMhcode", HttpContext.Current.Session("HOCODE") & "")
            oledbCmd.CommandText = strSql
            ' COUNT(*) always returns a row, so the DBNull test passes. ExecuteScalar runs once
            ' for the test and again for the value, which is narrowed implicitly to Integer.
            If Not IsDBNull(oledbCmd.ExecuteScalar()) Then
                pendingorderCount = oledbCmd.ExecuteScalar()
            End If
            Return pendingorderCount

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the admission's IPC_TAXREQ flag, with a null column read as "Y". No matching
    ''' admission gives Nothing from ExecuteScalar, which "&amp; """ turns into "". A Nothing ipno
    ''' fails at Trim, and the catch returns Nothing, so callers can see "Y" or another flag value,
    ''' "" or Nothing.
    ''' </summary>
    Public Function GetIPTaxRqrdParam(ByVal ipno As String) As String
        Dim appSet As New AppSettings
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim oledbCon As New OleDb.OleDbConnection
        Dim classDb As New ClassDbFunctions
        Dim strSql As String = ""
        Dim returnvalue As String = ""

        Try

            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            strSql = "SELECT NVL(IPC_TAXREQ,'Y') IPC_TAXREQ  from IPADMISS where IP_NO=? "
            oledbCmd.CommandText = strSql
            oledbCmd.Parameters.AddWithValue("pIpNo", ipno.Trim)
            returnvalue = oledbCmd.ExecuteScalar() & ""
            Return returnvalue
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetIPTaxRqrdParam, but for the visit's VSC_TAXREQ: null reads as "Y", an
    ''' unknown visit gives "", and a Nothing argument or a query failure gives Nothing.
    ''' </summary>
    Public Function GetOPTaxRqrdParam(ByVal vscslno As String) As String
        Dim appSet As New AppSettings
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim oledbCon As New OleDb.OleDbConnection
        Dim classDb As New ClassDbFunctions
        Dim strSql As String = ""
        Dim returnvalue As String = ""

        Try

            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            strSql = "SELECT NVL(VSC_TAXREQ,'Y') VSC_TAXREQ  from VISITKEY  where  VISITKEY.VSC_SLNO=? "
            oledbCmd.CommandText = strSql
            oledbCmd.Parameters.AddWithValue("pVscSlno", vscslno.Trim)
            returnvalue = oledbCmd.ExecuteScalar() & ""
            Return returnvalue
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Copies payment data from the billing DTO into the advance DTO and then clears it on the
    ''' billing DTO. After the call, the payment amounts live only in the advance, and a second call
    ''' would copy the cleared values.
    ''' </summary>
    Public Function GetAdvanceDetails(ByRef BillingDTO As BillingDto, ByRef OpadvanceDto As OPAdvanceDto) As Object
        OpadvanceDto.PT_NO = BillingDTO.PatientNo
        OpadvanceDto.CashAmount = Convert.ToDouble(BillingDTO.bmcCah)
        OpadvanceDto.CheqAmount = Convert.ToDouble(BillingDTO.cheque)
        OpadvanceDto.CheqNo = BillingDTO.ChequeNo
        OpadvanceDto.CheqDate = BillingDTO.ChequeDate
        OpadvanceDto.Bank = BillingDTO.bank
        OpadvanceDto.Chqref = BillingDTO.bmcAccountNo
        OpadvanceDto.CardAmount = Convert.ToDouble(BillingDTO.card)
        OpadvanceDto.CardNo = BillingDTO.bmcCardNo
        OpadvanceDto.CardName = BillingDTO.bmcCardName
        OpadvanceDto.AdvReciept = BillingDTO.ccauthcode
        OpadvanceDto.CardExpDate = BillingDTO.cardexpirydate
        ' The total is summed in Decimal and only then stored as Double. For example, cash 100.10,
        ' cheque 50 and card 0 give 150.10.
        Dim TotalAdvance As Decimal = Convert.ToDecimal(BillingDTO.bmcCah) + Convert.ToDecimal(BillingDTO.cheque) + Convert.ToDecimal(BillingDTO.card)
        OpadvanceDto.TotAdvAmount = Convert.ToDouble(TotalAdvance)
        ' The advance is recorded with type "C" and nothing settled yet.
        OpadvanceDto.AdvType = "C"
        OpadvanceDto.FinYear = BillingDTO.FinYr
        OpadvanceDto.AdvDate = BillingDTO.BillDate
        OpadvanceDto.US_CODE = BillingDTO.UserCode
        OpadvanceDto.ARD_SETTLED = 0

        OpadvanceDto.BL_CODE = Nothing
        OpadvanceDto.MH_CODE = HttpContext.Current.Session("HoCode").ToString()
        OpadvanceDto.Sw_Code = BillingDTO.Sw_Code
        OpadvanceDto.Bp_Code = BillingDTO.Bp_Code
        OpadvanceDto.Bkc_Code = BillingDTO.Bkc_Code
        OpadvanceDto.Opc_Banktranstype = BillingDTO.Bmc_Banktranstype
        ' Only a module value of exactly "op" takes the outpatient path. That path uses the outlet
        ' code from the first row of GetLabOutlet and the session "OpCounter" counter, and leaves
        ' OU_CODE unchanged if the view returns no rows.
        If BillingDTO.Bmc_Frommodule = "op" Then
            OpadvanceDto.OPC_OP = "Y"
            OpadvanceDto.OPC_BILL = "N"
            Dim LabOutletDT As New DataTable
            LabOutletDT = GetLabOutlet(HttpContext.Current.Session("HoCode").ToString())
            If LabOutletDT.Rows.Count > 0 Then
                OpadvanceDto.OU_CODE = LabOutletDT.Rows(0)("OPC_OUCODE").ToString()
            End If
            OpadvanceDto.CN_CODE = HttpContext.Current.Session("OpCounter").ToString()
            OpadvanceDto.OPC_BLCNCODE = Nothing
        Else
            ' Any other module is treated as a billing-counter advance, with outlet and counter
            ' both taken from the session.
            OpadvanceDto.OPC_OP = "N"
            OpadvanceDto.OPC_BILL = "Y"
            OpadvanceDto.CN_CODE = Nothing
            OpadvanceDto.OU_CODE = HttpContext.Current.Session("OutletCode").ToString()
            OpadvanceDto.OPC_BLCNCODE = HttpContext.Current.Session("CounterCode").ToString()

        End If
        ' The inpatient and pharmacy flags are always "N" and their counters are Nothing, so the
        ' advance is tagged as either outpatient or billing, never both.
        OpadvanceDto.OPC_IP = "N"
        OpadvanceDto.OPC_PHARM = "N"
        OpadvanceDto.OPC_IPCNCODE = Nothing
        OpadvanceDto.OPC_PHCNCODE = Nothing

        ' Clearing happens only after every copy and the total above, since those steps read these
        ' fields.
        BillingDTO.bmcCah = Nothing
        BillingDTO.cheque = Nothing
        BillingDTO.card = Nothing
        BillingDTO.ChequeNo = Nothing
        BillingDTO.ChequeDate = Nothing
        BillingDTO.bank = Nothing
        BillingDTO.bmcAccountNo = Nothing
        BillingDTO.bmcCardNo = Nothing
        BillingDTO.bmcCardName = Nothing
        BillingDTO.ccauthcode = Nothing
        BillingDTO.cardexpirydate = Nothing
        BillingDTO.Sw_Code = Nothing
        BillingDTO.Bp_Code = Nothing
        BillingDTO.Bkc_Code = Nothing
        BillingDTO.Bmc_Banktranstype = Nothing


    End Function

    ''' <summary>
    ''' Reads the bill outlet, bill counter, outlet code and separate-cash-collection flag for one
    ''' hospital, with a null flag read as "N". An unknown hospital gives an empty table, and an
    ''' error gives Nothing.
    ''' </summary>
    Public Function GetLabOutlet(ByVal mhcode As String) As DataTable

        Dim appSet As New AppSettings
        Dim oledbCon As OleDb.OleDbConnection
        Dim oledbCmd As New OleDb.OleDbCommand
        oledbCon = New OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            oledbCon.ConnectionString = appSet.GetConnectionString
            oledbCon.Open()
            oledbCmd.Connection = oledbCon
            ' Only OPC_OUCODE is read by GetAdvanceDetails, and only from the first row, so any
            ' extra rows for the same hospital are ignored there.
            strQuery = "select opc_billoutlet , OPC_BILLCOUNTER,OPC_OUCODE,nvl(OPC_SEP_CASHCOLLECTION,'N')OPC_SEP_CASHCOLLECTION from VW_OPPARAM where mh_code =?"
            oledbCmd.CommandText = strQuery
            oledbCmd.Parameters.AddWithValue("pMhCode", If(mhcode, ""))
            Using drOutlet As OleDbDataReader = oledbCmd.ExecuteReader
                dt.Load(drOutlet)
            End Using
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            oledbCon.Dispose()
        End Try
    End Function


End Class
