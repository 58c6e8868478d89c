' Data-access functions of IPAdmissionDAL that read from and write to an Oracle database through
' OLE DB. Each function opens its own connection from AppSettings.GetConnectionString, runs its
' statements with positional ? parameters, and disposes the command and connection in Finally.
' Errors are logged through SaveTextToFile; the function then returns Nothing, or False for the
' doctor transfer. The functions cover pending bills from five billing tables, the latest visit
' date, canteen and pastry items for an admission, a doctor-transfer record, and currency lookups.
' They share no state and can be called in any order.
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports Cylaza.Sysatro.CAS.DALFactory
Imports System.Data.OleDb
Imports System.Data.Common

Partial Public Class IPAdmissionDAL


    ''' <summary>
    ''' Function to Get Pending Bills 
    ''' </summary>
    ''' <param name="frmVal"></param>
    ''' <param name="patNo"></param>
    ''' <param name="toVal"></param>
    Public Function pendingbills(ByVal frmVal As Date, ByVal patNo As String, ByVal toVal As Date) As Data.DataTable

        ' The result is one UNION ALL query over five bill tables, each joined to PATIENT and
        ' SALUTATION. Every branch keeps only bills that are not cancelled, that fall in the date
        ' range, and that belong to patNo.
        Dim appSettings As New AppSettings
        Dim dataTable As Data.DataTable
        Dim oleDbConnection As OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        oleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        dataTable = New DataTable

        Try

            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            ' In a UNION ALL the result columns take their names from this first branch. Rows of
            ' every type are therefore read as typ, DM_NO, DMD_DATE, GROSS, DMN_DISCOUNT,
            ' DMN_NETAMT, DMN_ADVANCE, DMN_PTPAYABLE, DMN_CHRECVD, pattdue, DMN_CREDIT,
            ' DMN_CRRECVD, crdue and Tax.
            sSql = " SELECT 'IP' typ,DM_NO,DMD_DATE, PATIENT.PT_NO, SALUTATION.SAC_ALIAS, PATIENT.PTC_PTNAME, PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3, PATIENT.PTC_LOADD4, PATIENT.PTC_LOPHONE,             "
            ' NVL turns a missing charge into 0, so GROSS is the sum of the charges that are
            ' present. For example, room 1000 and service 500 with the other five null gives 1500.
            sSql = sSql & "    ( nvl(DMN_ROOM,0) + nvl(DMN_SERVICE,0) + nvl(DMN_SURGERY,0) + nvl(DMN_NURSING,0) + nvl(DMN_VISIT,0) +  "
            sSql = sSql & "    nvl(DMN_OTHER,0) + nvl(DMN_PART,0) ) GROSS, "
            sSql = sSql & "    nvl(DMN_DISCOUNT,0)DMN_DISCOUNT, nvl(DMN_NETAMT,0)DMN_NETAMT , "
            sSql = sSql & "    nvl(DMN_ADVANCE,0) DMN_ADVANCE,  "
            sSql = sSql & "    nvl(DMN_FINALPTPAYABLE,0)DMN_PTPAYABLE, "
            sSql = sSql & "    nvl(DMN_CHRECVD,0) DMN_CHRECVD , "
            ' The patient due is the final payable less what was received. For example, 1200
            ' payable and 800 received leaves 400.
            sSql = sSql & "    nvl(DMN_FINALPTPAYABLE,0) - nvl(DMN_CHRECVD,0) pattdue, "
            sSql = sSql & "    nvl(DMN_FINALCREDIT,0)DMN_CREDIT, "
            sSql = sSql & "    nvl(DMN_CRRECVD,0)DMN_CRRECVD,  "
            sSql = sSql & "    nvl(DMN_FINALCREDIT,0) - nvl(DMN_CRRECVD,0) crdue,NVL(DMN_SALESTAXCH,0) + NVL(DMN_SALESTAXCR,0) Tax "
            sSql = sSql & "      FROM DISBILLMAST, PATIENT,    "
            sSql = sSql & "        SALUTATION   "
            sSql = sSql & "  WHERE ( PATIENT.PT_NO =DISBILLMAST.PT_NO) AND "
            ' Both ends are formatted with the invariant culture and padded to whole days, so the
            ' range runs from midnight on frmVal to 23:59:59 on toVal. The same four branches
            ' below repeat this pattern.
            sSql = sSql & "       (NVL(DMC_CANCEL,'N') = 'N') AND DMD_DATE BETWEEN TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "                                  AND TO_DATE ('" & toVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND ( SALUTATION.SA_CODE = PATIENT.SA_CODE )                                              "
            sSql = sSql & "                                                and   "
            ' This is the first of five ? markers, one per branch, and all five bind to the same
            ' patient number.
            sSql = sSql & "         ( PATIENT.pt_no = ? )         "
            sSql = sSql & "UNION ALL "
            ' Pharmacy rows, like the three branches after them, are limited to BMC_CACR = 'R'.
            ' The IP branch has no such filter.
            sSql = sSql & "SELECT  'PHARMACY' typ,    BM_NO,BMD_DATE,PATIENT.PT_NO,SALUTATION.SAC_ALIAS,PATIENT.PTC_PTNAME,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2,PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4,PATIENT.PTC_LOPHONE,                "
            sSql = sSql & "    BMN_GRAMT GROSS,BMN_DISAMT,    BMN_NETAMT,nvl(BMN_ADVAMOUNT,0) BMN_ADVAMOUNT , "
            sSql = sSql & "    nvl(PBILLMAST.RPN_FINALPTPAYABLE,0)  RPN_PTPAYABLE, "
            sSql = sSql & "    ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) )CHRECVD , "
            sSql = sSql & "    nvl(RPN_FINALPTPAYABLE,0) - ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) ) pattdue, "
            sSql = sSql & "    nvl(BMN_CREDIT,0)+NVL(BMN_SALETAXCR,0)BMN_CREDIT, "
            sSql = sSql & "    ( nvl(bmn_outcoll,0) - ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) ) ) COLLECTED, "
            ' The credit due is credit plus credit-side tax, less the outstanding collection net
            ' of cash, cheque and card. For example, with credit 500, tax 20, outcoll 700 and 400
            ' paid in cash, the credit due is 520 - (700 - 400) = 220.
            sSql = sSql & "    (nvl(BMN_CREDIT,0)+NVL(BMN_SALETAXCR,0)) - ( nvl(bmn_outcoll,0) - ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) ) )crdue,NVL(BMN_SALETAXCH,0) +NVL(BMN_SALETAXCR,0) Tax  "
            sSql = sSql & "  FROM PBILLMAST, PATIENT,    "
            sSql = sSql & "        SALUTATION   "
            sSql = sSql & "  WHERE  (PATIENT.PT_NO = PBILLMAST.PT_NO) AND "
            sSql = sSql & "      (NVL(BMC_CANCEL,'N') = 'N') AND "
            sSql = sSql & "     (BMC_CACR = 'R') AND "
            sSql = sSql & "        BMD_DATE  BETWEEN TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "                                  AND TO_DATE ('" & toVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND ( SALUTATION.SA_CODE = PATIENT.SA_CODE ) and   "
            sSql = sSql & "         ( PATIENT.pt_no = ? ) "
            sSql = sSql & "union all "
            ' Consolidated rows come from opbillmast. In this branch the credit collected is
            ' OPN_RECVD minus cash, cheque and card.
            sSql = sSql & "SELECT 'Consolidate' typ,OP_NO,OPD_DATE,PATIENT.PT_NO,SALUTATION.SAC_ALIAS,PATIENT.PTC_PTNAME,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2,PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4,PATIENT.PTC_LOPHONE,                "
            sSql = sSql & "    OPN_GROSS GROSS,OPN_DISCOUNT, OPN_NETAMT,nvl(OPN_ADVANCE,0) , "
            sSql = sSql & "    nvl(RPN_PTPAYABLE,0)  PTPAYABLE, "
            sSql = sSql & "    ( nvl(OPN_CASH,0) + nvl(OPN_CHEQUE,0) + nvl(OPN_CARD,0) ) collected, "
            sSql = sSql & "    nvl(RPN_PTPAYABLE,0) - ( nvl(OPN_CASH,0) + nvl(OPN_CHEQUE,0) + nvl(OPN_CARD,0) ) patdue, "
            sSql = sSql & "    nvl(OPN_CREDIT,0) OPN_CREDIT,   "
            sSql = sSql & "    nvl(OPN_RECVD,0) - ( nvl(OPN_CASH,0) + nvl(OPN_CHEQUE,0) + nvl(OPN_CARD,0)) crCOLLECTED, "
            sSql = sSql & "    (nvl(OPN_CREDIT,0) - ( nvl(OPN_RECVD,0) - ( nvl(OPN_CASH,0) + nvl(OPN_CHEQUE,0) + nvl(OPN_CARD,0))) ) crdue,NVL(OPN_SALETAXCH,0) +NVL(OPN_SALETAXCR,0) Tax "
            sSql = sSql & "  FROM opbillmast, PATIENT,    "
            sSql = sSql & "        SALUTATION   "
            sSql = sSql & "  WHERE (PATIENT.PT_NO = opbillmast.PT_NO)AND "
            sSql = sSql & "      (NVL(OPN_CANCEL,'N') = 'N') AND "
            sSql = sSql & "      (OPC_CACR = 'R') AND "
            sSql = sSql & "        OPD_DATE  BETWEEN  TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "                                  AND TO_DATE ('" & toVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND ( SALUTATION.SA_CODE = PATIENT.SA_CODE ) and   "
            sSql = sSql & "         ( PATIENT.pt_no = ?) "
            sSql = sSql & "union all "
            sSql = sSql & "    SELECT 'OP' typ,RP_NO,RPD_DATE,PATIENT.PT_NO,  SALUTATION.SAC_ALIAS,PATIENT.PTC_PTNAME,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2,PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4,PATIENT.PTC_LOPHONE,                "
            ' Receipts carry no advance column, so the literal 0.00 keeps this branch's column
            ' count and position in line with the others.
            sSql = sSql & "    RPN_GROAMT GROSS,RPN_DISAMT,RPN_NETAMT,0.00 advance, "
            sSql = sSql & "    nvl(RPN_PTPAYABLE,0)  PTPAYABLE, "
            sSql = sSql & "    ( nvl(RPN_CASH,0) + nvl(RPN_CHEQUE,0) + nvl(RPN_CARD,0) ) collected, "
            sSql = sSql & "    nvl(RPN_PTPAYABLE,0) - ( nvl(RPN_CASH,0) + nvl(RPN_CHEQUE,0) + nvl(RPN_CARD,0) ) patdue, "
            sSql = sSql & "    nvl(RPN_CREDIT,0) RPN_CREDIT,   "
            sSql = sSql & "    nvl(RPN_OUTCOLL,0) COLLECTED, "
            sSql = sSql & "    (nvl(RPN_CREDIT,0) - nvl(RPN_OUTCOLL, 0)) crdue,NVL(RPN_TOTTAXCH,0) + NVL(RPN_TOTTAXCR,0) Tax "
            sSql = sSql & "  FROM RECEIPTMAST, PATIENT,    "
            sSql = sSql & "        SALUTATION   "
            sSql = sSql & "  WHERE  (PATIENT.PT_NO = RECEIPTMAST.PT_NO) AND "
            sSql = sSql & "      (NVL(RPC_CANCEL,'N') = 'N') AND "
            sSql = sSql & "      (RPC_CACR = 'R') AND "
            sSql = sSql & "        RPD_DATE  BETWEEN  TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "                                  AND TO_DATE ('" & toVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND ( SALUTATION.SA_CODE = PATIENT.SA_CODE ) and   "
            sSql = sSql & "         ( PATIENT.pt_no = ? ) "
            sSql = sSql & "union all "
            ' Lab rows come from BILLMAST and compute collected and credit due the same way as the
            ' pharmacy branch.
            sSql = sSql & " SELECT 'LAB' typ, BM_NO, BMD_DATE,PATIENT.PT_NO,SALUTATION.SAC_ALIAS,PATIENT.PTC_PTNAME,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2,PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4,PATIENT.PTC_LOPHONE,                 "
            sSql = sSql & "     BMN_GROAMT GROSS, BMN_DISAMT, BMN_NETAMT,BMN_ADVAMOUNT,  "
            sSql = sSql & "     nvl(RPN_PTPAYABLE,0)PTPAYABLE,   "
            sSql = sSql & "     ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) )  collected, "
            sSql = sSql & "     nvl(RPN_PTPAYABLE,0) -  ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) ) patdue, "
            sSql = sSql & "      nvl(BMN_CREDIT,0) BMN_CREDIT, "
            sSql = sSql & "     ( nvl(BMN_OUTCOLL,0) - ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) ) )BMN_OUTCOLL, "
            sSql = sSql & "     (nvl(BMN_CREDIT,0)- (nvl(BMN_OUTCOLL,0) - ( nvl(BMN_CASH,0) + nvl(BMN_CHEQUE,0) + nvl(BMN_CARD,0) ) )) CRDUE,NVL(BMN_TOTTAXCH,0) + NVL(BMN_TOTTAXCR,0) Tax "
            sSql = sSql & "  FROM BILLMAST, PATIENT,    "
            sSql = sSql & "        SALUTATION   "
            sSql = sSql & "  WHERE(PATIENT.PT_NO = BILLMAST.PT_NO) AND "
            sSql = sSql & "      (NVL(BMC_CANCEL,'N') = 'N') AND "
            sSql = sSql & "     (BMC_CACR = 'R') AND "
            sSql = sSql & "        BMD_DATE  BETWEEN  TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "                                  AND TO_DATE ('" & toVal.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND ( SALUTATION.SA_CODE = PATIENT.SA_CODE ) and   "
            sSql = sSql & "         ( PATIENT.pt_no = ? ) "
            ' The result is sorted by position: bill type first, then bill date, then bill number.
            sSql = sSql & "  ORDER BY 1,3,2 "
            oleDbCommand.CommandText = sSql
            ' OLE DB binds ? markers by position, so one value is added for each of the five
            ' branches. A null patNo binds as an empty string.
            For iParam As Integer = 1 To 5
                oleDbCommand.Parameters.AddWithValue("?", If(patNo, ""))
            Next
            ' The reader is closed by Using once Load has copied every row into the table.
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dataTable.Load(oleDbDataReader)
            End Using
            Return dataTable


        Catch ex As Exception
            ' Callers receive Nothing rather than an empty table when the query fails.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in Try as well, so the connection is released on both
            ' success and failure.
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function


    Public Function GetMaxVisitDate(ByVal Ptno As String) As String
        Dim appSettings As New AppSettings
        Dim oleDbConnection As OleDbConnection = New OleDbConnection
        Dim oleDbCommand As OleDbCommand = New OleDbCommand
        Dim sSql As String = ""

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            Dim sVisitDate As String = ""

            ' 'MM' is the month and 'mi' is minutes in Oracle formats, so the value reads
            ' day/month/year with a 24-hour time.
            sSql = " select to_char(max(vsd_date),'dd/MM/yyyy hh24:mi:ss')vsd_date from visitmast where pt_no=? "
            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(Ptno, ""))
            ' With no visit rows, max() yields a single NULL, and Convert.ToString turns the
            ' DBNull into an empty string. The method therefore returns "" rather than Nothing
            ' when the patient has no visits.
            sVisitDate = Convert.ToString(oleDbCommand.ExecuteScalar)
            oleDbConnection.Close()
            Return sVisitDate


        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned only on an exception, which separates a failure from the ""
            ' returned when there is no visit.
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try


    End Function


    Public Function ipCanteenBillDetails(ByVal Ipno As String) As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbCommand As New OleDbCommand
        Dim oleDbConnection As New OleDbConnection
        Dim sSql As String = ""
        Dim dataTable As New DataTable
        Dim pastryConStr As String = ""

        Try


            ' The setting value is put, as it stands, in front of the three pastry table names
            ' further down.
            pastryConStr = appSettings.GetPastryUser

            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            ' The union is wrapped in an outer SELECT so that the ORDER BY can refer to the
            ' CMD_DATE alias shared by both branches.
            sSql = sSql & "SELECT * FROM (SELECT fooditem.FI_CODE, "
            sSql = sSql & "  fooditem.FIC_DESC, "
            sSql = sSql & "  ipadmiss.ptc_ptname, "
            sSql = sSql & "  ipadmiss.PT_NO, "
            sSql = sSql & "  canbillmast.CM_NO, "
            sSql = sSql & "  canbillmast.CMN_GROSS, "
            sSql = sSql & "  TO_CHAR(canbillmast.CMD_DATE,'dd/MM/yyyy') CMD_DATE, "
            sSql = sSql & "  canbilldetl.CDN_QTY, "
            sSql = sSql & "  canbilldetl.CDN_RATE, "
            sSql = sSql & "  doctor.doc_name "
            sSql = sSql & "FROM canbillmast, "
            sSql = sSql & "  canbilldetl, "
            sSql = sSql & "  fooditem, "
            sSql = sSql & "  ipadmiss, "
            sSql = sSql & "  doctor "
            sSql = sSql & "WHERE canbillmast.CMC_SLNO=canbilldetl.CMC_SLNO "
            sSql = sSql & "AND fooditem.FI_CODE      =canbilldetl.FI_CODE "
            ' The first ? limits canteen bills to the given admission number.
            sSql = sSql & "AND canbillmast.IP_NO     =? "
            sSql = sSql & "AND canbillmast.IP_NO     =ipadmiss.IP_NO "
            ' The (+) outer join keeps items whose admission has no doctor, with doc_name null.
            sSql = sSql & "AND doctor.do_code(+)     =ipadmiss.do_code "
            sSql = sSql & "UNION ALL "
            sSql = sSql & "SELECT PSBILLDTL.INVCITEM_CODE , "
            sSql = sSql & "  INVITEMMSTR.INVCITEM_NAME , "
            sSql = sSql & "  ipadmiss.ptc_ptname, "
            sSql = sSql & "  ipadmiss.PT_NO, "
            ' The pastry bill number is converted to text so that it matches CM_NO from the
            ' canteen branch; pastry rows appear under the first branch's column names.
            sSql = sSql & "  TO_CHAR(PSBILLHDR.BILLNO) CM_NO, "
            sSql = sSql & "  PSBILLHDR.CREDITAMOUNT , "
            sSql = sSql & "  TO_CHAR(PSBILLDTL.EDATE,'dd/MM/yyyy') , "
            sSql = sSql & "  PSBILLDTL.QUANTITY , "
            sSql = sSql & "  PSBILLDTL.RATE , "
            sSql = sSql & "  doctor.doc_name "
            sSql = sSql & "FROM IPADMISS, "
            sSql = sSql & pastryConStr & "PSBILLHDR, "
            sSql = sSql & pastryConStr & "PSBILLDTL, "
            sSql = sSql & pastryConStr & "INVITEMMSTR, "
            sSql = sSql & "  doctor "
            ' The second ? limits pastry bills to the same admission. Only uncancelled,
            ' uncollected bills with pay type 'PT' are included.
            sSql = sSql & "WHERE PSBILLHDR.IP_NO        =? "
            sSql = sSql & "AND IPADMISS.IP_NO           = PSBILLHDR.IP_NO "
            sSql = sSql & "AND PSBILLHDR.CANCELLED      = 'N' "
            sSql = sSql & "AND PSBILLHDR.PAYTYPE        = 'PT' "
            sSql = sSql & "AND PSBILLHDR.COLLECTED      = 'N' "
            sSql = sSql & "AND PSBILLHDR.SERIALNO       =PSBILLDTL.SERIALNO "
            sSql = sSql & "AND INVITEMMSTR.INVCITEM_CODE=PSBILLDTL.INVCITEM_CODE "
            sSql = sSql & "AND doctor.do_code(+)        =ipadmiss.do_code "
            ' CMD_DATE is a day-first string, so sorting on the text would compare days before
            ' months. Converting it back with TO_DATE lists the newest bill first.
            sSql = sSql & ") ORDER BY TO_DATE(CMD_DATE,'dd/MM/yyyy') DESC "

            oleDbCommand.CommandText = sSql
            ' There are two positional markers, one in each branch, and both take the same
            ' admission number.
            oleDbCommand.Parameters.AddWithValue("?", If(Ipno, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(Ipno, ""))

            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dataTable.Load(oleDbDataReader)
            End Using

            Return dataTable

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function


    Public Function SaveTransferDoctorSingle(ByVal sCurDoCode As String, ByVal sNewDoCode As String, ByVal sIpNo As String, ByVal sHoCode As String, ByVal sUsCode As String) As Boolean
        Dim oleDbTransaction As OleDbTransaction = Nothing

        Dim oleDbConnection As New OleDbConnection
        Dim oleDbConnection1 As New OleDbConnection
        Dim sSql As String = ""

        Dim appSettings As New AppSettings
        Dim inPatientDAL As New InPatientDAL
        Dim oleDbCommand As New OleDbCommand
        Dim sQri As String
        Dim bResult, isSuccess As Boolean

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            ' The insert runs inside this transaction and takes effect only when Commit is
            ' reached.
            oleDbTransaction = oleDbConnection.BeginTransaction
            oleDbCommand.Transaction = oleDbTransaction

            ' The transfer serial comes from InPatientDAL.TransSlNo for this hospital code and is
            ' stored as Tr_Slno.
            sQri = inPatientDAL.TransSlNo(sHoCode)

            ' The values bind in column order: new doctor, serial, IP number and current doctor.
            ' Trd_Date comes from SYSDATE on the server, and the user and hospital codes follow.
            sSql = "Insert Into Transferdoc ( Tr_Nwdocode, Tr_Slno, Ip_No, Tr_Crdocode, Trd_Date, Us_Code, Mh_Code ) Values (?,?,?,?, Sysdate,?,?)"

            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(sNewDoCode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(sQri, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(sIpNo, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(sCurDoCode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(sUsCode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(sHoCode, ""))
            ' The result is True when at least one row was inserted. The transaction is committed
            ' in either case.
            bResult = oleDbCommand.ExecuteNonQuery() <> 0
            oleDbTransaction.Commit()
            isSuccess = bResult


            Return isSuccess


        Catch ex As Exception
            ' The transaction is rolled back only when it was started. A failure while opening the
            ' connection leaves nothing to undo.
            If oleDbTransaction IsNot Nothing Then oleDbTransaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function


    Public Function GetCurrencyDetails(ByVal sCrCode As String) As Data.DataTable
        Dim oleDbCommand As New OleDbCommand
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim sSql As String = ""
        Dim dataTable As New DataTable

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()

            oleDbCommand.Connection = oleDbConnection

            ' Only currencies with Cr_Status 'Y' are returned, and a null status counts as 'N'. An
            ' inactive or unknown code gives an empty table.
            sSql = "Select Cr_Name,Cr_Notation,Cr_Rate From Currancymast Where Nvl(Cr_Status,'N') ='Y' And Cr_Code = ? Order By Cr_Name"

            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(sCrCode, ""))
            Using ioRedr As OleDbDataReader = oleDbCommand.ExecuteReader()
                dataTable.Load(ioRedr)
            End Using
            ' The table holds name, notation and rate for the requested code.
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetCurrencyConversionDetails(ByVal sHoCode As String) As String
        Dim oleDbCommand As New OleDbCommand
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim sSql As String = ""
        Dim sResult As String = ""
        Dim dbCon As New OleDbConnection

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()

            oleDbCommand.Connection = oleDbConnection

            ' A null flag is read as 'N'.
            sSql = "Select Nvl(Ipc_Currencyconversion,'N') Ipc_Currencyconversion  From Ipparam Where Mh_Code =? "

            oleDbCommand.CommandText = sSql
            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(sHoCode, ""))
            ' ExecuteScalar returns the first column of the first row. With no Ipparam row for the
            ' hospital it returns Nothing, and so does the method.
            sResult = oleDbCommand.ExecuteScalar
            dbCon.Close()
            Return sResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetExchangeRate(ByVal sCrCode As String) As Data.DataTable
        Dim oleDbCommand As New OleDbCommand
        Dim oleDbConnection As New OleDbConnection
        Dim sSql As String = ""
        Dim dataTable As New DataTable
        Dim appSettings As New AppSettings


        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()

            oleDbCommand.Connection = oleDbConnection

            ' sCrCode is inserted as SQL text between Where and And, so the caller supplies a
            ' complete condition. That condition is combined with the active-status filter.
            sSql = "Select Cr_Code,Cr_Name,Cr_Notation,Cr_Rate From Currancymast Where " & sCrCode & " And Nvl(Cr_Status,'N') ='Y' Order By Cr_Name"

            oleDbCommand.CommandText = sSql
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dataTable.Load(oleDbDataReader)
            End Using
            ' Each row carries code, name, notation and rate, ordered by currency name.
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

End Class
