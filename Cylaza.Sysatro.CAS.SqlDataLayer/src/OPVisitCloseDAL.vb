' Reads outpatient visits that are not yet billed, lists the open bills tied to a visit and
' doctor, and closes visits inside one database transaction. Every public method opens its own
' OleDb connection from AppSettings.GetConnectionString, runs its statements, and disposes the
' command and connection in Finally. Errors are not thrown to callers: each is logged through
' AppSettings.SaveTextToFile and turned into Nothing or False. All placeholders are positional "?"
' markers bound by the shared SetParameters helper. GetVisitList and GetDate key their VW_OPPARAM
' lookup on Session("HoCode"), and every Catch reads HttpContext.Current.Request, so calls need a
' live web request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Holds no fields, so instances share no state; each method builds its own AppSettings, command
''' and connection, and calls can run in any order.
''' </summary>
Public Class OPVisitCloseDAL
    ''' <summary>
    ''' OleDb binds parameters by position, not by name, so every parameter is named "?" and values
    ''' must be passed in the order the placeholders appear in CommandText. Clearing first lets one
    ''' command be reused for several statements; calling with no values only clears. Example:
    ''' SetParameters(cmd, a, b) binds a to the first "?" and b to the second.
    ''' </summary>
    Private Shared Sub SetParameters(ByVal command As OleDbCommand, ByVal ParamArray values() As Object)
        command.Parameters.Clear()
        For Each value As Object In values
            ' A Nothing value is sent as an empty string instead of as an unset parameter.
            command.Parameters.AddWithValue("?", If(value, ""))
        Next
    End Sub

    ''' <summary>
    ''' Returns open visits for the caller's filter, or Nothing on any error. _Filter is appended
    ''' straight after a trailing "AND", so it must be a complete SQL predicate with no leading
    ''' connector. The shape of the query depends on the OPN_VISITCLOSEDAYS setting read first, and
    ''' the two shapes return different column sets, so callers must cope with both.
    ''' </summary>
    Public Function GetVisitList(ByVal _Filter As String, Optional ByVal _SubFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim iResult As Object
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' NVL turns a null setting into 0. If no VW_OPPARAM row matches the session's HoCode,
            ' ExecuteScalar returns Nothing instead.
            _sQuery = "Select NVL(VW_OPPARAM.OPN_VISITCLOSEDAYS,0) OPN_VISITCLOSEDAYS From VW_OPPARAM Where VW_OPPARAM.mh_code   = ?"
            _OleDbCommand.CommandText = _sQuery
            SetParameters(_OleDbCommand, HttpContext.Current.Session("HoCode"))
            iResult = _OleDbCommand.ExecuteScalar

            ' Late-bound comparison on an Object. Example: a setting of 3 takes the first query,
            ' while 0 or a missing row takes the second. IsNothing is checked first so a missing
            ' row never reaches the comparison.
            If Not IsNothing(iResult) AndAlso iResult > 0 Then

                ' This query also returns the preparing user code and close-prep date. It keeps
                ' only doctor rows with no reason code and no remarks, or rows flagged
                ' VSC_REOPENED = 'Y'.
                _sQuery = "SELECT VISITKEY.VSC_SLNO, "
                _sQuery = _sQuery & "  Initcap(Patient.PTC_PTNAME) PTC_PTNAME,  SALUTATION.SAC_ALIAS, PATIENT.PTC_PATIENTIMAGENAME PtPhoto, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.VSC_BILLSTATUS, "
                _sQuery = _sQuery & "  VISITKEY.INS_SLNO, "
                _sQuery = _sQuery & "  VISITKEY.SC_CODE, "
                _sQuery = _sQuery & "  visitkey.PT_NO, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.REMARKS, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.CLOSED_US_CODE, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.CLOSED_DATE, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.DO_CODE, "
                _sQuery = _sQuery & "  to_char( TO_DATE(VISITKEY.vsd_date),  'dd/MM/yyyy') visitdate, "
                _sQuery = _sQuery & "  to_char(VISITKEY.vsd_date,'HH24:MI:SS') visittime,"
                _sQuery = _sQuery & "  initcap(doc_name) docname , "
                _sQuery = _sQuery & "  VISIT_DOCTORS.OPC_SLNOCASH , "
                _sQuery = _sQuery & "  VISIT_DOCTORS.OPC_SLNOCEDIT , "
                _sQuery = _sQuery & "  VISIT_DOCTORS.VSC_SLNOUNIQ, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.RS_CODE, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.vsc_prepuscode, "
                _sQuery = _sQuery & "  VISIT_DOCTORS.vsd_closeprepdate "
                _sQuery = _sQuery & "FROM VISITKEY, "
                _sQuery = _sQuery & "  VISIT_DOCTORS, "
                _sQuery = _sQuery & "  patient , "
                _sQuery = _sQuery & "  doctor, "
                _sQuery = _sQuery & "  salutation "
                ' The joins are plain inner joins, so a visit is dropped when its patient, doctor
                ' or salutation row is missing.
                _sQuery = _sQuery & "WHERE VISITKEY.pt_no                      =patient.pt_no "
                _sQuery = _sQuery & "AND doctor.do_code                        = VISIT_DOCTORS.do_code and  SALUTATION.SA_CODE =PATIENT.SA_CODE  "
                _sQuery = _sQuery & "AND VISITKEY.VSC_SLNO                     = VISIT_DOCTORS.VSC_SLNOUNIQ "

                ' _SubFilter is used only when its text contains "visitmast.us_code". Otherwise it
                ' is ignored. When used, it becomes the WHERE clause of a Visitmast subquery, so
                ' it must be a predicate on Visitmast.
                If _SubFilter.Contains("visitmast.us_code") Then
                    _sQuery = _sQuery & "And Visitkey.Vsc_Slno In (Select Vsc_Slnouniq From Visitmast Where " & _SubFilter & ")"
                End If

                ' NVL with 'N' keeps rows whose bill status is null as well as those equal to 'N'.
                _sQuery = _sQuery & "AND NVL(VISIT_DOCTORS.VSC_BILLSTATUS,'N') ='N' "
                _sQuery = _sQuery & "AND (( visit_doctors.rs_code                IS NULL "
                _sQuery = _sQuery & "AND VISIT_DOCTORS.REMARKS                IS NULL ) "
                _sQuery = _sQuery & "OR VISIT_DOCTORS.VSC_REOPENED             = 'Y') AND "
                _sQuery = _sQuery & _Filter
            Else
                ' In this query, visitmast is outer-joined through (+), so visits without a
                ' visitmast row still appear with a null us_code. It has no reason-code or remarks
                ' condition and returns us_code in place of the two prep columns.
                _sQuery = " select   VISITKEY.VSC_SLNO, Initcap(Patient.PTC_PTNAME) PTC_PTNAME,  SALUTATION.SAC_ALIAS, PATIENT.PTC_PATIENTIMAGENAME PtPhoto,          "
                _sQuery = _sQuery & "  VISIT_DOCTORS.VSC_BILLSTATUS,VISITKEY.INS_SLNO,VISITKEY.SC_CODE,"
                _sQuery = _sQuery & "  visitkey.PT_NO, VISIT_DOCTORS.REMARKS,VISIT_DOCTORS.CLOSED_US_CODE, VISIT_DOCTORS.CLOSED_DATE,  "
                _sQuery = _sQuery & "   VISIT_DOCTORS.DO_CODE, to_char( TO_DATE(VISITKEY.vsd_date),  'dd/MM/yyyy') visitdate, to_char(VISITKEY.vsd_date,'HH24:MI:SS') visittime,"
                _sQuery = _sQuery & " initcap(doc_name) docname ,VISIT_DOCTORS.OPC_SLNOCASH ,VISIT_DOCTORS.OPC_SLNOCEDIT ,VISIT_DOCTORS.VSC_SLNOUNIQ,"
                _sQuery = _sQuery & "    VISIT_DOCTORS.RS_CODE, visitmast.us_code"
                _sQuery = _sQuery & "   from VISITKEY, VISIT_DOCTORS, patient, doctor, visitmast,salutation"
                _sQuery = _sQuery & " where VISITKEY.pt_no=patient.pt_no and  SALUTATION.SA_CODE =PATIENT.SA_CODE and "
                _sQuery = _sQuery & "   doctor.do_code =  VISIT_DOCTORS.do_code  and "
                _sQuery = _sQuery & " VISITKEY.VSC_SLNO =  VISIT_DOCTORS.VSC_SLNOUNIQ and "
                _sQuery = _sQuery & " visitkey.vsc_slno = visitmast.vsc_slnouniq(+) and"
                _sQuery = _sQuery & "  nvl(VISIT_DOCTORS.VSC_BILLSTATUS,'N') ='N' and "
                _sQuery = _sQuery & _Filter
            End If


            ' The same command object is reused for the list query.
            _OleDbCommand.CommandText = _sQuery
            ' Called with no values to drop the HoCode parameter left over from the settings
            ' query, because the list query has no placeholders.
            SetParameters(_OleDbCommand)
            ' Load reads every row before the reader is closed, so the table stays usable after
            ' the connection is disposed.
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(_OleDbDataReader)
            End Using
            Return dt
        Catch ex As Exception
            ' The log line joins the type name, method name, exception message and request URL.
            ' The method then returns Nothing, so callers must check for Nothing rather than
            ' catch.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after a Return in Try or Catch as well, so the connection is released
            ' on every path.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns visits that have both a reason code and remarks and are still unbilled, with the
    ''' preparing user and reason text. Returns Nothing on error. The command is new here and the
    ''' query has no placeholders, so no parameters are bound. _Filter is appended after "AND" under
    ''' the same rule as GetVisitList.
    ''' </summary>
    Public Function GetVisitPendingList(ByVal _Filter As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _sQuery = "SELECT VISITKEY.VSC_SLNO, "
            _sQuery = _sQuery & "  Initcap(Patient.PTC_PTNAME) PTC_PTNAME,  SALUTATION.SAC_ALIAS, PATIENT.PTC_PATIENTIMAGENAME PtPhoto, "
            _sQuery = _sQuery & "  VISIT_DOCTORS.VSC_BILLSTATUS, "
            _sQuery = _sQuery & "  VISITKEY.INS_SLNO, "
            _sQuery = _sQuery & "  VISITKEY.SC_CODE, "
            _sQuery = _sQuery & "  visitkey.PT_NO, "
            _sQuery = _sQuery & "  VISIT_DOCTORS.REMARKS, "
            _sQuery = _sQuery & "  VISIT_DOCTORS.CLOSED_US_CODE, "
            _sQuery = _sQuery & "  VISIT_DOCTORS.CLOSED_DATE, "
            _sQuery = _sQuery & "  VISIT_DOCTORS.DO_CODE, "
            ' Unlike GetVisitList, visitdate and visittime come back as date values rather than
            ' formatted text. visitdate is cut to midnight, and visittime keeps the full
            ' timestamp.
            _sQuery = _sQuery & "  TRUNC(VISITKEY.vsd_date) visitdate, "
            _sQuery = _sQuery & "  VISITKEY.vsd_date visittime, "
            _sQuery = _sQuery & "  initcap(doc_name) docname , "
            _sQuery = _sQuery & "  VISIT_DOCTORS.OPC_SLNOCASH , "
            _sQuery = _sQuery & "  VISIT_DOCTORS.OPC_SLNOCEDIT , "
            _sQuery = _sQuery & "  VISIT_DOCTORS.VSC_SLNOUNIQ, "
            _sQuery = _sQuery & "  VISIT_DOCTORS.RS_CODE, "
            _sQuery = _sQuery & "  visitmast.us_code, "
            _sQuery = _sQuery & "  visit_doctors.vsc_authrscode, "
            _sQuery = _sQuery & "  visit_doctors.vsc_authremarks, "
            _sQuery = _sQuery & "  visit_doctors.vsc_prepuscode, "
            ' The scalar subquery must return at most one row per user code, or the whole query
            ' fails.
            _sQuery = _sQuery & "   nvl((select usc_name from users where users.us_code=visit_doctors.vsc_prepuscode),'') prepuser, "
            _sQuery = _sQuery & "  visit_doctors.vsd_closeprepdate, "
            _sQuery = _sQuery & "  users.usc_name,nvl(RSC_DESC,'') REASON "
            _sQuery = _sQuery & "FROM VISITKEY, "
            _sQuery = _sQuery & "  VISIT_DOCTORS, "
            _sQuery = _sQuery & "  patient , "
            _sQuery = _sQuery & "  doctor, "
            _sQuery = _sQuery & "  visitmast, "
            _sQuery = _sQuery & "  users,salutation,CANCELREASON "
            _sQuery = _sQuery & "WHERE VISITKEY.pt_no                      =patient.pt_no "
            _sQuery = _sQuery & "AND doctor.do_code                        = VISIT_DOCTORS.do_code and  SALUTATION.SA_CODE =PATIENT.SA_CODE "
            _sQuery = _sQuery & "AND VISITKEY.VSC_SLNO                     = VISIT_DOCTORS.VSC_SLNOUNIQ "
            _sQuery = _sQuery & "AND visitkey.vsc_slno                     = visitmast.vsc_slnouniq(+) "
            _sQuery = _sQuery & "AND NVL(VISIT_DOCTORS.VSC_BILLSTATUS,'N') ='N' "
            ' With (+) on the users side, a row whose preparing user is missing from users is
            ' kept, with a null usc_name.
            _sQuery = _sQuery & "AND users.us_code (+)                        = VISIT_DOCTORS.vsc_prepuscode "
            ' This is an inner join, so a reason code with no CANCELREASON row drops the visit
            ' from the list.
            _sQuery = _sQuery & "AND visit_doctors.rs_code                      = CANCELREASON.rs_code "
            _sQuery = _sQuery & "AND visit_doctors.rs_code                IS NOT NULL "
            _sQuery = _sQuery & "AND VISIT_DOCTORS.REMARKS                IS NOT NULL AND "
            ' _Filter completes the final "AND" above.
            _sQuery = _sQuery & _Filter

            _OleDbCommand.CommandText = _sQuery
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(_OleDbDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns one row per bill category that has unposted bills for this visit and doctor: OP
    ''' receipts, lab and other bills, pharmacy bills, and surgery. Each branch groups by doctor
    ''' code, so the table holds at most four rows. An empty table means none were found, and
    ''' Nothing means an error.
    ''' </summary>
    Public Function GetOPBills(ByVal vscslno As String, ByVal docode As String, Optional ByVal sFrom As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' When sFrom is "Reg", vscslno is read as a Visitmast.Vsc_Slno and replaced by its
            ' Vsc_Slnouniq before the bill lookups. If no row matches, vscslno becomes Nothing and
            ' is later bound as an empty string.
            If sFrom = "Reg" Then
                _sQuery = "Select Nvl(Vsc_Slnouniq,'') Vsc_Slnouniq From Visitmast Where Vsc_Slno = ?"
                _OleDbCommand.CommandText = _sQuery
                SetParameters(_OleDbCommand, vscslno)
                vscslno = _OleDbCommand.ExecuteScalar
            End If


            ' The receipt branch counts a receipt only if at least one of its detail lines has no
            ' opc_slno, which the IN subquery checks by receipt number for the same visit.
            _sQuery = " select receiptmast.do_code,'OP Bills' from receiptmast where RPC_ENT = 'B' and  receiptmast.RPC_CACR='O'and nvl(receiptmast.RPC_CANCEL,'N') ='N'  "
            _sQuery = _sQuery & "and VSC_SLNO = ?  and receiptmast.RPC_SLNO in (select receiptmast.RPC_SLNO from receiptmast, RECEIPTDETL where  "
            _sQuery = _sQuery & " RECEIPTDETL.opc_slno is null and receiptmast.RPC_SLNO = RECEIPTDETL.RPC_SLNO and VSC_SLNO = ?) and RECEIPTmast.do_code = ? group by receiptmast.do_code "
            _sQuery = _sQuery & "union all "
            _sQuery = _sQuery & "select do_code,'Lab/Radiology/Others Bills' from billmast,billdetl where billmast.bmc_slno = billdetl.bmc_slno and billmast.BMC_CACR='O' and opc_slno is null "
            _sQuery = _sQuery & " and nvl(billmast.BMC_CANCEL,'N')='N' and billmast.do_code = ? and VSC_SLNO = ?  group by billmast.do_code "
            _sQuery = _sQuery & "union all "
            _sQuery = _sQuery & "select do_code,'Pharmacy Bills' from pbillmast,pbilldetl where pbillmast.bmc_slno = pbilldetl.bmc_slno and pbillmast.BMC_CACR='O' and opc_slno is null  "
            _sQuery = _sQuery & "and nvl(pbillmast.BMC_CANCEL,'N')='N' and pbillmast.do_code = ? and VSC_SLNO = ?  group by pbillmast.do_code "
            _sQuery = _sQuery & "union all "
            _sQuery = _sQuery & "select src_chdocode,'Surgery Bills' from patsurgery where nvl(SRC_CANCEL,'N')='N'  and CHIEF_OPSLNO is null and patsurgery.src_chdocode = ? and VSC_SLNO = ? "
            _sQuery = _sQuery & "group by src_chdocode  "
            _OleDbCommand.CommandText = _sQuery
            ' Nine values must follow the placeholder order exactly: the receipt branch takes
            ' visit, visit (subquery), doctor. Each of the other three branches takes doctor, then
            ' visit. Reordering a branch's conditions means reordering this list.
            SetParameters(_OleDbCommand, vscslno, vscslno, docode, docode, vscslno, docode, vscslno, docode, vscslno)

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(_OleDbDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists each open outpatient bill for a patient and visit across receipts, lab and other
    ''' bills, pharmacy bills, and three surgery charge sources. Returns Nothing on error. Column
    ''' names come from the first SELECT, since UNION ALL names later branches' columns by position.
    ''' Every branch must keep the same column count and order: type, serial, date, number, insured
    ''' flag, PT_NO twice, name, NETAMT, user code, counter or outlet, user name.
    ''' </summary>
    Public Function GetBillDetails(ByVal vscslno As String, ByVal ptno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' decode on nvl(ins_slno,'0') gives 'No' when ins_slno is null or '0' and 'Yes'
            ' otherwise. ltrim with 0 strips leading zeros, so '000123' becomes '123' in the
            ' second PT_NO column.
            _sQuery = " SELECT 'OP Billing' type,RECEIPTMAST.rpc_slno, RECEIPTMAST.RPD_DATE, RECEIPTMAST.RP_NO,decode(nvl(receiptmast.ins_slno,'0'),'0','No','Yes')insured,RECEIPTMAST.PT_NO, "
            _sQuery = _sQuery & "TO_CHAR(ltrim(RECEIPTMAST.PT_NO,0)) PT_NO ,  decode(nvl(receiptmast.PT_no,''),'',receiptmast.ptc_name,PATIENT.PTC_PTNAME)pt_ptname, "
            ' The refund is a header value repeated on every detail row, so max takes it once.
            ' Example: detail amounts 100 and 50 with a refund of 30 give 150 - 30 = 120.
            _sQuery = _sQuery & " sum(receiptdetl.RPN_NETAMT) - max(nvl(RECEIPTMAST.RPN_REFUNDOP,0)) NETAMT,RECEIPTMAST.us_code,  "
            _sQuery = _sQuery & "MAX('OP') COUNTER ,USERS.USC_NAME "
            _sQuery = _sQuery & "  FROM  RECEIPTMAST,patient,receiptdetl,users "
            _sQuery = _sQuery & "  WHERE receiptmast.RPC_SLNO  = receiptdetl.RPC_SLNO and  ( RECEIPTMAST.RPC_CANCEL IS NULL) AND ( PATIENT.PT_no = receiptmast.pt_no) and USERS.US_CODE =RECEIPTMAST.us_code and "
            ' A receipt whose header net amount is fully refunded is skipped before grouping.
            _sQuery = _sQuery & " ( RECEIPTMAST.RPC_CACR='O')      AND ( RECEIPTMAST.RPN_NETAMT - nvl(RECEIPTMAST.RPN_REFUNDOP,0) ) > 0 and nvl(RPC_TRANSFER,'N')='N' and "
            _sQuery = _sQuery & "  RECEIPTDETL.OPC_SLNO IS NULL AND RECEIPTMAST.rpc_ent = 'B' AND RECEIPTMAST.PT_NO = ?  AND RECEIPTMAST.VSC_SLNO = ? "
            _sQuery = _sQuery & "group by RECEIPTMAST.rpc_slno,RECEIPTMAST.RPD_DATE,RECEIPTMAST.RP_NO,receiptmast.ins_slno,RECEIPTMAST.PT_NO ,receiptmast.ptc_name , "
            _sQuery = _sQuery & "PATIENT.PTC_PTNAME,RECEIPTMAST.us_code,USERS.USC_NAME   "
            _sQuery = _sQuery & "union all "
            _sQuery = _sQuery & "SELECT 'Lab,Radiology and Others' type, billmast.BMC_SLNO, billmast.BMD_DATE, billmast.BM_NO,  decode(nvl(billmast.ins_slno,'0'),'0','No','Yes'),billmast.PT_NO, TO_CHAR(ltrim(billmast.PT_NO,0)) PT_NO ,    "
            _sQuery = _sQuery & " decode(nvl(billmast.PT_no,''),'',billmast.ptc_name,PATIENT.PTC_PTNAME)pt_ptname,sum(billdetl.BMN_NETAMT - nvl(billdetl.BDN_REFUNDOP,0)) NETAMT,billmast.us_code,         "
            _sQuery = _sQuery & " MAX(BILLCOUNTER.BCC_DESC) ,USERS.USC_NAME   "
            _sQuery = _sQuery & "FROM  billmast,patient,billdetl , BILLCOUNTER,users "
            _sQuery = _sQuery & " WHERE billmast.BMC_SLNO  = billdetl.BMC_SLNO and billmast.OU_CODE  =  BILLCOUNTER.OU_CODE and  ( billmast.BMC_CANCEL IS NULL) AND ( PATIENT.PT_no = billmast.pt_no) and USERS.US_CODE =billmast.us_code and "
            _sQuery = _sQuery & " ( billmast.BMC_CACR='O')      AND ( billdetl.BMN_NETAMT - nvl(billdetl.BDN_REFUNDOP,0) ) > 0 AND  nvl(BMC_TRANSFER,'N')='N' and  billdetl.OPC_SLNO IS NULL      "
            _sQuery = _sQuery & " AND billmast.PT_NO = ? AND billmast.VSC_SLNO = ?  "
            _sQuery = _sQuery & "group by billmast.BMC_SLNO,billmast.BMD_DATE,billmast.BM_NO,billmast.ins_slno,billmast.PT_NO ,billmast.ptc_name,PATIENT.PTC_PTNAME,billmast.us_code     ,USERS.USC_NAME  "
            _sQuery = _sQuery & "union all "
            _sQuery = _sQuery & "SELECT  'Pharmacy' type,pbillmast.bmc_slno,pbillmast.BMD_DATE, pbillmast.BM_NO,  decode(nvl(pbillmast.ins_slno,'0'),'0','No','Yes'),pbillmast.PT_NO, TO_CHAR(ltrim(pbillmast.PT_NO,0)) PT_NO ,    "
            ' The pharmacy total is the sum of line amounts minus the header return amount, taken
            ' once through max, as in the receipt branch.
            _sQuery = _sQuery & "decode(nvl(pbillmast.PT_no,''),'',pbillmast.hoc_ptname,PATIENT.PTC_PTNAME)pt_ptname,sum(pbilldetl.BDN_AMOUNT) - max(nvl(pbillmast.BMN_MRETAMTOP,0)) NETAMT,pbillmast.us_code,             "
            _sQuery = _sQuery & "MAX(PHARMACY.PHC_NAME),USERS.USC_NAME "
            _sQuery = _sQuery & "FROM  pbillmast,patient,pbilldetl, PHARMACY ,users"
            _sQuery = _sQuery & " WHERE pbillmast.BMC_SLNO  = pbilldetl.BMC_SLNO and  pbillmast.OU_CODE  =  PHARMACY.OU_CODE and ( pbillmast.BMC_CANCEL <> 'Y') and USERS.US_CODE =pbillmast.us_code and "
            _sQuery = _sQuery & " ( PATIENT.PT_no = pbillmast.pt_no) AND ( pbillmast.BMC_CACR='O')      AND ( pbillmast.BMN_NETAMT - nvl(pbillmast.BMN_MRETAMTOP,0) ) > 0 AND  "
            _sQuery = _sQuery & " nvl(BMC_TRANSFER,'N') ='N' and  pbilldetl.OPC_SLNO IS NULL  AND pbillmast.PT_NO = ?  AND pbillmast.VSC_SLNO = ?  "
            _sQuery = _sQuery & "group by pbillmast.bmc_slno,pbillmast.BMD_DATE,pbillmast.BM_NO,pbillmast.ins_slno,pbillmast.PT_NO ,pbillmast.hoc_ptname,PATIENT.PTC_PTNAME,pbillmast.us_code,USERS.USC_NAME                 "
            _sQuery = _sQuery & "union all "
            ' Chief surgeon charges are not grouped, so each surgery row is one result row. With
            ' CHIEF_OPSLNO required to be null, the decode yields SRN_CHIEF, and only positive
            ' amounts pass. The bill number is an empty literal.
            _sQuery = _sQuery & "select 'Operation Theatre - '||initcap(surmast.SRC_DESC) type,patsurgery.SR_SLNO,patsurgery.srd_date,'', decode(nvl(patsurgery.ins_slno,'0'),'0','No','Yes'), patsurgery.PT_NO,     "
            _sQuery = _sQuery & " TO_CHAR(ltrim(patsurgery.PT_NO,0)) PT_NO ,PATIENT.PTC_PTNAME pt_ptname,  decode(nvl(CHIEF_OPSLNO,0),0,SRN_CHIEF,0) NETAMT, patsurgery.us_code,  "
            _sQuery = _sQuery & " OUTLET.OUC_DESC,USERS.USC_NAME   "
            _sQuery = _sQuery & "from patsurgery,PATIENT,SURMAST ,OUTLET,users "
            _sQuery = _sQuery & "where ( patsurgery.SRC_CANCEL IS NULL) AND ( PATIENT.PT_no = patsurgery.PT_NO) AND  ( PATSURGERY.OU_CODE = OUTLET.OU_CODE) AND (patsurgery.SRC_TYPE='O') and USERS.US_CODE =patsurgery.us_code "
            _sQuery = _sQuery & " AND decode(nvl(CHIEF_OPSLNO,0),0,SRN_CHIEF,0) > 0 and (CHIEF_OPSLNO is null )and patsurgery.sr_code = SURMAST.sr_code and "
            _sQuery = _sQuery & " patsurgery.PT_NO = ? AND patsurgery.VSC_SLNO = ?  "
            _sQuery = _sQuery & "union all "
            ' Other surgery charges from PATSUROTHER are summed per surgery and charge date,
            ' counting only lines that are not cancelled, have a positive amount and no opc_slno.
            _sQuery = _sQuery & "select 'Operation Theatre - '||initcap(surmast.SRC_DESC) type,  patsurgery.SR_SLNO, PATSUROTHER.SRD_DATE,   '',  decode(nvl(patsurgery.ins_slno,'0'),'0','No','Yes'),patsurgery.PT_NO,  "
            _sQuery = _sQuery & "TO_CHAR(ltrim(patsurgery.PT_NO,0)) PT_NO ,   PATIENT.PTC_PTNAME pt_ptname, sum(PATSUROTHER.PDN_AMOUNT)NETAMT,patsurgery.us_code,       "
            _sQuery = _sQuery & "MAX(OUTLET.OUC_DESC),USERS.USC_NAME       "
            _sQuery = _sQuery & "FROM patsurother,patsurgery,PATIENT,SURMAST     ,OUTLET,users    "
            _sQuery = _sQuery & "where  patsurother.sr_slno = patsurgery.sr_slno and ( patsurother.SRC_CANCEL IS NULL) AND  ( PATIENT.PT_no = patsurgery.PT_NO) and USERS.US_CODE =patsurgery.us_code and   "
            _sQuery = _sQuery & " ( PATSURGERY.OU_CODE = OUTLET.OU_CODE) AND ( patsurgery.SRC_TYPE='O') AND (PATSUROTHER.PDN_AMOUNT) > 0 and       "
            _sQuery = _sQuery & " patsurother.OPC_SLNO is null and patsurgery.sr_code = SURMAST.sr_code  and      patsurgery.PT_NO = ? "
            _sQuery = _sQuery & " AND patsurgery.VSC_SLNO = ? "
            _sQuery = _sQuery & "group by surmast.SRC_DESC,patsurgery.SR_SLNO,PATSUROTHER.SRD_DATE,patsurgery.ins_slno,patsurgery.PT_NO,PATIENT.PTC_PTNAME,patsurgery.us_code,USERS.USC_NAME "
            _sQuery = _sQuery & "union all "
            ' Surgery detail lines are summed as amount minus discount per surgery and date. Only
            ' lines with a positive net and no opc_slno are counted.
            _sQuery = _sQuery & "select 'Operation Theatre - '||initcap(surmast.SRC_DESC) type,patsurgery.SR_SLNO,  PATSURDETL.SRD_DATE,  '',decode(nvl(patsurgery.ins_slno,'0'),'0','No','Yes'), patsurgery.PT_NO,     "
            _sQuery = _sQuery & "TO_CHAR(ltrim(patsurgery.PT_NO,0)) PT_NO , PATIENT.PTC_PTNAME pt_ptname, sum(PATSURDETL.SRN_AMOUNT - patsurdetl.srn_discount) NETAMT,patsurgery.us_code,       "
            _sQuery = _sQuery & "MAX(OUTLET.OUC_DESC),USERS.USC_NAME   "
            _sQuery = _sQuery & "FROM PATSURDETL,patsurgery,PATIENT,SURMAST      ,OUTLET,users       "
            _sQuery = _sQuery & "where  PATSURDETL.sr_slno = patsurgery.sr_slno and ( PATSURDETL.SRC_CANCEL IS NULL) AND ( PATIENT.PT_no = patsurgery.PT_NO) and USERS.US_CODE =patsurgery.us_code and   "
            _sQuery = _sQuery & " ( PATSURGERY.OU_CODE = OUTLET.OU_CODE) AND ( patsurgery.SRC_TYPE='O') AND  (PATSURDETL.SRN_AMOUNT - patsurdetl.srn_discount) > 0 and      "
            _sQuery = _sQuery & " PATSURDETL.OPC_SLNO is null and patsurgery.sr_code = SURMAST.sr_code and patsurgery.PT_NO = ? AND patsurgery.VSC_SLNO = ? "
            _sQuery = _sQuery & "group by surmast.SRC_DESC,patsurgery.SR_SLNO,PATSURDETL.SRD_DATE,patsurgery.ins_slno,patsurgery.PT_NO,PATIENT.PTC_PTNAME,patsurgery.us_code,USERS.USC_NAME"
            _OleDbCommand.CommandText = _sQuery
            ' Every one of the six branches tests PT_NO before VSC_SLNO, so the twelve values
            ' alternate patient and visit.
            SetParameters(_OleDbCommand, ptno, vscslno, ptno, vscslno, ptno, vscslno, ptno, vscslno, ptno, vscslno, ptno, vscslno)

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(_OleDbDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the VISITDETL.VSC_SLNO of a fee-bearing, uncancelled detail row under the visit
    ''' master with the given unique number. If no row matches, the result is Nothing, and it is
    ''' also Nothing on error. DISTINCT collapses repeats, but when several distinct numbers exist,
    ''' ExecuteScalar takes only the first row and the query sets no order.
    ''' </summary>
    Public Function GetVisitDetails(ByVal VSCSLNOUNIQ As String) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim sResult As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _sQuery = " SELECT distinct VISITDETL.VSC_SLNO"
            _sQuery = _sQuery & " FROM VISITMAST,VISITDETL "
            _sQuery = _sQuery & "WHERE  VISITDETL.VSC_SLNO =VISITMAST.VSC_SLNO AND VISITDETL.VSC_FEES ='Y' AND "
            _sQuery = _sQuery & "VISITDETL.VSC_CANCEL IS NULL AND VISITMAST.VSC_SLNOUNIQ = ? "
            _OleDbCommand.CommandText = _sQuery
            SetParameters(_OleDbCommand, VSCSLNOUNIQ)
            ' ExecuteScalar returns an Object, which is converted to String on assignment.
            sResult = _OleDbCommand.ExecuteScalar
            Return sResult
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns uncancelled receipt detail lines for a visit that have no opc_slno, skipping entries
    ''' with RPC_ENT 'B', which GetOPBills covers. Returns Nothing on error. The RPC_SLNO, RPC_CNT
    ''' and RPC_CODE columns form the same three-part key the save methods use to cancel a receipt
    ''' line.
    ''' </summary>
    Public Function GetRecieptDetails(ByVal VSCSLNO As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _sQuery = " select receiptdetl.RPC_SLNO, receiptdetl.RPC_CNT, receiptdetl.RPC_CODE ,receiptmast.vsc_slno, "
            _sQuery = _sQuery & "receiptmast.pt_no, receiptdetl.rpc_cancel, receiptdetl.do_code from receiptmast,receiptdetl  "
            _sQuery = _sQuery & "where RPC_ENT <> 'B' and   nvl(receiptmast.RPC_CANCEL,'N') ='N' and "
            _sQuery = _sQuery & "receiptmast.rpc_slno = receiptdetl.rpc_slno and nvl(RECEIPTDETL.rpc_cancel,'N')='N' AND "
            _sQuery = _sQuery & "receiptdetl.RPC_CACR='O' and RECEIPTDETL.opc_slno is null and RECEIPTMAST.VSC_SLNO = ? "

            _OleDbCommand.CommandText = _sQuery
            SetParameters(_OleDbCommand, VSCSLNO)
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(_OleDbDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Closes each visit-doctor entry in the list within one transaction. The method returns True
    ''' only if every statement for every entry succeeds; any exception rolls all of them back and
    ''' returns False. An empty list commits nothing and returns True. The cascade of follow-up
    ''' updates runs only when the first update matches exactly one row, but the APPLOG row is
    ''' inserted for every entry either way.
    ''' </summary>
    Public Function SaveVisitCloseEntry(ByVal VisitList As List(Of OPVisitCloseDto), Optional ByVal mode As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction
        Dim iResult As Integer = 0
        Dim _sQuery As String = ""
        Dim sVSCSLNO As String
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' OleDb requires each command on a connection with a pending transaction to carry that
            ' transaction, or execution throws. Setting it once covers every statement, since the
            ' same command is reused.
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            For Each objtran As OPVisitCloseDto In VisitList
                With objtran
                    ' CLOSEDDATE must be text matching the day-month-year, 12-hour time and AM/PM
                    ' pattern given to to_date. The same user and date fill both the prep columns
                    ' and the closed columns.
                    _sQuery = " UPDATE ""VISIT_DOCTORS"" SET ""VSC_BILLSTATUS"" = ?, ""REMARKS"" = ?,""VSC_PREPUSCODE"" = ?, ""VSD_CLOSEPREPDATE"" = to_date(?,'dd-MM-yyyy hh12:mi:ss AM'),  "
                    _sQuery = _sQuery & """CLOSED_US_CODE"" = ?, ""CLOSED_DATE"" = to_date(?,'dd-MM-yyyy hh12:mi:ss AM'), ""OPC_SLNOCASH"" = '0000000000', "
                    _sQuery = _sQuery & " ""OPC_SLNOCEDIT"" = '0000000000',""RS_CODE""=? WHERE ""DO_CODE"" = ? AND ""VSC_SLNOUNIQ"" = ?  "
                    _OleDbCommand.CommandText = _sQuery
                    ' Nine values in placeholder order. CLOSEDUSCODE and CLOSEDDATE appear twice
                    ' because the statement sets both the prep and closed user and date.
                    SetParameters(_OleDbCommand, .BillStatus, .REMARKS, .CLOSEDUSCODE, .CLOSEDDATE, .CLOSEDUSCODE, .CLOSEDDATE, .REASON, .DOCODE, .VSCSLNOUNIQ)
                    iResult = _OleDbCommand.ExecuteNonQuery
                    ' Exactly one VISIT_DOCTORS row must match the doctor and unique visit number.
                    ' With 0 or more than 1 match, the visit, detail and receipt updates are
                    ' skipped.
                    If iResult = 1 Then
                        ' VISITKEY.VSC_SLNO holds the same value as VISIT_DOCTORS.VSC_SLNOUNIQ,
                        ' the join the list queries use.
                        _sQuery = "UPDATE VISITKEY SET VSD_BILLGENERATED = 'Y' WHERE VSC_SLNO = ? "
                        _OleDbCommand.CommandText = _sQuery
                        SetParameters(_OleDbCommand, .VSCSLNOUNIQ)
                        _OleDbCommand.ExecuteNonQuery()

                        ' Looks up the VISITDETL serial for this doctor among visit masters
                        ' sharing the unique number. ExecuteScalar takes the first match. With no
                        ' match, sVSCSLNO is Nothing and is bound as an empty string below.
                        _sQuery = "Select Vsc_Slno From Visitdetl Where Do_Code = ? And Vsc_Slno In (Select Vsc_Slno From Visitmast Where Vsc_Slnouniq = ?)"
                        _OleDbCommand.CommandText = _sQuery
                        SetParameters(_OleDbCommand, .DOCODE, .VSCSLNOUNIQ)
                        sVSCSLNO = _OleDbCommand.ExecuteScalar

                        ' Setting VSC_FEES to 'N' takes this detail row out of what
                        ' GetVisitDetails looks for, since that query requires 'Y'.
                        _sQuery = " UPDATE ""VISITDETL"" SET ""VSC_FEES"" = 'N',vsc_status='O',vsc_reopenstatus='C' WHERE ""VSC_SLNO"" = ? AND ""DO_CODE"" = ?  "
                        _OleDbCommand.CommandText = _sQuery
                        SetParameters(_OleDbCommand, sVSCSLNO, .DOCODE)
                        _OleDbCommand.ExecuteNonQuery()

                        ' In VB a Nothing string compares equal to "", so a missing key part
                        ' counts as blank. All three parts must be non-blank before the receipt is
                        ' cancelled. And evaluates every operand, unlike AndAlso.
                        If .RPCSLNO <> "" And .RPCCNT <> "" And .RPCCODE <> "" Then
                            ' The whole receipt header is marked cancelled first, then only the
                            ' detail line identified by all three key parts.
                            _sQuery = "UPDATE RECEIPTMAST SET RPC_CANCEL = 'C' WHERE RPC_SLNO = ? "
                            _OleDbCommand.CommandText = _sQuery
                            SetParameters(_OleDbCommand, .RPCSLNO)
                            _OleDbCommand.ExecuteNonQuery()

                            _sQuery = "UPDATE RECEIPTDETL SET RPC_CANCEL = 'C' WHERE RPC_SLNO = ? AND RPC_CNT = ? AND RPC_CODE = ? "
                            _OleDbCommand.CommandText = _sQuery
                            SetParameters(_OleDbCommand, .RPCSLNO, .RPCCNT, .RPCCODE)
                            _OleDbCommand.ExecuteNonQuery()
                        End If

                    End If
                    ' The audit row stores fixed action texts, with SYSDATE as the log time. The
                    ' eight values fill, in order: document number, document date, patient number,
                    ' US_CODE, CREATED_US_CODE, mh code, reason and machine. CREATED_US_CODE
                    ' receives the doctor code.
                    _sQuery = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    _sQuery = _sQuery & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                    _sQuery = _sQuery & ", apc_mhcode,Apc_Reason,APC_MODULEFROM,APC_MACHINE ) VALUES ( 'OP' , SYSDATE ,  "
                    _sQuery = _sQuery & "? ," &
                                        "to_date( ?,'dd/mm/yyyy hh:mi:ss AM'), 'CLOSE VISIT ENTRY' , 'ENTRY OPEN' , 'C' , 'CLOSED' ,  " &
                    "? , ? ,  ? , ?,? ,'VISIT CLOSING',? )  "
                    _OleDbCommand.CommandText = _sQuery
                    SetParameters(_OleDbCommand, .VSCSLNOUNIQ, .CLOSEDDATE, .PAT_id, .CLOSEDUSCODE, .DOCODE, .MHCODE, .REASON, .IP)
                    _OleDbCommand.ExecuteNonQuery()
                End With
            Next

            ' Commit comes only after every entry has been written, so a failure on a later entry
            ' also undoes the earlier ones.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' If the connection failed to open, no transaction exists yet, so only the log entry
            ' is written.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same transaction and cascade as SaveVisitCloseEntry, with three differences.
    ''' REMARKS and REASON are written to VSC_AUTHREMARKS and VSC_AUTHRSCODE, and REMARKS, RS_CODE
    ''' and the prep columns are left as they are. Whether a row then leaves GetVisitPendingList
    ''' depends on the BillStatus written, since that list keeps only null or 'N'. The detail row
    ''' gets a different status.
    ''' </summary>
    Public Function SaveVisitCloseEntryfromPendingList(ByVal VisitList As List(Of OPVisitCloseDto), Optional ByVal mode As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction
        Dim iResult As Integer = 0
        Dim _sQuery As String = ""
        Dim sVSCSLNO As String
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            For Each objtran As OPVisitCloseDto In VisitList
                With objtran
                    _sQuery = " UPDATE ""VISIT_DOCTORS"" SET ""VSC_BILLSTATUS"" = ?, ""VSC_AUTHREMARKS"" = ?,  "
                    _sQuery = _sQuery & """CLOSED_US_CODE"" = ?, ""CLOSED_DATE"" = to_date(?,'dd-MM-yyyy hh12:mi:ss AM'), ""OPC_SLNOCASH"" = '0000000000', "
                    _sQuery = _sQuery & " ""OPC_SLNOCEDIT"" = '0000000000',""VSC_AUTHRSCODE""=? WHERE ""DO_CODE"" = ? AND ""VSC_SLNOUNIQ"" = ?  "
                    _OleDbCommand.CommandText = _sQuery
                    ' Seven values in placeholder order. Unlike the other save, the user and date
                    ' are bound once, for the closed columns only.
                    SetParameters(_OleDbCommand, .BillStatus, .REMARKS, .CLOSEDUSCODE, .CLOSEDDATE, .REASON, .DOCODE, .VSCSLNOUNIQ)
                    iResult = _OleDbCommand.ExecuteNonQuery
                    If iResult = 1 Then
                        _sQuery = "UPDATE VISITKEY SET VSD_BILLGENERATED = 'Y' WHERE VSC_SLNO = ? "
                        _OleDbCommand.CommandText = _sQuery
                        SetParameters(_OleDbCommand, .VSCSLNOUNIQ)
                        _OleDbCommand.ExecuteNonQuery()

                        _sQuery = "Select Vsc_Slno From Visitdetl Where Do_Code = ? And Vsc_Slno In (Select Vsc_Slno From Visitmast Where Vsc_Slnouniq = ?)"
                        _OleDbCommand.CommandText = _sQuery
                        SetParameters(_OleDbCommand, .DOCODE, .VSCSLNOUNIQ)
                        sVSCSLNO = _OleDbCommand.ExecuteScalar

                        ' VSC_STATUS is set to 'Q' here, and vsc_reopenstatus is not changed.
                        _sQuery = " UPDATE ""VISITDETL"" SET ""VSC_FEES"" = 'N',""VSC_STATUS"" = 'Q'  WHERE ""VSC_SLNO"" = ? AND ""DO_CODE"" = ?  "
                        _OleDbCommand.CommandText = _sQuery
                        SetParameters(_OleDbCommand, sVSCSLNO, .DOCODE)
                        _OleDbCommand.ExecuteNonQuery()

                        If .RPCSLNO <> "" And .RPCCNT <> "" And .RPCCODE <> "" Then
                            _sQuery = "UPDATE RECEIPTMAST SET RPC_CANCEL = 'C' WHERE RPC_SLNO = ? "
                            _OleDbCommand.CommandText = _sQuery
                            SetParameters(_OleDbCommand, .RPCSLNO)
                            _OleDbCommand.ExecuteNonQuery()

                            _sQuery = "UPDATE RECEIPTDETL SET RPC_CANCEL = 'C' WHERE RPC_SLNO = ? AND RPC_CNT = ? AND RPC_CODE = ? "
                            _OleDbCommand.CommandText = _sQuery
                            SetParameters(_OleDbCommand, .RPCSLNO, .RPCCNT, .RPCCODE)
                            _OleDbCommand.ExecuteNonQuery()
                        End If

                    End If

                    _sQuery = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    _sQuery = _sQuery & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                    _sQuery = _sQuery & ", apc_mhcode,Apc_Reason,APC_MODULEFROM,APC_MACHINE ) VALUES ( 'OP' , SYSDATE ,  "
                    _sQuery = _sQuery & "? ," &
                                        "to_date( ?,'dd/mm/yyyy hh:mi:ss AM'), 'CLOSE VISIT ENTRY' , 'ENTRY OPEN' , 'C' , 'CLOSED' ,  " &
                    "? , ? ,  ? , ?,? ,'VISIT CLOSING',? )  "
                    _OleDbCommand.CommandText = _sQuery
                    SetParameters(_OleDbCommand, .VSCSLNOUNIQ, .CLOSEDDATE, .PAT_id, .CLOSEDUSCODE, .DOCODE, .MHCODE, .REASON, .IP)
                    _OleDbCommand.ExecuteNonQuery()
                End With
            Next

            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns VW_OPPARAM.opd_wdate for the session's HoCode as dd/mm/yyyy text. Returns Nothing if
    ''' no row matches or on error.
    ''' </summary>
    Public Function GetDate() As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _sQuery As String = ""
        Dim sResult As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _sQuery = " select TO_CHAR(opd_wdate, 'dd/mm/YYYY') from VW_OPPARAM where MH_CODE=?"
            _OleDbCommand.CommandText = _sQuery
            SetParameters(_OleDbCommand, HttpContext.Current.Session("HoCode"))
            ' A null opd_wdate arrives as DBNull, whose conversion to String throws, so that case
            ' ends in the Catch and also returns Nothing.
            sResult = _OleDbCommand.ExecuteScalar
            Return sResult
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
End Class
