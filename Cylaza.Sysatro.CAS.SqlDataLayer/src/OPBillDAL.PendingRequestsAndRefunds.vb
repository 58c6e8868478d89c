' Reads outpatient billing data from Oracle: pending procedure and surgery requests, copay
' percentages, rounding settings, a bill's split by payment mode and approved refund requests. It
' also cancels refund requests. Each public method opens its own OLE DB connection, builds SQL
' with positional ? markers, loads the result into a DataTable and disposes the command and
' connection in Finally. Three private helpers turn a caller's list text into one bound parameter
' per value, so parameters must be added in the order their markers appear in the SQL text. On
' error each reader logs through AppSettings.SaveTextToFile, which reads the current HTTP request,
' and returns Nothing, while UpdateBillRefund rolls back and returns False.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OPBillDAL

#Region "Copay"

    ''' <summary>
    ''' Lists procedure request lines for an outpatient (IP_NO is null) that still have quantity
    ''' outstanding. It runs two queries on one command: first the counter's outlet setting, then
    ''' the request list shaped by that setting, sFrom, doctorList and prSlNo. It needs a web
    ''' request whose session holds HoCode.
    ''' </summary>
    Public Function GetPendingRequestDetails(ByVal pt_no As String, ByVal vstDt As DateTime, ByVal oucode As String, ByVal doctorList As String, Optional ByVal prSlNo As String = "", Optional ByVal sFrom As String = "") As DataTable

        Dim dasettings As New AppSettings()

        Dim dt As New DataTable()
        Dim sqlCmd As New OleDb.OleDbCommand()
        Dim sqlConn As New OleDb.OleDbConnection()
        Dim dt1 As DataTable
        Dim cnt As String = ""

        Dim db As New ClassDbFunctions
        ' 31/07/2013 ivt 1134  Pendingbilllist
        Dim sItemsAccCounter As String
        sItemsAccCounter = "N"
        Try
            sqlConn.ConnectionString = dasettings.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            ' When the counter's outletwise_items is null, nvl makes it 'Y', so requests are then
            ' limited to this outlet.
            cnt = "  select nvl(outletwise_items,'Y')"
            cnt = cnt & " from billcounter"
            cnt = cnt & " where ou_code = ?"
            sqlCmd.Parameters.AddWithValue("oucode", If(oucode, ""))
            sqlCmd.CommandText = cnt
            ' If no billcounter row matches, ExecuteScalar returns Nothing, the comparison with
            ' "Y" below fails and no outlet filter is added.
            sItemsAccCounter = sqlCmd.ExecuteScalar
            ' The scalar query's parameter must be removed before the next query is built, or it
            ' would bind to that query's first marker.
            sqlCmd.Parameters.Clear()

            cnt = " select PATPROCDREQDET.PR_SLNO,PATPROCDREQMST.IP_NO,"
            cnt = cnt & " PATPROCDREQMST.PRD_DATE, PATPROCDREQMST.OU_CODE,"
            cnt = cnt & " PATPROCDREQMST.DO_CODE,PATPROCDREQMST.PRC_CANCEL,"
            cnt = cnt & " PATPROCDREQMST.LB_CODE,PATPROCDREQMST.PT_NO,"
            cnt = cnt & " PATPROCDREQDET.PD_CODE,PATPROCDREQDET.PRN_QTY,"
            cnt = cnt & " PATPROCDREQDET.PAC_MARK,PATPROCDREQDET.PP_CODE,"
            cnt = cnt & " PATPROCDREQDET.BMC_SLNO,PAC_REJECT,ins_approvalcode,prc_priority,"
            cnt = cnt & " PATPROCDREQDET.PRN_BILLQTY ,PATPROCDREQDET.PRN_CANCELQTY,PATPROCDREQDET.PRC_CANCELUSCODE,"
            cnt = cnt & " 'N' cancel,	"
            cnt = cnt & " prodescription.CPT_CODE,"
            cnt = cnt & " PATPROCDREQMST.US_CODE,PATPROCDREQMST.PK_CODE,PDC_DESC, DOC_NAME,"
            ' Quantity still to bill is ordered minus billed minus cancelled, with nulls counted
            ' as 0; e.g. PRN_QTY 5, PRN_BILLQTY 2 and a null PRN_CANCELQTY give 3.
            cnt = cnt & " PATPROCDREQDET.PRN_QTY - (NVL(PATPROCDREQDET.PRN_BILLQTY,0) + NVL(PATPROCDREQDET.PRN_CANCELQTY,0)) PendingQty,"
            ' The outlet description comes from the request's LB_CODE, not from the OU_CODE
            ' column.
            cnt = cnt & " (Select Initcap(Ouc_Desc) From Outlet Where Ou_Code = Patprocdreqmst.Lb_Code) Ouc_Desc "

            cnt = cnt & "   from PATPROCDREQMST, PATPROCDREQDET , prodescription, doctor"
            cnt = cnt & "   where PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            cnt = cnt & " AND PATPROCDREQDET.Pd_cOde = prodescription.Pd_cOde "

            cnt = cnt & " AND PATPROCDREQMST.PT_NO = ? "
            ' Binding follows marker order: patient number, then any doctor codes, outlet, request
            ' serial and hospital code, matching the order the conditions are appended below.
            sqlCmd.Parameters.AddWithValue("pt_no", If(pt_no, ""))
            cnt = cnt & " AND PATPROCDREQMST.IP_NO IS NULL "

            ' With sFrom empty the list is limited to the given doctors and to requests dated up
            ' to now. With "V" there is no doctor filter and only requests from today onward are
            ' kept. Any other value applies neither filter.
            If sFrom = "" Then
                If doctorList <> "" Then
                    cnt = cnt & " AND PATPROCDREQMST.do_code in (" & AddInListParameters(sqlCmd, "doctorList", SplitSqlLiteralList(doctorList)) & ") "
                Else
                    ' An empty doctorList yields the literal in ('') rather than an empty IN list,
                    ' which Oracle would reject as a syntax error.
                    cnt = cnt & " AND PATPROCDREQMST.do_code in ('') "
                End If
            End If

            If sItemsAccCounter = "Y" Then
                ' No wildcard is added, so LIKE matches the outlet code exactly unless the code
                ' itself holds % or _.
                cnt = cnt & " AND PATPROCDREQMST.LB_CODE like ? "
                sqlCmd.Parameters.AddWithValue("oucode", If(oucode, ""))
            End If

            ' Lines are kept only while they have no BMC_SLNO, are not marked 'Y' and belong to a
            ' request not cancelled with 'C'.
            cnt = cnt & " AND(patprocdreqdet.bmc_slno is null)  "
            cnt = cnt & " AND (nvl(patprocdreqdet.PAC_MARK,'N')<>'Y') "
            cnt = cnt & " AND  nvl(PATPROCDREQMST.PRC_CANCEL,'N')<>'C'  "
            cnt = cnt & " AND  doctor.do_code = PATPROCDREQMST.DO_CODE "
            ' added doctor conditon here

            If prSlNo <> "" Then
                cnt = cnt & " AND PATPROCDREQMST.PR_SLNO = ? "
                sqlCmd.Parameters.AddWithValue("prSlNo", prSlNo)
            End If

            cnt = cnt & " AND PATPROCDREQMST.PRC_MHCODE = ? "
            ' ToString on a missing session entry throws, which sends the call to the Catch block
            ' and a Nothing result.
            sqlCmd.Parameters.AddWithValue("HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString())

            If (sFrom = "") Then
                ' No leading space is needed here because the previous fragment ends with one.
                cnt = cnt & "And Sysdate >= Patprocdreqmst.Prd_Date"
            ElseIf (sFrom = "V") Then
                cnt = cnt & "And Patprocdreqmst.Prd_Date >= Trunc(Sysdate)"
            End If

            sqlCmd.CommandText = cnt
            Using dr As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(dr)
            End Using


            sqlConn.Close()
            dt1 = dt

            Return dt1

        Catch ex As Exception
            With dasettings
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the OP copay percentage, 0 when null, for each matching category and policy serial
    ''' pair. Both arguments are lists split on ',' into separate bound values; e.g. "P1','P2" binds
    ''' P1 and P2.
    ''' </summary>
    Public Function GetCopayPercBasedOnCategory(ByVal _PcCode As String, ByVal _InsSlno As String) As DataTable
        Dim dasettings As New AppSettings

        Dim dt As New DataTable
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dt1 As DataTable
        Dim cmdText As String = ""
        Try
            sqlConn.ConnectionString = dasettings.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            ' VB evaluates the & operands left to right, so category parameters are added before
            ' policy parameters, matching their markers.
            cmdText = " SELECT PC_CODE, NVL(Ins_Opcopayper,0) Ins_Opcopayper FROM Ins_Categwisecopay WHERE Pc_Code IN (" & AddInListParameters(sqlCmd, "PcCode", SplitQuotedList(_PcCode)) & ") AND Ins_Slno IN (" & AddInListParameters(sqlCmd, "InsSlno", SplitQuotedList(_InsSlno)) & ")  "
            sqlCmd.CommandText = cmdText

            Using dr As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(dr)
            End Using
            dt1 = dt
            Return dt1
        Catch ex As Exception

            dasettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

#End Region

#Region "Rounding settings"
    ''' <summary>
    ''' Returns an empty table with no columns when rounding is not 'Y' for the hospital or the
    ''' hospital has no Opparam_Multi row; otherwise it returns the rounding type and amount, with
    ''' null type read as 'N' and a null amount as 100.
    ''' </summary>
    Public Function GetOpRoudingDetails(ByVal mhCode As String) As DataTable

        Dim dasetting As New AppSettings()
        Dim dt As New DataTable()
        Dim sqlCmd As New OleDb.OleDbCommand()
        Dim sqlConn As New OleDb.OleDbConnection()
        Dim dt1 As DataTable
        Dim cnt As String = ""

        Dim flag As Object

        Try
            sqlConn.ConnectionString = dasetting.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            cnt = "Select Nvl(Opc_Rounding,'N') Opc_Rounding From Opparam_Multi Where Mh_Code = ? "
            sqlCmd.Parameters.AddWithValue("mhCode", If(mhCode, ""))
            sqlCmd.CommandText = cnt
            ' ExecuteScalar gives Nothing when no row matches, and the late-bound comparison with
            ' "Y" is then False.
            flag = sqlCmd.ExecuteScalar
            sqlCmd.Parameters.Clear()

            If flag = "Y" Then
                cnt = " Select Nvl(Opc_Rndtype,'N') Opc_Rndtype, Nvl(Opn_Round,100) Opn_Round "
                ' Both markers get the hospital code, so a row with a null Mh_Code also matches
                ' through Nvl, as well as the hospital's own row.
                cnt = cnt & "From Opparam_Multi Where Nvl(Mh_Code,?) = ? "
                sqlCmd.Parameters.AddWithValue("mhCode", If(mhCode, ""))
                sqlCmd.Parameters.AddWithValue("mhCode2", If(mhCode, ""))

                sqlCmd.CommandText = cnt
                Using dr As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                    dt.Load(dr)
                End Using
            End If


            sqlConn.Close()
            dt1 = dt

            Return dt1

        Catch ex As Exception
            With dasetting
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
#End Region

#Region "IVF207"
    ''' <summary>
    ''' Splits one non-cancelled bill, with a non-zero net amount, into amounts per payment mode,
    ''' all nulls read as 0.
    ''' </summary>
    Public Function GetPaymentModewiseAmount(ByVal OpcSlno As String) As DataTable
        Dim AppSet As New AppSettings()
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim dt1 As DataTable
        Dim cnt As String = ""

        Try
            sqlConn.ConnectionString = AppSet.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            cnt = "SELECT nvl(OPN_CASH,0) cash, "
            ' Opn_Cheque is shown as cheque only when Opc_Banktranstype is 'D' and as bank only
            ' when it is 'B'; e.g. type 'B' with Opn_Cheque 500 gives cheque 0 and Bank 500.
            cnt = cnt & " (Decode(Opbillmast.Opc_Banktranstype,'D',Nvl(Opbillmast.Opn_Cheque,0),0)) cheque,(nvl(OPN_CARD,0)) card,"
            ' Credit adds the credit amount, credit sales tax and copay deducted on credit, while
            ' TAX adds the two sales tax columns.
            cnt = cnt & " (nvl(OPN_CREDIT,0)+nvl(OPN_SALETAXCR,0) + nvl(opn_copayded_credit,0)) credit,Decode(Opbillmast.Opc_Banktranstype,'B',Nvl(Opbillmast.Opn_Cheque,0),0) As Bank,"
            cnt = cnt & " Nvl(OPN_ROUND,0) RoundOff,(nvl(OPN_NETAMT,0)) AMOUNT,(nvl(OPN_SALETAXCH,0)+nvl(OPN_SALETAXCR,0)) TAX,opbillmast.BP_CODE,opbillmast.OPC_HOSBKCCODE,  "
            cnt = cnt & " BKC_DESC,nvl(BPC_PAYTYPES,SWC_DESC) BPC_PAYTYPES "
            ' Payment type, bank and swipe machine are outer-joined so bills without them still
            ' return; USERS is an inner join, so a bill whose US_CODE has no user row is dropped.
            ' BPC_PAYTYPES falls back to the swipe machine description.
            cnt = cnt & " FROM opbillmast, USERS,Bankpaymenttypes,bankmast,SWIPEMACHINES"
            cnt = cnt & " WHERE  opbillmast.US_CODE = USERS.US_CODE and nvl(OPN_CANCEL,'N') = 'N'  And "
            cnt = cnt & " opbillmast.bp_code = Bankpaymenttypes.bp_code(+)"
            cnt = cnt & " AND opbillmast.OPC_HOSBKCCODE = bankmast.BKC_CODE(+) AND opbillmast.SW_CODE = SWIPEMACHINES.SW_CODE(+)"
            cnt = cnt + " and  OPC_slno=? and nvl(OPN_NETAMT,0) <> 0"
            sqlCmd.Parameters.AddWithValue("OpcSlno", If(OpcSlno, ""))
            sqlCmd.CommandText = cnt

            Using dr As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(dr)
            End Using
            sqlConn.Close()
            dt1 = dt
            Return dt1
        Catch ex As Exception
            With AppSet
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Lists surgery requests in status R, A or S for one patient and the given doctors, raised on
    ''' the visit's calendar day. Theatre bookings are outer-joined, so requests with no booking
    ''' still appear, with TB_CANCEL read as 'N'.
    ''' </summary>
    Public Function GetPendingSurgeryRequestDetails(ByVal PatientNo As String, ByVal dtVisit As Date, ByVal sDoCode As String) As DataTable

        Dim dasettings As New AppSettings()
        Dim dt As New DataTable()
        Dim cmd As New OleDb.OleDbCommand()
        Dim conn As New OleDb.OleDbConnection()
        Dim cmd_text As String = ""

        Try
            conn.ConnectionString = dasettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            cmd_text = " select to_char(PATSURREQMAST.RQ_DATE,'dd/mm/yyyy hh:mi:ss AM') RQ_DATE,PATSURREQMAST.SR_CODE, "
            cmd_text = cmd_text & "to_char(PATSURREQMAST.RQ_SURDATE,'dd/mm/yyyy hh:mi:ss AM') RQ_SURDATE,PATSURREQMAST.RQ_DOCODE, "
            cmd_text = cmd_text & "PATSURREQMAST.RQ_STATUS,PATSURREQMAST.SRC_PRIORITY,PATSURREQMAST.SR_SLNO,nvl(THEATBOOK.TB_CANCEL,'N') TB_CANCEL,DOCTOR.DOC_NAME DOC_NAME,"
            cmd_text = cmd_text & "PATSURREQMAST.PT_NO,THEATBOOK.TH_CODE "
            cmd_text = cmd_text & "from PATSURREQMAST,THEATBOOK,DOCTOR "
            ' The doctor code parameters are added while this string is built, before PatientNo,
            ' which matches the IN list preceding the PT_NO marker.
            cmd_text = cmd_text & "where PATSURREQMAST.SR_SLNO =THEATBOOK.SR_SLNO(+)  and PATSURREQMAST.RQ_DOCODE=DOCTOR.DO_CODE and PATSURREQMAST.RQ_DOCODE in (" & AddInListParameters(cmd, "sDoCode", SplitSqlLiteralList(sDoCode)) & ") and PATSURREQMAST.PT_NO=? and (RQ_STATUS='R' OR RQ_STATUS='A' OR RQ_STATUS='S') "
            cmd.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))
            ' The two bounds span the whole day with a 24-hour mask, from 00:00:00 to 23:59:59.
            cmd_text = cmd_text & "and  PATSURREQMAST.RQ_DATE BETWEEN TO_DATE ('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            cmd_text = cmd_text & " And TO_DATE ('" & dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            cmd.CommandText = cmd_text
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()
            cmd_text = ""
            ' The result is set only on success; after a caught exception the function returns
            ' Nothing, the default for its return type.
            GetPendingSurgeryRequestDetails = dt
        Catch ex As Exception
            With dasettings
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End With

            conn.Dispose()

        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try


    End Function
    ' Pendingbilllist
    Public Function GetPendingBillRefund(ByVal OutletCode As String, ByVal filter As String) As DataTable
        ' Lists approved refund requests of type 'OPR' for one billing outlet that are neither
        ' cancelled nor closed, with the patient name, receipt details and requesting user.
        Dim dasettings As New AppSettings
        Dim dt As New DataTable
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dt1 As DataTable
        Dim cnt As String = ""

        Try
            sqlConn.ConnectionString = dasettings.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            cnt = " SELECT REFUNDREQMAST.OU_CODE , "
            cnt = cnt & "  REFUNDREQMAST.RRC_SLNO, "
            cnt = cnt & "  TO_CHAR( REFUNDREQMAST.RFD_DATE , 'dd/MM/yyyy') RFD_DATE, "
            cnt = cnt & "  REFUNDREQMAST.PT_NO, REFUNDREQMAST.RFC_MODULESLNO,"
            cnt = cnt & "  REFUNDREQMAST.IP_NO , "
            cnt = cnt & "  REFUNDREQMAST.US_CODE, "
            cnt = cnt & "  REFUNDREQMAST.RFC_REMARKS, "
            cnt = cnt & "  salutation.SAC_ALIAS "
            cnt = cnt & "  || ' ' "
            cnt = cnt & "  ||RECEIPTMAST.PTC_NAME PTC_PTNAME, "
            cnt = cnt & "  REFUNDREQMAST.RFC_CANCEL, "
            cnt = cnt & "  REFUNDREQMAST.RFC_CLOSE, "
            cnt = cnt & "  REFUNDREQMAST.RFC_TYPE, "
            cnt = cnt & "  initcap(BILLSL.BLC_DESC)  OUC_DESC, "
            cnt = cnt & "   patient.PTC_PATIENTIMAGENAME as PtPhoto, "
            cnt = cnt & "   RECEIPTMAST.RP_NO  , RECEIPTMAST.RPD_DATE ,  "
            cnt = cnt & "   REFUNDREQMAST.RFC_REFPAYMODE  ,  RECEIPTMAST.RPC_CACR , INITCAP(USERS.USC_NAME) USC_NAME "
            cnt = cnt & "FROM REFUNDREQMAST , RECEIPTMAST , "
            cnt = cnt & "  SALUTATION, "
            cnt = cnt & "  PATIENT, "
            cnt = cnt & "  BILLSL, "
            cnt = cnt & "  IPADMISS , USERS "
            ' Cancel and close flags that are null count as 'N', so such requests stay in the
            ' list; approval must be exactly 'Y'.
            cnt = cnt & "WHERE NVL( REFUNDREQMAST.RFC_CANCEL , 'N' ) <> 'Y' "
            cnt = cnt & "AND NVL( REFUNDREQMAST.RFC_CLOSE , 'N')     <> 'Y' "
            cnt = cnt & "AND REFUNDREQMAST.RRC_SLNO                  IS NOT NULL "
            cnt = cnt & "AND NVL( REFUNDREQMAST.RFC_APPROVED , 'N')     = 'Y' "
            cnt = cnt & "AND REFUNDREQMAST.ip_NO                      =ipadmiss.ip_no(+) "
            cnt = cnt & "AND REFUNDREQMAST.pt_no                      =patient.pt_no(+) "
            cnt = cnt & "AND REFUNDREQMAST.ou_code                    = BILLSL.BL_CODE(+)  "
            cnt = cnt & "AND RECEIPTMAST.sa_code                          =salutation.sa_code(+) "
            ' This equality on BILLSL keeps only requests whose outlet code matches the given
            ' outlet.
            cnt = cnt & " AND BILLSL.BL_CODE  = ? "
            sqlCmd.Parameters.AddWithValue("OutletCode", If(OutletCode, ""))
            ' Each request is tied to its receipt through the module serial, and the requesting
            ' user comes from USERS by inner join.
            cnt = cnt & " AND REFUNDREQMAST.RFC_MODULESLNO(+) =  RECEIPTMAST.RPC_SLNO  "
            cnt = cnt & " AND REFUNDREQMAST.RFC_TYPE = 'OPR'   "
            cnt = cnt & " AND REFUNDREQMAST.US_CODE = USERS.US_CODE "

            If (filter.Length > 0) Then
                cnt = cnt + filter
            End If
            sqlCmd.CommandText = cnt

            Using dr As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(dr)
            End Using

            dt1 = dt

            Return dt1

        Catch ex As Exception
            dasettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

#Region "Edit Pending OP Bill Refund List"
    ''' <summary>
    ''' Cancels the listed refund requests, writes a cancel flag to each master and its detail rows
    ''' and adds one APPLOG entry per request. All work runs in one transaction, so a failure on any
    ''' item undoes every item.
    ''' </summary>
    Public Function UpdateBillRefund(ByVal mhcode As String, ByVal machine As String, ByVal user As String, ByVal List As List(Of OPBillDto)) As Boolean
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim sqlConn As New OleDb.OleDbConnection
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim ap As New AppSettings
        Dim cmd_text As String
        Dim sCmdText As String


        Dim arg As Integer

        Try

            sqlConn.ConnectionString = ap.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            cmd_text = ""
            sCmdText = ""
            arg = 0

            ' The transaction is started before the loop so every statement for every item joins
            ' it.
            sqlTrans = sqlConn.BeginTransaction()
            sqlCmd.Transaction = sqlTrans

            For Each Data As OPBillDto In List
                With Data
                    cmd_text = " UPDATE REFUNDREQMAST SET RFC_CANCEL = ? " & " WHERE RRC_SLNO = ? "
                    ' Clearing at the start of each item removes the previous item's APPLOG
                    ' parameters before the two updates.
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("OPREQ_CANCEL", If(.OPREQ_CANCEL, ""))
                    sqlCmd.Parameters.AddWithValue("RRC_SLNO", If(.RRC_SLNO, ""))

                    sqlCmd.CommandText = cmd_text
                    arg = sqlCmd.ExecuteNonQuery

                    ' Parameters are not cleared before this update, so the detail rows get the
                    ' same cancel flag and request serial bound for the master update above.
                    cmd_text = "  update REFUNDREQDETL SET RFC_CANCEL = ? WHERE RRC_SLNO =?   "
                    sqlCmd.CommandText = cmd_text
                    arg = sqlCmd.ExecuteNonQuery

                    ' The insert has eight markers, for after-text, patient, user, reason,
                    ' created-by user, hospital, machine and OS user; the other columns are
                    ' literals or SYSDATE.
                    cmd_text = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , "
                    cmd_text = cmd_text & "  PT_NO , US_CODE , APC_REASON , DA_CODE , CREATED_US_CODE , APC_MHCODE , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) "
                    cmd_text = cmd_text & "  VALUES ( 'OP' , SYSDATE , "
                    cmd_text = cmd_text & " 'PENDING OP BILL REFUND' , '' , 'C' , "
                    cmd_text = cmd_text & "  ? , ? , ? , "
                    cmd_text = cmd_text & "   ? , '' ,  ? ,  ? , ? , ? , 'OP' )  "
                    sqlCmd.Parameters.Clear()
                    ' OLE DB binds by position, so these names are labels only and the order of
                    ' the Add calls must match the markers. A Nothing patient number concatenates
                    ' as empty text.
                    sqlCmd.Parameters.AddWithValue("APC_AFTER", "CANCELLED PENDING BILL REFUND REQUISITION OF " & .OPREQ_PTNO)
                    sqlCmd.Parameters.AddWithValue("PT_NO", If(.OPREQ_PTNO, ""))
                    sqlCmd.Parameters.AddWithValue("US_CODE", If(user, ""))
                    sqlCmd.Parameters.AddWithValue("APC_REASON", If(.OPREQ_APC_REASON, ""))
                    sqlCmd.Parameters.AddWithValue("CREATED_US_CODE", If(user, ""))
                    sqlCmd.Parameters.AddWithValue("APC_MHCODE", If(mhcode, ""))
                    sqlCmd.Parameters.AddWithValue("APC_MACHINE", If(machine, ""))
                    sqlCmd.Parameters.AddWithValue("APC_OSUSER", If(user, ""))

                    sqlCmd.CommandText = cmd_text
                    arg = sqlCmd.ExecuteNonQuery
                End With
            Next
            ' An empty list runs no statements, commits nothing and still returns True.
            sqlTrans.Commit()
            sqlConn.Close()
            Return True
        Catch ex As Exception
            ' If the connection fails to open, no transaction exists yet, so the Nothing check
            ' skips the rollback.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()

            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Totals requested refund quantity and rate across open, non-cancelled refund lines for the
    ''' given module serials, procedure, module count and hospital.
    ''' </summary>
    Public Function GetTotalQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
        Dim dasettings As New AppSettings

        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dt1 As DataTable
        Dim cmd_text As String = ""

        Try
            sqlConn.ConnectionString = dasettings.GetConnectionString
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            dt1 = New DataTable

            ' An aggregate with no GROUP BY always returns one row, so when nothing matches the
            ' table holds a single row with null sums, not zero rows.
            cmd_text = " select sum(RFN_REQQTY) RFN_REQQTY,SUM(RFN_RATE) RFN_RATE   "
            cmd_text = cmd_text & "from refundreqmast,refundreqdetl  "
            ' Module serial parameters come first, then procedure code, module count and hospital,
            ' the order of their markers.
            cmd_text = cmd_text & "where refundreqdetl.RFC_MODULESLNO IN (" & AddInListParameters(sqlCmd, "bmcslno", SplitQuotedList(bmcslno)) & ")  "
            cmd_text = cmd_text & "and refundreqdetl.RFC_CANCEL='N' and  refundreqmast.RRC_SLNO(+)=refundreqdetl.RRC_SLNO "
            cmd_text = cmd_text & "and refundreqmast.RFC_CLOSE='N' "
            cmd_text = cmd_text & "and refundreqdetl.PD_CODE=? "
            sqlCmd.Parameters.AddWithValue("pdCode", If(pdCode, ""))
            cmd_text = cmd_text & "and refundreqdetl.RFC_MODULECNT=?   "
            sqlCmd.Parameters.AddWithValue("bmccnt", If(bmccnt, ""))
            cmd_text = cmd_text & "and refundreqdetl.MH_CODE=?   "
            sqlCmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))

            sqlCmd.CommandText = cmd_text
            Using dr As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt1.Load(dr)
            End Using

            Return dt1

        Catch ex As Exception
            dasettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Adds one parameter per value and returns the matching markers joined by commas; e.g. three
    ''' values give "?,?,?" and parameters name0, name1 and name2. Both split helpers return at
    ''' least one item, so their output never yields an empty IN list.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal name As String, ByVal values As List(Of String)) As String
        Dim marks As New List(Of String)
        For Each v As String In values
            ' The index suffix keeps names distinct, though binding itself is by position.
            cmd.Parameters.AddWithValue(name & marks.Count.ToString(), v)
            marks.Add("?")
        Next
        Return String.Join(",", marks.ToArray())
    End Function

    ''' <summary>
    ''' Splits on the three-character separator ',' with empty items kept; e.g. "A','B" gives A and
    ''' B, and Nothing or an empty string gives one empty item.
    ''' </summary>
    Private Shared Function SplitQuotedList(ByVal list As String) As List(Of String)
        Return New List(Of String)(If(list, "").Split(New String() {"','"}, StringSplitOptions.None))
    End Function

    ''' <summary>
    ''' Parses a list written as SQL literals into plain values: quotes are removed, a doubled quote
    ''' inside a literal becomes one quote, commas inside quotes stay in the value and unquoted
    ''' whitespace is dropped. E.g. "'D1', 'O''N'" gives D1 and O'N, and "D1, D2" gives D1 and D2.
    ''' </summary>
    Private Shared Function SplitSqlLiteralList(ByVal list As String) As List(Of String)
        Dim items As New List(Of String)
        Dim current As New System.Text.StringBuilder()
        Dim inQuote As Boolean = False
        Dim text As String = If(list, "")
        Dim i As Integer = 0
        While i < text.Length
            Dim c As Char = text(i)
            If inQuote Then
                ' A quote followed by another quote is an escaped quote; i is advanced once here
                ' and once at the loop end to skip both.
                If c = "'"c Then
                    If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                        current.Append("'"c)
                        i += 1
                    Else
                        inQuote = False
                    End If
                Else
                    current.Append(c)
                End If
            ElseIf c = "'"c Then
                inQuote = True
            ElseIf c = ","c Then
                items.Add(current.ToString())
                current.Length = 0
            ElseIf Not Char.IsWhiteSpace(c) Then
                current.Append(c)
            End If
            i += 1
        End While
        ' The last item is always added, so a trailing comma yields a final empty item and an
        ' unclosed quote keeps the rest of the text as one value.
        items.Add(current.ToString())
        Return items
    End Function

End Class
