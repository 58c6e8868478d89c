' Reads inpatient billing data from an Oracle database through OleDb and returns it as DataTables
' or a single value. Each function makes its own AppSettings and connection, builds SQL that uses
' Oracle forms (nvl, TRUNC, TO_DATE and the (+) outer join), binds its positional parameters, and
' disposes the command and connection in Finally. Any exception is logged through
' AppSettings.SaveTextToFile and turns into a Nothing result. No state is kept between calls, so
' they can run in any order. getdmcslno returns a DISBILLMAST.DMC_SLNO value, the same key that
' ipreceiptcollection filters IPRECEIPT on.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreBusinessLayer
Partial Public Class IPAdmissionDAL

#Region "Query Functions"
    ''' <summary>
    ''' Joins two SELECTs with UNION ALL, both limited to one patient and one admission date range.
    ''' The first branch joins each admission to its bills that are not cancelled. The second leaves
    ''' DISBILLMAST out and fills the bill columns with blanks and zeros. Room allocations, advances
    ''' and refunds are all joined per admission, so their rows multiply: an admission with 2 room
    ''' allocations and 3 advances, each with one refund, gives 2 × 3 = 6 rows for each bill.
    ''' Returns Nothing if anything fails.
    ''' </summary>
    Public Function AdmissionSummary(ByVal frmVal As DateTime, ByVal ptNo As String, ByVal toVal As DateTime) As DataTable

        ' A new AppSettings per call supplies both the connection string and the error logging
        ' used in the Catch block.
        Dim CASAppSettings As New AppSettings
        Dim CmdGetData As New OleDbCommand
        Dim DBConnFE As New OleDbConnection
        Dim strSQLQueryString As String = ""
        Dim dtbData As New DataTable

        Try
            ' The connection opened here is disposed in Finally, so it is released on success, on
            ' failure and after the early Return.
            DBConnFE.ConnectionString = CASAppSettings.GetConnectionString
            DBConnFE.Open()
            CmdGetData.Connection = DBConnFE

            ' UNION ALL pairs columns by position, so the second branch must list the same number
            ' of columns in this same order with matching types. A column added here must also be
            ' added there.
            strSQLQueryString = "  SELECT SALUTATION.SAC_ALIAS,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_PTNAME,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD1,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD2,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD3,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD4,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOPHONE,   "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.IPD_DATE,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.IPD_DISC,    "
            ' The bill type comes back as text. 'C' becomes Cash, 'R' becomes Credit, and any
            ' other code, null included, becomes 'OP Credit'.
            strSQLQueryString = strSQLQueryString & "         DOCTOR.DOC_NAME,  case  "

            strSQLQueryString = strSQLQueryString & "      when   DISBILLMAST.DMC_CACR ='C'  then 'Cash' "
            strSQLQueryString = strSQLQueryString & "      when   DISBILLMAST.DMC_CACR ='R'  then 'Credit' "
            strSQLQueryString = strSQLQueryString & "   else 'OP Credit' "
            strSQLQueryString = strSQLQueryString & "     end as DMC_CACR ,DISBILLMAST.DM_NO,    "

            strSQLQueryString = strSQLQueryString & "         DISBILLMAST.DMN_NETAMT,    "
            ' gross adds the six charge columns without nvl, so a null in any one of them makes
            ' gross null. With room 1000, service 200, surgery 0, nursing 300, visit 150 and other
            ' 50, gross is 1700.
            strSQLQueryString = strSQLQueryString & "            disbillmast.dmn_room + disbillmast.dmn_service + disbillmast.dmn_surgery + disbillmast.DMN_NURSING    +  disbillmast.DMN_VISIT +  disbillmast.DMN_other gross,  "
            strSQLQueryString = strSQLQueryString & "            disbillmast.dmn_discount,  "
            strSQLQueryString = strSQLQueryString & "            disbillmast.dmn_advance,  "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PT_NO,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.IP_NO  , disbillmast.dmc_slno, disbillmast.DMN_RECVD , disbillmast.dmd_Date , disbillmast.dmc_type, case "

            ' Maps the one-letter admission status to a label. A code not listed here, or null,
            ' comes back as 'Others'. The second branch repeats this mapping, so any change must
            ' be made in both places.
            strSQLQueryString = strSQLQueryString & "          when  IPADMISS.IPC_STATUS = 'R' then 'Recovered'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'E' then 'Expired'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'Q' then 'Discharge on Request'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'U' then 'Unchanged'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS =  'D' then 'Diagnosis'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'A' then 'Absconded'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'T' then  'Autospy'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'H' then 'Transfer'"
            strSQLQueryString = strSQLQueryString & "           else 'Others' "
            ' nvl turns missing received, payable and credit amounts into 0, so callers get
            ' numbers instead of DBNull. Two of them are aliased DMN_PTPAYABLE and DMN_CREDIT
            ' rather than their FINAL column names.
            strSQLQueryString = strSQLQueryString & "               end as     IPC_STATUS,nvl(DMN_CHRECVD,0) DMN_CHRECVD, nvl(DMN_CRRECVD,0) DMN_CRRECVD, "
            strSQLQueryString = strSQLQueryString & "         nvl(DMN_FINALPTPAYABLE,0) DMN_PTPAYABLE, nvl(DMN_FINALCREDIT,0)DMN_CREDIT, "

            ' These four columns are selected a second time. Both branches keep them in the same
            ' positions.
            strSQLQueryString = strSQLQueryString & "         ipadmiss.pt_no,  "
            strSQLQueryString = strSQLQueryString & "            salutation.sac_alias,  "
            strSQLQueryString = strSQLQueryString & "            ipadmiss.ptc_ptname,  "
            strSQLQueryString = strSQLQueryString & "            doctor.doc_name,  "
            strSQLQueryString = strSQLQueryString & "            BED.BDC_NO,    "
            strSQLQueryString = strSQLQueryString & "         NURSTATION.NSC_ALIAS,    "
            ' Room occupant code 'P' gives Patient and 'B' gives By Stander. This CASE has no
            ' ELSE, so any other code gives null.
            strSQLQueryString = strSQLQueryString & "         case    "
            strSQLQueryString = strSQLQueryString & "    when  RMALL.RMC_OCCUPBY ='P'  then 'Patient' "
            strSQLQueryString = strSQLQueryString & "    when  RMALL.RMC_OCCUPBY ='B'  then 'By Stander' "
            strSQLQueryString = strSQLQueryString & "     end as   RMC_OCCUPBY  ,RMALL.RMD_OCCUPDATE,  "
            strSQLQueryString = strSQLQueryString & "           RMALL.RMD_releseDATE, "
            ' dte counts whole days in a room. TRUNC drops the time of day first, so an occupation
            ' at 22:00 on the 10th released at 08:00 on the 12th gives 12 − 10 = 2. A null release
            ' date gives a null dte.
            strSQLQueryString = strSQLQueryString & "            TRUNC(RMALL.RMD_releseDATE)- TRUNC(RMALL.RMD_OCCUPDATE) dte , "
            ' The literal columns 'Advance' and 'Refund' both carry the alias ind. Each one labels
            ' the group of advance or refund columns that follows it.
            strSQLQueryString = strSQLQueryString & "               'Advance' ind ,  "

            ' Each advance of the admission that is not cancelled yields its own row, with its
            ' date, number, amount and reference.
            strSQLQueryString = strSQLQueryString & "            IPADVANCE.ARD_DATE arddate,    "
            strSQLQueryString = strSQLQueryString & "         IPADVANCE.AR_NO arno,    "
            strSQLQueryString = strSQLQueryString & "         IPADVANCE.ARN_AMOUNT  arnamt, ipadvance.arc_ref arcref, "
            strSQLQueryString = strSQLQueryString & "         'Refund' ind ,  "

            strSQLQueryString = strSQLQueryString & "            ipreceipt.irD_DATE irddate,    "
            strSQLQueryString = strSQLQueryString & "         ipreceipt.ir_NO irno,    "
            ' The refund amount is balance plus refunded cheque plus refunded card, each through
            ' nvl. So 500 + null + 250 gives 750, and a row with no matching receipt gives 0
            ' rather than null.
            strSQLQueryString = strSQLQueryString & "         nvl(ipreceipt.irn_balance,0) + nvl(ipreceipt.IRN_REFCHEQ,0) + nvl(ipreceipt.IRN_REFCARD,0)  amt  "
            ' The tables are joined with commas, and every join condition is in the WHERE clause
            ' below.
            strSQLQueryString = strSQLQueryString & "    FROM IPADMISS,    "
            strSQLQueryString = strSQLQueryString & "         SALUTATION,    "
            strSQLQueryString = strSQLQueryString & "         DOCTOR,    "
            strSQLQueryString = strSQLQueryString & "         DISBILLMAST, "
            strSQLQueryString = strSQLQueryString & "          RMALL,    "
            strSQLQueryString = strSQLQueryString & "         BED,    "
            strSQLQueryString = strSQLQueryString & "         NURSTATION   , "
            strSQLQueryString = strSQLQueryString & "          IPADVANCE, "
            strSQLQueryString = strSQLQueryString & "         ipreceipt "
            ' These are inner joins. An admission with no matching salutation, doctor, room
            ' allocation, bed or nursing station drops out of the result entirely.
            strSQLQueryString = strSQLQueryString & "   WHERE ( SALUTATION.SA_CODE = IPADMISS.SA_CODE ) and   "
            strSQLQueryString = strSQLQueryString & "         ( DOCTOR.DO_CODE = IPADMISS.DO_CODE ) and   "
            strSQLQueryString = strSQLQueryString & "         ( IPADMISS.ip_no = DISBILLMAST.ip_no) and       "
            strSQLQueryString = strSQLQueryString & "                 ( BED.BD_CODE = RMALL.BD_CODE ) and "
            strSQLQueryString = strSQLQueryString & "                  ( NURSTATION.NS_CODE = BED.NS_CODE ) and "
            strSQLQueryString = strSQLQueryString & "                  ( rmall.ip_no = ipadmiss.ip_no) and "
            strSQLQueryString = strSQLQueryString & "                   ( ipadmiss.sa_code = salutation.sa_code) and  "
            strSQLQueryString = strSQLQueryString & "            ( ipadmiss.do_code = doctor.do_code) and  "
            strSQLQueryString = strSQLQueryString & "            rmall.ip_no = IPADMISS.IP_NO AND "
            ' Refund receipts link to an advance through the advance's ar_slno. The (+) terms,
            ' together with the dmc_type 'A' condition, keep an advance row even when it has no
            ' such receipt.
            strSQLQueryString = strSQLQueryString & "               ipreceipt.dmc_slno(+) = ipadvance.ar_slno and "
            ' The (+) keeps admissions that have no advance, and their advance and refund columns
            ' come back null. The "ARC_CANCEL is null" and "irc_cancel is null" tests carry (+)
            ' too, so a cancelled advance or refund drops only its own columns.
            strSQLQueryString = strSQLQueryString & "            IPADVANCE.IP_NO (+)= IPADMISS.IP_NO  and "
            strSQLQueryString = strSQLQueryString & "              ipreceipt.irc_cancel(+) is null and "
            strSQLQueryString = strSQLQueryString & "            ipreceipt.dmc_type(+) = 'A' and  "
            strSQLQueryString = strSQLQueryString & "         ( IPADVANCE.ARC_CANCEL(+) is null ) and "
            ' The date range runs from frmVal at 00:00:00 to toVal at 23:59:59, so the whole last
            ' day is included and any time part of either argument is ignored. The invariant
            ' culture makes ToString give digits and slashes that match the 'dd/mm/yyyy' mask,
            ' whatever the server culture is.
            strSQLQueryString = strSQLQueryString & "        IPADMISS.IPD_DATE between TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                                                    "', 'dd/mm/yyyy') AND   "
            strSQLQueryString = strSQLQueryString & "       TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and "
            ' This first ? takes the first parameter added. Only bills whose dmc_cancel is null
            ' take part.
            strSQLQueryString = strSQLQueryString & "       ipadmiss.pt_no = ?  and disbillmast.dmc_cancel is null "
            ' UNION ALL keeps every row of both branches, duplicates included.
            strSQLQueryString = strSQLQueryString & "union all "
            ' The second branch has no DISBILLMAST, so it also returns admissions that have no
            ' bill row.
            strSQLQueryString = strSQLQueryString & " SELECT SALUTATION.SAC_ALIAS,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_PTNAME,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD1,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD2,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD3,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOADD4,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PTC_LOPHONE,   "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.IPD_DATE,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.IPD_DISC,    "
            strSQLQueryString = strSQLQueryString & "         DOCTOR.DOC_NAME,    "
            ' These placeholders keep the column count and types in line with the first branch: ''
            ' for text, 0 for amounts and NULL for the bill date.
            strSQLQueryString = strSQLQueryString & "         '' DMC_CACR,    "
            strSQLQueryString = strSQLQueryString & "         '' DM_NO,    "
            strSQLQueryString = strSQLQueryString & "         0 DMN_NETAMT,    "
            strSQLQueryString = strSQLQueryString & "            0 gross,  "
            strSQLQueryString = strSQLQueryString & "            0 dmn_discount,  "
            strSQLQueryString = strSQLQueryString & "            0 dmn_advance,  "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.PT_NO,    "
            strSQLQueryString = strSQLQueryString & "         IPADMISS.IP_NO  , '' dmc_slno, 0 DMN_RECVD , NULL dmd_Date , '' dmc_type, case"
            strSQLQueryString = strSQLQueryString & "          when  IPADMISS.IPC_STATUS = 'R' then 'Recovered'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'E' then 'Expired'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'Q' then 'Discharge on Request'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'U' then 'Unchanged'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS =  'D' then 'Diagnosis'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'A' then 'Absconded'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'T' then  'Autospy'"
            strSQLQueryString = strSQLQueryString & "           when IPADMISS.IPC_STATUS = 'H' then 'Transfer'"
            strSQLQueryString = strSQLQueryString & "           else 'Others' "
            strSQLQueryString = strSQLQueryString & "           end as IPC_STATUS,0 DMN_CHRECVD, 0 DMN_CRRECVD, "
            strSQLQueryString = strSQLQueryString & "         0 DMN_PTPAYABLE, 0 DMN_CREDIT, "

            strSQLQueryString = strSQLQueryString & "         ipadmiss.pt_no,  "
            strSQLQueryString = strSQLQueryString & "            salutation.sac_alias,  "
            strSQLQueryString = strSQLQueryString & "            ipadmiss.ptc_ptname,  "
            strSQLQueryString = strSQLQueryString & "            doctor.doc_name,  "
            strSQLQueryString = strSQLQueryString & "            BED.BDC_NO,    "

            strSQLQueryString = strSQLQueryString & "         NURSTATION.NSC_ALIAS,    "
            strSQLQueryString = strSQLQueryString & "     case  "
            strSQLQueryString = strSQLQueryString & "    when  RMALL.RMC_OCCUPBY ='P'  then 'Patient' "
            strSQLQueryString = strSQLQueryString & "    when  RMALL.RMC_OCCUPBY ='B'  then 'By Stander' "
            strSQLQueryString = strSQLQueryString & "     end as   RMC_OCCUPBY  ,RMALL.RMD_OCCUPDATE,  "
            strSQLQueryString = strSQLQueryString & "           RMALL.RMD_releseDATE, "
            strSQLQueryString = strSQLQueryString & "               TRUNC(RMALL.RMD_releseDATE)- TRUNC(RMALL.RMD_OCCUPDATE) dte , "
            strSQLQueryString = strSQLQueryString & "               'Advance' ind ,  "
            strSQLQueryString = strSQLQueryString & "            IPADVANCE.ARD_DATE arddate,    "
            strSQLQueryString = strSQLQueryString & "         IPADVANCE.AR_NO arno,    "
            strSQLQueryString = strSQLQueryString & "         IPADVANCE.ARN_AMOUNT  arnamt, ipadvance.arc_ref arcref, "
            strSQLQueryString = strSQLQueryString & "         'Refund' ind ,  "
            strSQLQueryString = strSQLQueryString & "            ipreceipt.irD_DATE irddate,    "
            strSQLQueryString = strSQLQueryString & "         ipreceipt.ir_NO irno,    "
            strSQLQueryString = strSQLQueryString & "         nvl(ipreceipt.irn_balance,0) + nvl(ipreceipt.IRN_REFCHEQ,0) + nvl(ipreceipt.IRN_REFCARD,0)  amt  "
            strSQLQueryString = strSQLQueryString & "    FROM IPADMISS,    "
            strSQLQueryString = strSQLQueryString & "         SALUTATION,    "
            strSQLQueryString = strSQLQueryString & "         DOCTOR, "
            strSQLQueryString = strSQLQueryString & "         RMALL,    "
            strSQLQueryString = strSQLQueryString & "         BED,    "
            strSQLQueryString = strSQLQueryString & "         NURSTATION   , "
            strSQLQueryString = strSQLQueryString & "         IPADVANCE, "
            strSQLQueryString = strSQLQueryString & "         ipreceipt "
            strSQLQueryString = strSQLQueryString & "   WHERE ( SALUTATION.SA_CODE = IPADMISS.SA_CODE ) and   "
            strSQLQueryString = strSQLQueryString & "         ( DOCTOR.DO_CODE = IPADMISS.DO_CODE ) and    "
            strSQLQueryString = strSQLQueryString & "         ( BED.BD_CODE = RMALL.BD_CODE ) and   "
            strSQLQueryString = strSQLQueryString & "         ( NURSTATION.NS_CODE = BED.NS_CODE )    and  "
            strSQLQueryString = strSQLQueryString & "            ( rmall.ip_no = ipadmiss.ip_no) and  "
            strSQLQueryString = strSQLQueryString & "            ( ipadmiss.sa_code = salutation.sa_code) and  "
            strSQLQueryString = strSQLQueryString & "            ( ipadmiss.do_code = doctor.do_code) and  "
            strSQLQueryString = strSQLQueryString & "            rmall.ip_no = ipadmiss.ip_no AND        "
            strSQLQueryString = strSQLQueryString & "            ipreceipt.dmc_slno(+) = ipadvance.ar_slno and "
            strSQLQueryString = strSQLQueryString & "            IPADVANCE.IP_NO (+)= IPADMISS.IP_NO  and "
            strSQLQueryString = strSQLQueryString & "            ipreceipt.irc_cancel(+) is null and "
            strSQLQueryString = strSQLQueryString & "            ipreceipt.dmc_type(+) = 'A' and  "
            strSQLQueryString = strSQLQueryString & "         ( IPADVANCE.ARC_CANCEL(+) is null ) and "
            strSQLQueryString = strSQLQueryString & "           IPADMISS.IPD_DATE between TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                                                    "', 'dd/mm/yyyy') AND   "
            strSQLQueryString = strSQLQueryString & "           TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and "
            ' The second ? filters on the patient again. The last condition keeps only admissions
            ' whose own dmc_slno column is null.
            strSQLQueryString = strSQLQueryString & "          ipadmiss.pt_no = ? and ipadmiss.dmc_slno is null "

            CmdGetData.CommandText = strSQLQueryString
            ' OleDb matches ? markers by position, not by name, so ptNo is added once for each ?
            ' in the order they appear. A null ptNo is sent as an empty string instead of DBNull.
            CmdGetData.Parameters.AddWithValue("?", If(ptNo, ""))
            CmdGetData.Parameters.AddWithValue("?", If(ptNo, ""))

            ' DataTable.Load builds the columns from the reader's schema and reads every row. The
            ' reader is closed before the connection is disposed in Finally.
            Using dtrResults As OleDbDataReader = CmdGetData.ExecuteReader()
                dtbData.Load(dtrResults)
            End Using

            Return dtbData

        Catch ex As Exception


            ' The log entry records the class name, method name, exception message and the current
            ' request's RawUrl. The exception object itself is passed along too.
            CASAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " _
                                          & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure gives Nothing, while a query that matches no rows gives an empty DataTable.
            ' Callers need to tell these two cases apart.
            Return Nothing
        Finally
            ' Finally also runs after the Return statements above, so both objects are disposed on
            ' every path.
            CmdGetData.Dispose()
            DBConnFE.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the payments against one bill serial number as a single table. IPRECEIPT receipts
    ''' whose type is not 'A' are combined with RECPCOLLECTIONdetl rows of module 'IPC'. The
    ''' result's column names come from the first SELECT, so the second branch's values land by
    ''' position: RC_NO under IR_NO, RCD_DATE under ird_Date, RDN_DISCOUNT under cediscout,
    ''' RCN_AMOUNT under crcoll, RCN_DISPUT under dispute and RsN_tds under tds.
    ''' </summary>
    Public Function ipreceiptcollection(ByVal dmcslno As String) As DataTable

        Dim CASAppSettings As New AppSettings
        Dim CmdGetData As New OleDbCommand
        Dim DBConnFE As New OleDbConnection
        Dim strSQLQueryString As String = ""
        Dim dtbData As New DataTable

        Try
            DBConnFE.ConnectionString = CASAppSettings.GetConnectionString
            DBConnFE.Open()
            CmdGetData.Connection = DBConnFE

            ' Every amount is wrapped in nvl, so each numeric column is a number even when the
            ' stored value is null.
            strSQLQueryString = " SELECT IPRECEIPT.IR_NO, ipreceipt.ird_Date,    "
            strSQLQueryString = strSQLQueryString & "       nvl(IPRECEIPT.IRN_AMOUNT,0) IRN_AMOUNT,    "
            strSQLQueryString = strSQLQueryString & "       nvl(IPRECEIPT.IRN_CHEQUE,0) IRN_CHEQUE,    "
            strSQLQueryString = strSQLQueryString & "       nvl(IPRECEIPT.IRN_CARD,0) IRN_CARD,    "
            strSQLQueryString = strSQLQueryString & "       nvl(IPRECEIPT.IRN_BALANCE,0)IRN_BALANCE,    "
            strSQLQueryString = strSQLQueryString & "       nvl(IPRECEIPT.IRN_REFCHEQ,0) IRN_REFCHEQ, nvl(IRN_REFCARD,0) IRN_REFCARD,    "
            ' Receipts carry no collection discount, credit collection, dispute or TDS figures.
            ' These zero columns hold the places that the second branch fills.
            strSQLQueryString = strSQLQueryString & "       nvl(IPRECEIPT.IRN_DISCOUNT,0) IRN_DISCOUNT, 0.00 cediscout , 0.00 crcoll, 0.00 dispute,0.00 tds, "
            strSQLQueryString = strSQLQueryString & "       PATIENT.PT_NO  "
            strSQLQueryString = strSQLQueryString & "     FROM IPRECEIPT, PATIENT "
            strSQLQueryString = strSQLQueryString & "WHERE ( IPRECEIPT.dmc_slno = ? ) and "
            ' A null cancel flag counts as 'N', so only rows with a null or 'N' flag are kept.
            strSQLQueryString = strSQLQueryString & "         nvl(ipreceipt.irc_Cancel, 'N') = 'N' and "
            ' The <> test is never true for a null dmc_type, so receipts with no type are left out
            ' along with type 'A'.
            strSQLQueryString = strSQLQueryString & "         (ipreceipt.dmc_type <>'A') and "
            strSQLQueryString = strSQLQueryString & "         PATIENT.PT_NO = IPRECEIPT.PT_NO  "

            strSQLQueryString = strSQLQueryString & "union all "
            ' The receipt amount columns are set to 0.00 here. The collection's own figures go
            ' into the last four amount positions.
            strSQLQueryString = strSQLQueryString & "SELECT RC_NO, RCD_DATE,0.00 IRN_AMOUNT,0.00 IRN_CHEQUE,0.00 IRN_CARD,    "
            strSQLQueryString = strSQLQueryString & "       0.00 IRN_BALANCE,0.00 IRN_REFCHEQ,0.00 IRN_REFCARD,  0.00 dis, "
            strSQLQueryString = strSQLQueryString & "       nvl(RDN_DISCOUNT,0) ,nvl(RCN_AMOUNT,0) crcoll, nvl(RCN_DISPUT,0)dispute,nvl(RsN_tds,0)tds, "
            strSQLQueryString = strSQLQueryString & "         PATIENT.PT_NO  "
            strSQLQueryString = strSQLQueryString & "FROM RECPCOLLECTIONdetl , PATIENT  "
            ' MODULESLNO gets the same bill serial number through the second parameter. Rows with
            ' a cancel flag other than null or 'N' are left out.
            strSQLQueryString = strSQLQueryString & "WHERE ( MODULESLNO  = ?  )" & _
                                                    "  and nvl(RCC_CANCEL,'N') = 'N' and MODULES = 'IPC' and  " & _
                                                    " PATIENT.PT_NO =  RECPCOLLECTIONdetl .PT_NO  "
            CmdGetData.CommandText = strSQLQueryString
            ' The same value is added twice, once for each ? in order of appearance.
            CmdGetData.Parameters.AddWithValue("?", If(dmcslno, ""))
            CmdGetData.Parameters.AddWithValue("?", If(dmcslno, ""))

            Using dtrResults As OleDbDataReader = CmdGetData.ExecuteReader()
                dtbData.Load(dtrResults)
            End Using

            Return dtbData

        Catch ex As Exception


            CASAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " _
                                          & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdGetData.Dispose()
            DBConnFE.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the highest DMC_SLNO among all of a patient's bills, with no filter on cancellation.
    ''' If the patient has no bills, MAX returns NULL, CStr of DBNull.Value throws, and the method
    ''' logs the error and returns Nothing.
    ''' </summary>
    Public Function getdmcslno(ByVal patno As String) As String

        Dim CASAppSettings As New AppSettings
        Dim CmdGetData As New OleDbCommand
        Dim DBConnFE As New OleDbConnection
        Dim objScalar As String
        Dim strSQLQueryString As String = ""
        ' CBGrn is the connection this method actually opens and uses for the query.
        Dim CBGrn As New OleDbConnection

        Try
            CBGrn.ConnectionString = CASAppSettings.GetConnectionString
            CBGrn.Open()
            CmdGetData.Connection = CBGrn

            strSQLQueryString = " select max(DISBILLMAST.DMC_SLNO) from disbillmast where DISBILLMAST.PT_NO=? "
            CmdGetData.CommandText = strSQLQueryString
            CmdGetData.Parameters.AddWithValue("?", If(patno, ""))
            ' ExecuteScalar reads the first column of the first row, which is the MAX value here.
            objScalar = CStr(CmdGetData.ExecuteScalar())
            ' The connection is closed before returning, and Finally disposes it again on every
            ' path.
            CBGrn.Close()
            Return objScalar
        Catch ex As Exception
            ' The error is logged with the same message format as the other methods, then control
            ' passes through Finally to the Return Nothing below.
            CASAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
              System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " _
              & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            CBGrn.Dispose()
        Finally
            CBGrn.Dispose()
            CmdGetData.Dispose()
        End Try
        ' This line is reached only after an exception, so a failed lookup gives Nothing.
        Return Nothing
    End Function
#End Region
End Class
