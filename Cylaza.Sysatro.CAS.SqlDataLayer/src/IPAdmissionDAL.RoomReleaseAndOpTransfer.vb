' Reads and updates the records that an inpatient-to-outpatient transfer works with, through OleDb
' connections to an Oracle database built from AppSettings' connection string. RoomRelease is the
' only writer: it marks room blocks released and frees their beds inside one transaction. Every
' other database method opens its own connection, runs one query with positional ? parameters and
' returns a DataTable or a single value. GetLabDataOpTransfer expands its comma-separated visit
' list through SplitVisitNumbers into one placeholder per visit. Several queries filter on the
' session's HoCode, so they need a live HTTP request with that session entry set; failures outside
' RoomRelease's retry case are logged with the request URL and returned as Nothing or False rather
' than thrown.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Globalization
Partial Public Class IPAdmissionDAL
#Region "Additional Action Code"

    ''' <summary>
    ''' IP Patient transfer to OP
    ''' </summary>
    Public Function RoomRelease(ByVal _ListRoomBlock As List(Of RoomBlockDto)) As Boolean

        ' Releases each listed room block and frees its bed inside one transaction. That
        ' transaction is committed only after every DTO has been processed, so a failure part-way
        ' commits none of the updates. The method returns True on commit; an empty list commits an
        ' empty transaction and also returns True.
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim sqltran As System.Data.OleDb.OleDbTransaction
        Dim affec_rows As Integer = 0
        Dim isRoomRelease As Boolean
        ' Set when a retry is about to happen, so the Finally block keeps the command and
        ' connection alive for the next pass; it is reset after every pass.
        Dim isRetry As Boolean = False

        Dim sql As String = ""
        sqlconnect.ConnectionString = objAppSettings.GetConnectionString()

        ' The connection is opened once and reused by every retry pass, and each pass starts its
        ' own transaction on it.
        sqlconnect.Open()
        sqlcmd.Connection = sqlconnect
        Do
            sqltran = sqlconnect.BeginTransaction()
            sqlcmd.Transaction = sqltran
            Try
                For Each Dto As RoomBlockDto In _ListRoomBlock
                    Dim Dat As RoomBlockDto = Dto
                    ' The release time is formatted in the invariant culture with a 12-hour clock
                    ' and AM/PM marker to match the Oracle mask hh12 and AM; 14:05:09, for
                    ' example, becomes 02:05:09 PM. The user code and serial number are then bound
                    ' in the order their ? marks appear.
                    sql = "UPDATE ROOMBLOCKING SET RBC_RELEASED = 'Y', RBD_RELEASEDDT = to_date( '" + Dat.RBD_RELEASEDDT.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/mm/yyyy hh12:mi:ss AM'), RBC_RELEASEUSCODE = ? WHERE RBC_SLNO = ?"

                    sqlcmd.CommandText = sql
                    sqlcmd.Parameters.Clear()
                    ' A Nothing code is bound as an empty string rather than DBNull.
                    sqlcmd.Parameters.AddWithValue("?", If(Dat.RBC_RELEASEUSCODE, String.Empty))
                    sqlcmd.Parameters.AddWithValue("?", If(Dat.RBC_SLNO, String.Empty))
                    affec_rows = sqlcmd.ExecuteNonQuery()

                    sql = ""
                    ' Sets the block's bed to 'A' by BD_CODE, in the same transaction as the
                    ' release update above, so the two changes commit or fail together.
                    sql = "update BED SET BDC_OCCUP ='A' WHERE BD_CODE =? "
                    sqlcmd.CommandText = sql
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("?", If(Dat.BD_CODE, String.Empty))
                    affec_rows = sqlcmd.ExecuteNonQuery()

                    Dat = Nothing
                Next
                ' Commit runs only after both updates for every DTO have succeeded.
                sqltran.Commit()
                sqlconnect.Close()
                isRoomRelease = True
                Exit Do
            Catch ex As Exception
                ' An error whose message mentions PK_ROOMBLOCKING rolls back and repeats the whole
                ' list in a fresh transaction. Any other error is logged and ends the loop with
                ' False.
                If ex.Message.Contains("PK_ROOMBLOCKING") Then
                    sqltran.Rollback()
                    isRetry = True
                    Continue Do
                Else
                    objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    isRoomRelease = False
                    Exit Do
                End If
            Finally
                ' Skipping disposal on a retry keeps the open connection and command usable by the
                ' next pass of the Do loop.
                If Not isRetry Then
                    sqlcmd.Dispose()
                    sqlconnect.Dispose()
                End If
                isRetry = False
            End Try
        Loop

        Return isRoomRelease

    End Function

    ''' <summary>
    ''' Joins ipadmiss to bed on bd_code and bed to roomtype on rt_code for one IP number. It
    ''' returns the bed and room codes, ins_slno, sc_code, BDC_NO, the admission date as dd/mm/yyyy
    ''' text, and IPC_TAXREQ defaulting to 'N'. An admission with no matching bed or roomtype row
    ''' gives an empty table.
    ''' </summary>
    Public Function GetOPTransferData(ByVal ipno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim sql As String = ""
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            sql = "SELECT ipadmiss.bd_code, "
            sql = sql & "       roomtype.rc_code, "
            sql = sql & "       ins_slno, "
            sql = sql & "       sc_code,BED.BDC_NO, "
            sql = sql & "   to_char(IPD_DATE,'dd/mm/YYYY') IPD_DATE ,nvl(ipadmiss.IPC_TAXREQ,'N') IPC_TAXREQ "
            sql = sql & "  FROM ipadmiss, bed, roomtype "
            sql = sql & " WHERE     ip_no = ? "
            sql = sql & "       AND ipadmiss.bd_code = bed.bd_code "
            sql = sql & "       AND bed.rt_code = roomtype.rt_code "
            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Using rdr As OleDb.OleDbDataReader = sqlcmd.ExecuteReader()
                myTable.Load(rdr)
            End Using
            sqlconnect.Close()
            Return myTable
        Catch ex As Exception
            ' Errors are logged with the request's RawUrl and Nothing is returned, so callers must
            ' tell Nothing (failure) apart from an empty table (no rows).
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try

    End Function

    'For validating OP_TRANSFER
    Public Function CheckBlockedPatient(ByVal ptno As Object) As DataTable
        ' Returns one row per blockpatient entry for the patient, holding a reason string and its
        ' ptc_stop value. An entry whose us_code has no users row is dropped by the inner join,
        ' and a patient with no entries gives an empty table.
        Dim objAppSettings As New AppSettings
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim sql As String = ""
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            ' Line feeds (chr(10)) in the description become HTML <br /> tags, and the user's name
            ' is appended after ' - '. A two-line note "a", "b" by user X therefore reads a<br />b
            ' - X.
            sql = "select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name reason, ptc_stop from blockpatient , users where users.us_code =blockpatient.us_code and pt_no =? "
            sqlcmd.CommandText = sql
            ' Concatenating with an empty string turns a Nothing ptno into an empty string and any
            ' other object into its string form.
            sqlcmd.Parameters.AddWithValue("?", CStr("" & ptno))
            Using rdr As OleDb.OleDbDataReader = sqlcmd.ExecuteReader()
                myTable.Load(rdr)
            End Using
            sqlconnect.Close()
            Return myTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the name, sex, salutation alias, an age display string and sa_code for one patient.
    ''' The inner join on SA_CODE means a patient without a matching salutation row yields an empty
    ''' table.
    ''' </summary>
    Public Function GetPatientDataOpTransfer(ByVal ptno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim sql As String = ""
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            sql = " SELECT ptc_ptname, "
            sql = sql & "       ptc_sex, "
            sql = sql & "       SALUTATION.SAC_ALIAS, "

            ' The age text uses the first non-zero unit, with nulls counted as 0. Years win if
            ' PTN_YEARAGE is non-zero, then months if PTN_MONTHAGE is non-zero, else days. For
            ' example, 0 years and 5 months gives "5 Months", and 0 years, 0 months and 12 days
            ' gives "12 Days".
            sql = sql & "       DECODE ( "
            sql = sql & "          NVL (patient.PTN_YEARAGE, 0), "
            sql = sql & "          0, DECODE (NVL (patient.PTN_MONTHAGE, 0), "
            sql = sql & "                     0, TO_CHAR (patient.PTN_DAYAGE) || ' Days', "
            sql = sql & "                     TO_CHAR (patient.PTN_MONTHAGE) || ' Months'), "
            sql = sql & "          TO_CHAR (patient.PTN_YEARAGE) || ' Years') "
            sql = sql & "          age, "
            sql = sql & "       PATIENT.sa_code "
            sql = sql + "  FROM patient,salutation "
            sql = sql + " WHERE pt_no = ? and PATIENT.SA_CODE=SALUTATION.SA_CODE "


            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            Using rdr As OleDb.OleDbDataReader = sqlcmd.ExecuteReader()
                myTable.Load(rdr)
            End Using
            sqlconnect.Close()
            Return myTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try

    End Function

#Region "For Getting  VisitSlno Based on the patient no"
    ''' <summary>
    ''' For Getting  VisitSlno Based on the patient no
    ''' </summary>
    Public Function GetVisitSlno(ByVal ptno As String) As String
        ' Returns the patient's highest vsc_slno only while that visit is still unbilled. If that
        ' visit has VSD_BILLGENERATED set to something other than 'N', or the patient has no
        ' visits, MAX yields NULL and the method returns Nothing, which is also what an error
        ' returns.
        Dim objAppSettings As New AppSettings
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sql As String = ""
        Dim visitnumbers As String = ""
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            sql = " SELECT MAX (vsc_slno) "
            sql += "  FROM visitkey "
            sql += " WHERE     pt_no = ? "
            sql += "       AND NVL (VSD_BILLGENERATED, 'N') = 'N' "
            'the below condition added for to get the recent entry visit number 
            sql += "       AND visitkey.VSC_SLNO IN (SELECT MAX (vsc_slno) "
            sql += "                                   FROM visitkey "
            sql += "                                  WHERE pt_no = ?) "
            sqlcmd.CommandText = sql
            ' Both ? marks take the same patient number, bound in order: the outer filter first,
            ' then the subquery.
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            Dim visitValue As Object = sqlcmd.ExecuteScalar()
            If visitValue Is Nothing OrElse IsDBNull(visitValue) Then Return Nothing
            visitnumbers = CStr(visitValue)
            Return visitnumbers
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Lists unbilled visits (vsc_slno, ins_slno) for the patient under the session's HoCode. Only
    ''' visits dated from midnight of the day before admission through 23:59:59 of the current day
    ''' are included.
    ''' </summary>
    Public Function GetVisitNumbers(ByVal ptno As String, ByVal admDate As Date) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sql As String = ""
        Dim myTable As New DataTable
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            '  -1 added to get the last entry op visit of the date of admission
            sql = " select vsc_slno,ins_slno from visitkey  where  "
            sql = sql & " pt_no =? and "
            sql = sql & " vsd_date between (to_date('" & admDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') - 1) "
            ' The upper bound is the end of the current local day, written with a 24-hour mask and
            ' invariant-culture digits so the literal parses the same whatever the server locale.
            sql = sql & " and to_date('" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and "
            sql = sql & " NVL(vsd_billgenerated,'N')  ='N' And Vsc_Mhcode = ?"

            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            ' A missing HoCode session entry makes ToString throw, so the method logs the error
            ' and returns Nothing.
            sqlcmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString())

            Using rdr As OleDb.OleDbDataReader = sqlcmd.ExecuteReader()
                myTable.Load(rdr)
            End Using
            sqlconnect.Close()
            Return myTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's opadvance rows for the session's HoCode that still have an unspent
    ''' balance and are neither cancelled nor transferred, ordered by AR_SLNO.
    ''' </summary>
    Public Function GetAdvanceDataOpTransfer(ByVal ptno As String) As DataTable
        Dim objAppSettings As New AppSettings

        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim sql As String = ""
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            sql = "  SELECT  opadvance.PT_NO ,     "
            sql &= "           opadvance.ARN_AMOUNT , NVL(opadvance.arn_cash,0) arn_cash, "
            ' ARC_TYPE codes Q, C and R map to Check, Cash and Credit. Any other code gives NULL
            ' in TYPE, while the raw code is returned as well.
            sql &= "         decode(opadvance.ARC_TYPE,'Q','Check','C','Cash','R','Credit') TYPE,opadvance.ARC_TYPE , "
            sql &= "       NVL(opadvance.arn_cheque,0) arn_cheque,"
            sql &= "     opadvance.ARC_BANK ,opadvance.arc_ref, NVL(opadvance.arn_card,0) arn_card,opadvance.opc_cardno,opadvance.opc_cardname,opadvance.opc_cardappcode,"
            sql &= "      opadvance.opd_expdate,"

            sql &= "          opadvance.ARC_CHEQUNO , "
            sql &= "       to_char(opadvance.ARC_CHEQDATE,'dd/MM/yyyy hh:mi:ss AM') ARC_CHEQDATE , "
            sql &= "          opadvance.ARC_BANK , "
            sql &= "          opadvance.ARC_DESCRIPTION , "
            sql &= "          opadvance.AR_no, "
            sql &= "          opadvance.ARc_finyear, "
            ' IP_NO, DISBILLONLY, ARC_ENT, sel and ORD are constant columns (empty text, or 1 for
            ' ORD), so the result has these columns without reading stored data.
            sql &= "             '' IP_NO, "
            sql &= "          to_char(opadvance.ARD_DATE,'dd/MM/yyyy') ARD_DATE, "
            sql &= "          opadvance.ARN_REFUND , "
            sql &= "          opadvance.AR_SLNO,  "
            sql &= "          opadvance.ARC_CANCEL , "
            sql &= "          opadvance.US_CODE , '' DISBILLONLY , '' ARC_ENT, "
            sql &= "          ARD_SETTLED,arc_ref,opadvance.cn_code , "
            ' balance is the amount minus settled and refunded, with nulls as 0; 1000 with 300
            ' settled and no refund gives 700. The WHERE clause repeats this expression, so only
            ' rows with a positive balance are returned.
            sql &= "             arn_amount -  (nvl(ard_settled,0) +  nvl(arn_refund,0)) balance     , '' sel , arc_transfer ,1 ORD , BL_CODE,SW_CODE,BKC_CODE "
            sql &= "     FROM opadvance "
            sql &= "    WHERE  "
            sql &= "            pt_no = ? AND "
            sql &= "             arn_amount -  (nvl(ard_settled,0) +  nvl(arn_refund,0)) >0 and  "
            sql &= "             nvl(arc_cancel,'N') ='N'     and nvl(arc_transfer,'N') ='N'  and mh_code = ? "
            sql &= "    ORDER BY AR_SLNO "
            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            sqlcmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString())
            Using rdr As OleDb.OleDbDataReader = sqlcmd.ExecuteReader()
                myTable.Load(rdr)
            End Using
            sqlconnect.Close()
            Return myTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns BILLMAST rows for the patient, limited to the given visits and the session's HoCode.
    ''' Each bill needs at least one billdetl line with BMC_CACR 'O', no opc_slno, no cancel mark
    ''' and a positive net after refund. Its own net after refund must also be positive, and it must
    ''' not be cancelled.
    ''' </summary>
    Public Function GetLabDataOpTransfer(ByVal ptno As String, ByVal ipno As String, ByVal visitNumbers As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sqlconnect As New System.Data.OleDb.OleDbConnection
        Dim sqlcmd As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim sql As String = ""
        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()
            sqlcmd.Connection = sqlconnect
            sql = " SELECT   BILLMAST.BMC_CACR , BILLMAST.PT_NO , BILLMAST.sa_code ,  BILLMAST.PTC_NAME ,BILLMAST.BMN_DISAMT ,BILLMAST.OU_CODE , "
            sql += "          to_char(BILLMAST.BMD_DATE,'dd/MM/yyyy hh:mi:ss AM') BMD_DATE,BILLMAST.BM_NO ,BILLMAST.BMC_SLNO ,BILLMAST.BMN_GROAMT ,BILLMAST.BMN_NETAMT,BMN_NETAMT NETAMT, "
            sql += "          BILLMAST.BMC_CANCEL , BILLMAST.US_CODE , BILLMAST.IP_NO ,BILLMAST.BMC_FINYEAR  , to_char(billmast.bmd_candate,'dd/MM/yyyy hh:mi:ss') bmd_candate, "


            sql = sql + "             billmast.dmc_slno, BILLMAST.BMC_CASHTYPE,BILLMAST.BMC_NAME,BILLMAST.BMC_ACCNO,to_char(BILLMAST.BMD_CHQDATE,'dd/MM/yyyy hh:mi:ss') BMD_CHQDATE,"
            sql = sql + "          BILLMAST.BMC_NO,BMN_ADVAMOUNT,BCC_DESC,NVL(BMN_REFUNDOP,'0') BMN_REFUNDOP,RPN_TOTCOPAYMENT,  "
            sql = sql + "             RPN_PTPAYABLE,INS_SLNO, SC_CODE,bmn_round,bmn_collected,nvl(sc_applicable,'N') sc_applicable, "
            sql = sql + "          nvl(RPN_TOTCOPAYMENT,0) copayval, "
            ' noninsued sums, over the bill's lines, the net minus refund for lines whose
            ' RPC_SCHEME is 'N' or null; scheme lines add 0.
            sql = sql + "     (select sum(nvl( decode(nvl(RPC_SCHEME,'N'),'N',BMN_NETAMT - nvl(BDN_REFUNDOP,0),0),0))  "
            sql = sql & "         from billdetl where billdetl.bmc_slno=billmast.bmc_slno) noninsued,BMD_EDDATE,BMN_CREDIT,bmc_transfer , BMC_IPOP, bd_no, rc_code ,CU_CODE ,DO_CODE , "
            sql = sql & "BILLMAST.PTN_YEARAGE , BILLMAST.PTN_MONTHAGE , BILLMAST.PTN_DAYAGE ,BMC_DOCODE ,BILLMAST.PK_CODE,BILLMAST.PTC_SEX ,     "
            sql = sql & "BILLMAST.BMN_ADJPAID ,BILLMAST.BMN_ADJRECV ,BILLMAST.BMN_BALANCE , BILLMAST.BMN_OUTSTAND , BMC_PATIENT ,BMN_OUTNETAMT, "
            sql = sql & "RH_CODE, CO_CODE, PR_CODE , billmast.cn_Code ,  "

            sql = sql & "BMC_CANUSCODE , bmc_westbill,BMC_REMARKS ,bmn_outcoll , "
            sql = sql & "BMC_COLLPRINT ,BMN_CASH , BMN_CHEQUE ,BMN_CARD ,BMC_CHQNO ,BMD_EXPDATE ,BMC_CARDNO ,BMC_CARDNAME , bmc_slno old_bmcslno , bmc_sampleno, "
            ' When the counter's BLC_BILLNO is null or 'O', this column takes OU_CODE; otherwise
            ' it takes cn_Code.
            sql = sql & "'' sel,  DECODE(NVL(BILLCOUNTER.BLC_BILLNO, 'O'), 'O', BILLMAST.OU_CODE,billmast.cn_Code) , BILLMAST.BMC_CONVSLNO, "
            sql = sql & "BILLMAST.MH_CODE,Bmc_Ptcode,BMC_INHOUSE,BMC_NATIONALITY,BMC_MOBILENO , NVL(BMN_TOTTAX,0) BMN_TOTTAX,NVL(BMC_TAXONNET,'N') BMC_TAXONNET, "
            ' Refund tax totals are summed from refundbillmast per bill and default to 0 when the
            ' bill has no refunds.
            sql = sql & "nvl((select Sum(Nvl(RFN_TOTTAXCR,0)) from refundbillmast where refundbillmast.bmc_slno=BILLMAST.bmc_slno ),0) RFN_TOTTAXCR, "

            sql = sql & "nvl((select  Sum(Nvl(RFN_TOTTAXCH,0)) from refundbillmast where refundbillmast.bmc_slno=BILLMAST.bmc_slno),0) RFN_TOTTAXCH "

            sql = sql + "FROM BILLMAST,Billcounter "
            sql = sql + "WHERE  "
            sql = sql + "bmc_slno in ( select distinct a.bmc_slno from billdetl a, billmast b where a.bmc_slno = b.bmc_slno and "
            sql = sql + "a.opc_slno is null  and b.pt_no=? and  a.BMC_CACR ='O'  and "
            sql = sql & "a.BMN_NETAMT - nvl(a.BDN_REFUNDOP,0) >0 and a.BMC_CANCEL is null)  "
            ' Each visit gets its own ? mark, so for the visits V1 and V2 the clause reads IN
            ' (?,?).
            Dim visitList As List(Of String) = SplitVisitNumbers(visitNumbers)
            Dim visitPlaceholders As New List(Of String)
            For Each visitValue As String In visitList
                visitPlaceholders.Add("?")
            Next
            sql = sql + "and BILLMAST.vsc_slno IN (" & String.Join(",", visitPlaceholders.ToArray()) & ") "
            sql = sql & "and pt_no=? and "
            sql = sql & "BILLMAST.bmc_CACR='O' and nvl(bmc_cancel,'N') ='N' and BILLMAST.ou_code=Billcounter.ou_code and Billmast.mh_code = ?   "
            sql = sql & "and BMN_NETAMT - nvl(BMN_REFUND,0)> 0  "
            sqlcmd.CommandText = sql
            ' OleDb binds by position, so parameters must follow the ? marks exactly: ptno for the
            ' subquery, each visit, ptno again, then HoCode. Two visits therefore make five
            ' parameters.
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            For Each visitValue As String In visitList
                sqlcmd.Parameters.AddWithValue("?", visitValue)
            Next
            sqlcmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            sqlcmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString())
            Using rdr As OleDb.OleDbDataReader = sqlcmd.ExecuteReader()
                myTable.Load(rdr)
            End Using
            sqlconnect.Close()
            Return myTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into raw values; items may be wrapped in single quotes with
    ''' doubled inner quotes. For example, " 'A1', 'O''K' ,,B " gives A1, O'K and B, and blank items
    ''' are dropped. If nothing remains, a single empty string is returned, so the caller's IN list
    ''' still has one placeholder and stays valid SQL.
    ''' </summary>
    Private Shared Function SplitVisitNumbers(ByVal visitNumbers As String) As List(Of String)
        Dim values As New List(Of String)
        For Each part As String In If(visitNumbers, String.Empty).Split(","c)
            Dim value As String = part.Trim()
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            If value.Length > 0 Then values.Add(value)
        Next
        If values.Count = 0 Then values.Add(String.Empty)
        Return values
    End Function

#End Region

End Class
