' Data-access methods for an inpatient admission class that run Oracle-style SQL (Nvl, To_Date,
' Decode) through OLE DB. The work covers marking payment requests as mailed, checking whether a
' receipt falls within posted dates, counting a patient's pending drug and procedure requests,
' listing outpatient credit visits, and listing the doctors on a patient's visits. Each method
' opens its own connection from AppSettings.GetConnectionString, binds values to positional ?
' markers, and disposes the command and connection in Finally. The methods share no state. On any
' exception a method logs through SaveTextToFile and returns a fallback ("", Nothing or 0) instead
' of throwing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.SqlClient
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports System.Text.RegularExpressions


Partial Public Class IPAdmissionDAL

#Region "Function to post new payment request"
    ''' <summary>
    ''' Sets PRC_MAILSEND to 'Y' on one PAYMENTREQUEST row and returns the key it was given, or ""
    ''' when anything fails. VB string comparison treats Nothing as "", so a Nothing or empty key
    ''' skips the update, still commits, and returns that same key.
    ''' </summary>
    Public Function PaymentRequestmailSend(ByVal ReqSlno As String) As String
        Dim oTrans As OleDb.OleDbTransaction
        Dim oAppSettings As New AppSettings
        Dim lsSQL As String
        Dim oDataTable As System.Data.DataTable
        Dim oOleDbCommand As OleDb.OleDbCommand
        Dim oOleDbConnection As New OleDb.OleDbConnection
        oOleDbCommand = New OleDb.OleDbCommand
        lsSQL = ""
        oDataTable = New System.Data.DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' An OLE DB connection with a pending transaction rejects commands that are not
            ' enlisted in it, so the command is given the transaction before it runs.
            oTrans = oOleDbConnection.BeginTransaction
            oOleDbCommand.Transaction = oTrans
            If ReqSlno <> "" Then
                lsSQL = "UPDATE PAYMENTREQUEST SET PRC_MAILSEND='Y' WHERE PRC_KEY=?"
                oOleDbCommand.CommandText = lsSQL
                ' OLE DB binds ? markers by position, so the name given here is only a label.
                oOleDbCommand.Parameters.AddWithValue("ReqSlno", ReqSlno)
                oOleDbCommand.ExecuteNonQuery()
            End If
            ' The commit runs even when no UPDATE was issued, which leaves an empty transaction to
            ' close.
            oTrans.Commit()
            oOleDbConnection.Close()
            Return ReqSlno
        Catch ex As Exception
            ' oTrans is still Nothing if Open or BeginTransaction threw, so the rollback is
            ' guarded.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            ' The log text reads HttpContext.Current.Request.RawUrl, so this method and the others
            ' expect to run inside an ASP.NET request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            ' Disposing the connection also closes it when an exception skipped the Close above.
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "CheckODPosting"
    ''' <summary>
    ''' Returns "1" when the receipt's entry day is on or before the latest 'IPP' posting date for
    ''' the receipt's code, and "0" otherwise, including an unknown receipt or a null entry date.
    ''' Returns Nothing when an exception occurs. For example, an entry day of the 10th against a
    ''' last posting on the 12th gives "1", while a last posting on the 9th gives "0".
    ''' </summary>
    Public Function CheckPostingOfIP(ByVal ircSlno As String) As String
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oDataTable As System.Data.DataTable
        Dim sqlQuery As String = ""
        Dim podDate As Date
        Dim result As String = "0"

        oDataTable = New System.Data.DataTable

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            'get the hocode and receipt entry date
            sqlQuery = "Select Trunc(Ird_Date) Ird_Date,Ipc_Mhcode Mh_Code "
            sqlQuery = sqlQuery & "From Ipreceipt "
            sqlQuery = sqlQuery & "Where Irc_Slno = ? "
            ' Trunc drops the time from Ird_Date, so a receipt entered at any hour compares as
            ' midnight of its day.
            oOleDbCommand.CommandText = sqlQuery
            ' If substitutes "" for a Nothing argument. A serial number with no matching row
            ' leaves the table empty, so result stays "0".
            oOleDbCommand.Parameters.AddWithValue("IrcSlno", If(ircSlno, ""))
            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
            End Using

            ' Only the first receipt row is used for both the code and the date.
            If oDataTable.Rows.Count > 0 Then
                'get max posted date
                sqlQuery = "Select Max(Pod_Date) Pod_Date "
                sqlQuery = sqlQuery & "From Post "
                sqlQuery = sqlQuery & "Where Poc_Flag = 'IPP' "
                sqlQuery = sqlQuery & "And Mh_Code = ? "
                ' With Group By, a code that has no posts yields no row at all instead of one row
                ' holding null. ExecuteScalar then returns Nothing, which converts to the default
                ' Date rather than failing to convert, and the comparison below then stays false.
                sqlQuery = sqlQuery & "Group By Mh_Code "
                oOleDbCommand.CommandText = sqlQuery
                ' The same command is reused, so the IrcSlno parameter must be cleared or it would
                ' bind to this query's only ? marker.
                oOleDbCommand.Parameters.Clear()
                oOleDbCommand.Parameters.AddWithValue("MhCode", oDataTable.Rows(0)("Mh_Code").ToString)
                podDate = oOleDbCommand.ExecuteScalar

                ' DBNull cannot be compared with a Date, so a null entry date skips the comparison
                ' and keeps result at "0".
                If IsDBNull(oDataTable.Rows(0)("Ird_Date")) = False Then
                    'compare the dates to check if EntryDate <= PostedDate
                    If podDate >= oDataTable.Rows(0)("Ird_Date") Then
                        result = "1"
                    End If
                End If
            End If

            Return result
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing on failure lets callers tell an error apart from a "0" or "1" answer.
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region


#Region "Get Pending Request Count for the Patient"
#End Region


    ''' <summary>
    ''' Sums two counts for one patient: uncancelled drug request headers that have at least one
    ''' unmarked detail line, and uncancelled procedure requests with no Bmc_Slno. When sFrom is
    ''' empty, the window is the 24 hours up to now on the server clock. When sFrom holds any value,
    ''' the window runs from one day before the admission date of ipNo up to that date, and only
    ''' requests with a null Ip_No are counted.
    ''' </summary>
    Public Function GetPendingRequestCount(ByVal ptNo As String, Optional ByVal ipNo As String = "", Optional ByVal sFrom As String = "") As Integer
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim sqlQuery As String = ""
        Dim dataTable As System.Data.DataTable
        Dim cnt As Integer = 0

        dataTable = New System.Data.DataTable

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            If sFrom = "" Then
                ' Union All is needed because Union would merge two equal counts into one row; 2
                ' drug and 2 procedure requests give 4 with Union All but 2 with Union. The In
                ' subquery counts each header once even if it has several unmarked lines. The
                ' invariant-culture pattern dd/MM/yyyy HH:mm:ss matches the To_Date mask, so a run
                ' at 14:05 searches from 14:05 the previous day up to 14:05 today.
                sqlQuery = "Select Nvl(Sum(Cnt),0) Cnt From ( " & _
                                    "Select Nvl(Count(*),0) Cnt From Patdrgreqmst " & _
                                    "Where Patdrgreqmst.Drc_Cancel Is Null " & _
                                    "And Patdrgreqmst.Dr_Slno In (Select Patdrgreqdet.Dr_Slno From Patdrgreqdet,Patdrgreqmst " & _
                                                                 "Where Patdrgreqdet.Dr_Slno = Patdrgreqmst.Dr_Slno " & _
                                                                 "And Nvl(Patdrgreqdet.Drc_Mark,'N') = 'N' " & _
                                                                 "And Patdrgreqmst.Pt_No = ? " & _
                                                                 "And Patdrgreqmst.Drd_Date >= To_Date ('" & DateTime.Now.AddHours(-24).ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') " & _
                                                                 "And Patdrgreqmst.Drd_Date <= To_Date ('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')) " & _
                                    "And Patdrgreqmst.Pt_No = ? " & _
                                    "Union All " & _
                                    "Select Count(*) Cnt From Patprocdreqmst " & _
                                    "Where Patprocdreqmst.Pt_No = ? " & _
                                    "And  Nvl(Patprocdreqmst.Prc_Cancel,'N') = 'N' " & _
                                    "And Nvl(Patprocdreqmst.Bmc_Slno,'0') = '0' " & _
                                    "And Patprocdreqmst.Prd_Date >= To_Date ('" & DateTime.Now.AddHours(-24).ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') " & _
                                    "And Patprocdreqmst.Prd_Date <= To_Date ('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') " & _
                                ")"
                ' Three markers, in order: the subquery Pt_No, the outer Pt_No and the procedure
                ' Pt_No; all receive ptNo, or "" when it is Nothing.
                oOleDbCommand.Parameters.AddWithValue("PtNo1", If(ptNo, ""))
                oOleDbCommand.Parameters.AddWithValue("PtNo2", If(ptNo, ""))
                oOleDbCommand.Parameters.AddWithValue("PtNo3", If(ptNo, ""))
            Else
                ' Ipd_Date - 1 subtracts one day in Oracle date arithmetic. Joining Ipadmiss ties
                ' the window to the admission chosen by ipNo.
                sqlQuery = "Select Nvl(Sum(Cnt),0) Cnt From ( " & _
                                    "Select Nvl(Count(*),0) Cnt From Patdrgreqmst,Ipadmiss " & _
                                    "Where Patdrgreqmst.Drc_Cancel Is Null " & _
                                    "And Ipadmiss.Pt_No = Patdrgreqmst.Pt_No " & _
                                    "And Patdrgreqmst.Dr_Slno In (Select Patdrgreqdet.Dr_Slno From Patdrgreqdet,Patdrgreqmst " & _
                                                                 "Where Patdrgreqdet.Dr_Slno = Patdrgreqmst.Dr_Slno " & _
                                                                 "And Nvl(Patdrgreqdet.Drc_Mark,'N') = 'N' " & _
                                                                 "And Patdrgreqmst.Pt_No = ? " & _
                                                                 "And Patdrgreqmst.Ip_No Is Null " & _
                                                                 "And Patdrgreqmst.Drd_Date >= Ipd_Date - 1 " & _
                                                                 "And Patdrgreqmst.Drd_Date <= Ipd_Date) " & _
                                    "And Patdrgreqmst.Pt_No = ? " & _
                                    "And Ipadmiss.Ip_No = ? " & _
                                    "Union All " & _
                                    "Select Count(*) Cnt From Patprocdreqmst,Ipadmiss " & _
                                    "Where Patprocdreqmst.Pt_No = ? " & _
                                    "And Ipadmiss.Pt_No = Patprocdreqmst.Pt_No " & _
                                    "And  Nvl(Patprocdreqmst.Prc_Cancel,'N') = 'N' " & _
                                    "And Nvl(Patprocdreqmst.Bmc_Slno,'0') = '0' " & _
                                    "And Patprocdreqmst.Prd_Date >= Ipd_Date - 1 " & _
                                    "And Patprocdreqmst.Prd_Date <= Ipd_Date " & _
                                    "And Patprocdreqmst.Ip_No Is Null " & _
                                    "And Ipadmiss.Ip_No = ? " & _
                                ")"
                ' Five markers in text order: subquery Pt_No, outer Pt_No, Ip_No, procedure Pt_No,
                ' Ip_No. Reordering these lines would bind the wrong values.
                oOleDbCommand.Parameters.AddWithValue("PtNo1", If(ptNo, ""))
                oOleDbCommand.Parameters.AddWithValue("PtNo2", If(ptNo, ""))
                oOleDbCommand.Parameters.AddWithValue("IpNo1", If(ipNo, ""))
                oOleDbCommand.Parameters.AddWithValue("PtNo3", If(ptNo, ""))
                oOleDbCommand.Parameters.AddWithValue("IpNo2", If(ipNo, ""))
            End If
            oOleDbCommand.CommandText = sqlQuery
            ' The outer Select has no Group By, so it always returns one row, and Nvl turns a null
            ' sum into 0. The number is converted implicitly to Integer.
            cnt = oOleDbCommand.ExecuteScalar

            Return cnt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning 0 on failure makes an error look the same as having no pending requests.
            Return 0
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
   
#Region "GetOPCreditBillTransfer"

    ''' <summary>
    ''' Lists one row per patient for that patient's most recent visit that has no bill generated
    ''' and is linked to an 'O' receipt, bill or pharmacy bill in the date range with no opc_slno.
    ''' Each row carries the visit status, the advance balance and the outstanding amount. A patient
    ''' with an admission whose ipc_status is null is kept only when the visit falls on the
    ''' admission day or the day before it.
    ''' </summary>
    Public Function GetOPCreditBillTransfer(ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim dataTable As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim sqlQuery As String = ""
        ' The value from GetClinicalUser is placed in front of the opdisentry table name. A ?
        ' marker cannot stand for an identifier, so the value is concatenated into the text.
        Dim hoCode As String = oAppSettings.GetClinicalUser
        dataTable = New DataTable

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()

            oOleDbCommand.Connection = oOleDbConnection
            sqlQuery = ""
            ' The outer Select exists because a ROW_NUMBER result cannot be filtered in the WHERE
            ' clause of the same query level.
            sqlQuery &= "SELECT * FROM ("
            sqlQuery &= "SELECT p.pt_no, "
            sqlQuery &= "       INITCAP(sal.sac_desc) AS sac_desc, "
            sqlQuery &= "       INITCAP(p.ptc_ptname) AS ptc_ptname, "
            sqlQuery &= "       INITCAP(p.lastname) AS lastname, "
            sqlQuery &= "       p.ptc_mobile, "
            sqlQuery &= "       TO_CHAR(vk.vsd_date,'dd/MM/yyyy') AS visitdate, "
            sqlQuery &= "       TO_CHAR(vk.vsd_date,'hh24:mi:ss AM') AS visittime, "
            sqlQuery &= "       INITCAP(docsal.sac_desc) AS docsac_desc, "
            sqlQuery &= "       INITCAP(d.doc_name) AS doc_name, "
            sqlQuery &= "       NVL(ip.ip_no,'N') AS ip_no, "
            sqlQuery &= "       vk.vsd_date, "
            sqlQuery &= "       NVL(vs.visitstatus, 'Arrived') AS visitstatus,nvl(vs.observation, 'N') AS observation,nvl(vs.Typedis, 'N') AS Typedis, "
            sqlQuery &= "       'Advance' AS module, "
            sqlQuery &= "       '' AS op_no, "
            sqlQuery &= "       TO_CHAR(adv.ard_date,'dd/MM/yyyy hh12:mi:ss AM') AS opd_date, "
            sqlQuery &= "       '' AS cu_code, "
            sqlQuery &= "       CASE WHEN NVL(adv.total_advance,0) > 0 THEN 'ADVANCE AVAILABLE' ELSE '' END AS cuc_name, "
            sqlQuery &= "       NVL(out.total_outstanding,0) AS outstanding, "
            sqlQuery &= "       '' AS opc_cacr, "
            sqlQuery &= "       NVL(adv.total_advance,0) AS total_advance, "
            ' Rows are numbered per patient with the latest visit first, so the final rn = 1 keeps
            ' one visit per patient. This also collapses duplicates from several open admissions.
            sqlQuery &= "       ROW_NUMBER() OVER(PARTITION BY p.pt_no ORDER BY vk.vsd_date DESC) AS rn "
            sqlQuery &= "FROM patient p "
            sqlQuery &= "JOIN salutation sal ON p.sa_code = sal.sa_code "
            sqlQuery &= "JOIN doctor d ON p.ptc_ladocode = d.do_code "
            sqlQuery &= "JOIN salutation docsal ON d.sa_code = docsal.sa_code "
            sqlQuery &= "JOIN visitkey vk ON vk.pt_no = p.pt_no "
            sqlQuery &= "JOIN ( "
            ' UNION plus DISTINCT reduce the three sources to unique pt_no/vsc_slno pairs, so a
            ' visit with several qualifying lines joins only once.
            sqlQuery &= "    SELECT DISTINCT pt_no, vsc_slno FROM ( "
            'RECEIPT
            sqlQuery &= "        SELECT r.pt_no, r.vsc_slno FROM receiptmast r "
            sqlQuery &= "        JOIN receiptdetl rd ON r.rpc_slno = rd.rpc_slno "
            sqlQuery &= "        WHERE r.rpc_cacr = 'O' AND rd.opc_slno IS NULL AND r.rpc_cancel IS NULL "
            ' Keeps lines not fully refunded; a net amount of 500 with a refund of 500 gives 0 and
            ' is excluded.
            sqlQuery &= "          AND NVL(rd.rpn_netamt,0) - NVL(rd.rpn_oprefund,0) > 0 "
            ' The range covers whole days from FromDate 00:00:00 to ToDate 23:59:59. Any time part
            ' of the Date arguments is dropped by the format.
            sqlQuery &= "          AND r.rpd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            'BILL
            sqlQuery &= "        UNION "
            sqlQuery &= "        SELECT b.pt_no, b.vsc_slno FROM billmast b "
            sqlQuery &= "        JOIN billdetl bd ON b.bmc_slno = bd.bmc_slno "
            sqlQuery &= "        WHERE bd.bmc_cacr = 'O' AND bd.opc_slno IS NULL AND (bd.bmc_cancel IS NULL OR bd.bmc_cancel='N') "
            sqlQuery &= "          AND NVL(bd.bmn_netamt,0) - NVL(bd.bdn_refundop,0) > 0 "
            sqlQuery &= "          AND b.bmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            'PHARMACY BILL
            sqlQuery &= "        UNION "
            sqlQuery &= "        SELECT pb.pt_no, pb.vsc_slno FROM pbillmast pb "
            sqlQuery &= "        JOIN pbilldetl pbd ON pb.bmc_slno = pbd.bmc_slno "
            sqlQuery &= "        WHERE pbd.bmc_cacr = 'O' AND pbd.opc_slno IS NULL AND (pbd.bdc_cancel IS NULL OR pbd.bdc_cancel = 'N') "
            sqlQuery &= "          AND pb.bmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlQuery &= "    ) "
            sqlQuery &= ") pb ON p.pt_no = pb.pt_no AND vk.vsc_slno = pb.vsc_slno "
            'VISIT STATUS BASED ON last visit 
            sqlQuery &= "LEFT JOIN ( "
            sqlQuery &= "    SELECT * FROM ( "
            ' An observation value of 'D' gives 'Discharged' before the status Decode is applied.
            ' A status code not listed falls to Decode's final default.
            sqlQuery &= "        SELECT CASE  WHEN vd.vsc_observation = 'D' THEN 'Discharged' ELSE DECODE(NVL(vd.vsc_status,'P'), "
            sqlQuery &= "            'P','Arrived','I','IP Transfered','A','Pre-Consulted','B','Pre-Consulting','S','Being Seen', "
            sqlQuery &= "            'C','Consulted','V','Consulted','O','Completed','Q','Completed','R','Reopened','Reserved') END AS visitstatus,CASE WHEN vd.vsc_observation = 'Y' THEN 'Y' WHEN vd.vsc_observation = 'D' THEN 'D' ELSE 'N' END AS observation, "
            sqlQuery &= "               DECODE(NVL(ce.odc_distype, 'Z'),'R','Recovered','E','Expired','Q','Discharge On Request','U','Unchanged','D','Diagnosis Only','A','Absconded','T','Autopsy','H','Transfer to Other Hospital','O','Others','I','Transfer to Ip','L','Lama','M','Dama','S','Special Request','Z','SNULL', 'SNULL') AS Typedis , vm.vsc_slnouniq, vm.pt_no, vm.vsd_date, "
            ' Numbering per vsc_slno keeps the latest visitmast row for each visit. The join below
            ' then matches it on patient, visit number and date.
            sqlQuery &= "               ROW_NUMBER() OVER(PARTITION BY vm.vsc_slno ORDER BY vm.vsd_date DESC) AS rn "
            sqlQuery &= "        FROM visitmast vm "
            sqlQuery &= "        JOIN visitdetl vd ON vd.vsc_slno = vm.vsc_slno "
            sqlQuery &= "        LEFT JOIN " & hoCode & "opdisentry ce ON ce.pt_no = vm.pt_no AND ce.vsc_slno = vd.vsc_slno "
            sqlQuery &= "    ) WHERE rn = 1 "
            sqlQuery &= ") vs ON vs.pt_no = vk.pt_no AND vs.vsc_slnouniq = vk.vsc_slno AND vs.vsd_date = vk.vsd_date "
            sqlQuery &= "LEFT JOIN (SELECT ip_no, ipd_date, pt_no FROM ipadmiss WHERE ipc_status IS NULL) ip ON ip.pt_no = p.pt_no "
            'ADVANCE
            sqlQuery &= "LEFT JOIN ( "
            ' Advance is amount minus refund minus settled, summed per patient; for example 1000 -
            ' 200 - 300 gives 500, which marks cuc_name as 'ADVANCE AVAILABLE'. MAX(ard_date)
            ' becomes opd_date.
            sqlQuery &= "    SELECT pt_no, MAX(ard_date) AS ard_date, "
            sqlQuery &= "           SUM(NVL(arn_amount,0) - NVL(arn_refund,0) - NVL(ard_settled,0)) AS total_advance "
            sqlQuery &= "    FROM opadvance WHERE opc_op = 'Y' AND mh_code = ? "
            sqlQuery &= "    GROUP BY pt_no "
            sqlQuery &= ") adv ON adv.pt_no = p.pt_no "
            'OUTSTANDING
            sqlQuery &= "LEFT JOIN ( "
            ' Outstanding is credit minus received plus refunded, summed across the three sources;
            ' for example a credit of 800 with 300 received gives 500. A document is counted only
            ' if none of its lines carries an opc_slno.
            sqlQuery &= "    SELECT pt_no, SUM(credit - (received + refunded)) AS total_outstanding FROM ( "
            sqlQuery &= "        SELECT r.pt_no, NVL(r.rpn_netamt,0) AS credit, NVL(rpn_outcoll,0) AS received, NVL(r.rpn_refund,0) AS refunded "
            sqlQuery &= "        FROM receiptmast r "
            sqlQuery &= "        WHERE NVL(r.rpc_cancel,'N') = 'N' AND r.rpc_cacr = 'O' AND r.mh_code = ? "
            sqlQuery &= "          AND NOT EXISTS (SELECT 1 FROM receiptdetl rd WHERE rd.rpc_slno = r.rpc_slno AND rd.opc_slno IS NOT NULL) "
            sqlQuery &= "        UNION ALL "
            sqlQuery &= "        SELECT b.pt_no, NVL(rpn_ptpayable,0) + NVL(bmn_credit,0), NVL(bmn_outcoll,0), 0 FROM billmast b "
            sqlQuery &= "        WHERE NVL(b.bmc_cancel,'N') = 'N' AND b.bmc_cacr = 'O' AND b.mh_code = ? "
            sqlQuery &= "          AND NOT EXISTS (SELECT 1 FROM billdetl bd WHERE bd.bmc_slno = b.bmc_slno AND bd.opc_slno IS NOT NULL) "
            sqlQuery &= "        UNION ALL "
            sqlQuery &= "        SELECT pb.pt_no, NVL(rpn_finalptpayable,0) + NVL(pb.bmn_credit,0) + NVL(pb.bmn_saletaxcr,0) + NVL(pb.bmn_cesscr,0), "
            sqlQuery &= "               NVL(bmn_saletaxcrcoll,0) + NVL(bmn_cesscrcoll,0) + NVL(bmn_outcoll,0), 0 "
            sqlQuery &= "        FROM pbillmast pb "
            sqlQuery &= "        WHERE NVL(pb.bmc_cancel,'N') = 'N' AND pb.bmc_cacr = 'O' AND pb.mh_code = ? "
            sqlQuery &= "          AND NOT EXISTS (SELECT 1 FROM pbilldetl pbd WHERE pbd.bmc_slno = pb.bmc_slno AND pbd.opc_slno IS NOT NULL AND (pbd.bdc_cancel IS NULL OR pbd.bdc_cancel='N')) "
            sqlQuery &= "    ) GROUP BY pt_no "
            sqlQuery &= ") out ON out.pt_no = p.pt_no "
            sqlQuery &= "WHERE vk.vsc_mhcode = ? "
            sqlQuery &= "  AND NVL(vk.vsd_billgenerated,'N') = 'N' "
            ' A visit passes when there is no open admission, or when the visit is on the
            ' admission day or the day before it. A visit one day before admission passes because
            ' vsd_date + 1 truncates to the admission day.
            sqlQuery &= "  AND (NVL(ip.ip_no,'N') = 'N' OR TRUNC(vk.vsd_date) = TRUNC(ip.ipd_date) OR TRUNC(vk.vsd_date + 1) = TRUNC(ip.ipd_date)) "
            sqlQuery &= ") WHERE rn = 1 ORDER BY pt_no,vsd_date "
            oOleDbCommand.CommandText = sqlQuery
            ' Five ? markers, in order: advance, receipt, bill, pharmacy and the visit's
            ' vsc_mhcode. All take the same session value, so a loop adds them. Convert.ToString
            ' turns a missing session entry into "".
            For paramIndex As Integer = 1 To 5
                oOleDbCommand.Parameters.AddWithValue("MhCode" & paramIndex, Convert.ToString(HttpContext.Current.Session("hoCode")))
            Next
            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                dataTable.Load(oOleDbDataReader)
            End Using

            Return dataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing on failure, so callers must check before reading rows.
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "GetDoctorVisitDetails"

    ''' <summary>
    ''' Returns the doctor code, name and salutation for each of the patient's 'O' visit rows in the
    ''' inclusive day range. Rows are not de-duplicated, so a doctor appears once for each matching
    ''' visit.
    ''' </summary>
    Public Function GetDoctorVisitDetails(ByVal ptNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim dataTable As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim sqlQuery As String = ""
        dataTable = New DataTable

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()

            oOleDbCommand.Connection = oOleDbConnection
            sqlQuery = ""
            sqlQuery = sqlQuery & "SELECT visitdetl.Do_code, Doctor.DOC_NAME,docsal.sac_desc "
            sqlQuery = sqlQuery & "FROM visitdetl, Doctor,salutation docsal "
            ' The explicit null check is needed because VSC_CANCEL <> 'C' is unknown for a null
            ' value and would drop uncancelled rows.
            sqlQuery = sqlQuery & "WHERE visitdetl.do_code = Doctor.DO_CODE and Doctor.sa_code = docsal.sa_code and visitdetl.rpc_cacr='O' and (visitdetl.VSC_CANCEL <> 'C' or visitdetl.VSC_CANCEL is null)"
            sqlQuery = sqlQuery & "AND pt_no = ? "
            sqlQuery = sqlQuery & "AND visitdetl.vsd_date >= TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sqlQuery = sqlQuery & "AND visitdetl.vsd_date <= TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            oOleDbCommand.CommandText = sqlQuery
            ' The single ? marker binds ptNo, or "" when it is Nothing, which matches no patient.
            oOleDbCommand.Parameters.AddWithValue("PtNo", If(ptNo, ""))
            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                dataTable.Load(oOleDbDataReader)
            End Using

            Return dataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
