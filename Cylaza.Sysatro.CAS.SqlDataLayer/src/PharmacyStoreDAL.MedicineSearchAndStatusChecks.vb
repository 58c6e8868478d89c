' Holds medicine search, status checks, purchase and quotation lookups, and a quotation
' cancellation for the pharmacy store, each returning a DataTable or a single value. Most methods
' create their own connection, command and AppSettings. They open the connection, bind positional
' ? parameters in the order their markers appear, run one statement and dispose both objects in
' Finally. GetQutationsAgainstItemSuppAndManuf and GetLast_N_PurchaseOrderForItems instead reuse
' the class-level connection and command. Only CancelQuotationManuFacturAndSupplierWise writes: it
' reads the quotation, inserts an audit row and flags the quotation cancelled inside one
' transaction. Failures are logged with the request URL and return Nothing, or False for the
' cancellation.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web
Partial Public Class PharmacyStoreDAL



    ''' <summary>
    ''' Returns up to 50 active, stockable medicines available to store stcode, in alphabetical
    ''' order, with tax, category, unit, rack and stock-on-hand columns. When sFilter is not empty
    ''' it is appended after AND as one raw condition, so it must not start with AND and must not
    ''' add ? markers.
    ''' </summary>
    Public Function GetMedicineListForSearch(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "") As DataTable
        Dim _cmd As New OleDbCommand
        Dim _con As New OleDbConnection
        ' This local AppSettings hides the class field of the same name for the rest of the
        ' method, including the error-log call.
        Dim _appSetting As New AppSettings
        Dim _Str As String = ""
        Dim dt As New DataTable
        Try
            _con.ConnectionString = _appSetting.GetConnectionString
            _con.Open()
            _cmd.Connection = _con

            _Str = "  SELECT MEDDESC.ITC_DESC, "
            _Str += "         MEDDESC.IT_CODE, "
            _Str += "         MEDDESC.ITC_ALIAS, "
            _Str += "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            _Str += "         MEDDESC.TX_CODE, "
            _Str += "         MEDDESC.ITN_STRIP, "
            ' BoxQty multiplies strip by pack, reading nulls as 0. A strip of 10 and a pack of 3
            ' give 30; a null pack gives 0.
            _Str += "         MEDDESC.ITN_PACK,(NVL(MEDDESC.ITN_STRIP,0) * NVL(MEDDESC.ITN_PACK,0)) BoxQty, "
            _Str += "         MEDDESC.ITC_SALTAX, "
            _Str += "         MEDDESC.ITN_MRPACK, "
            _Str += "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            _Str += "         TAX.TXC_DESC, "
            _Str += "         TAX.TXN_PURPER, "
            _Str += "         TAX.TXN_SALPER, "
            _Str += "         MEDCATEGORY.MCC_STOCKABLE, "
            _Str += "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            _Str += "         MEDDESC.ITC_MRPTYPE, "
            _Str += "         MEDDESC.ITC_PURTYPE, "
            _Str += "         MEDDESC.ITC_FRETYPE, "
            _Str += "         MEDCATEGORY.MCC_ALIAS, "
            _Str += "         PSTMEDDETL.ITN_QOH, "
            _Str += "         MEDDESC.MC_CODE, "
            _Str += "         UOM.UNC_ALIAS, " & _
            " UOM.UNC_DESC,"
            _Str += "                  MEDDESC.UN_CODE, "
            _Str += "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            _Str += "         ITC_LPTAX, "
            _Str += "         MEDDESC.MF_CODE, "
            _Str += "        MEDDESC.ITC_STRENGTH,nvl(ITN_MARGIN,0) ITN_MARGIN,ITC_MANUBARCODE, "
            ' The rack description is looked up through the store's stock detail row, so it is
            ' null when the item has no such row.
            _Str += "    (SELECT PSRACKMAST.RKC_DESC FROM PSRACKMAST WHERE PSTMEDDETL.RK_CODE = PSRACKMAST.RK_CODE ) RKC_DESC  "
            _Str += "    FROM MEDDESC, "
            _Str += "         PSTMEDDETL, "
            _Str += "         TAX, "
            _Str += "         MEDCATEGORY, "
            _Str += "         UOM "
            _Str += "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            _Str += "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            _Str += "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            _Str += "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+)) "
            _Str += "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            ' The store code sits on the optional side of the (+) outer join. It limits which
            ' stock rows match without dropping medicines that lack one; for those, ITN_QOH is
            ' null.
            _Str += "         AND PSTMEDDETL.st_code(+) = ? "
            _cmd.Parameters.AddWithValue("?", stcode.Trim)
            ' Unlike the stock join, this subquery is a hard filter: only items listed in medstore
            ' for the store are returned. stcode is bound a second time because each ? takes its
            ' own parameter in order.
            _Str += "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            _Str += "                                   FROM medstore "
            _Str += "                                  WHERE medstore.st_code = ?) "
            _cmd.Parameters.AddWithValue("?", stcode.Trim)

            If sFilter.Length > 0 Then
                _Str += " AND " & sFilter.Trim
            End If

            _Str += " ORDER BY MEDDESC.ITC_DESC ASC"
            ' Sorting happens inside the wrapped query, so ROWNUM <= 50 keeps the first 50 names
            ' alphabetically rather than any 50 rows.
            _Str = "SELECT * FROM (" & _Str & ") WHERE ROWNUM <= 50"

            _cmd.CommandText = _Str


            Using oReader As OleDbDataReader = _cmd.ExecuteReader
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any non-cancelled line of purchase order slno has a supplied quantity above
    ''' zero, by taking the maximum PDN_SUPQTY. Lines supplying 0 and 5 give a maximum of 5 and
    ''' True. With no lines, or only null quantities, MAX is null and the result is False. With no
    ''' declared return type the method returns Object: a boxed Boolean, or Nothing after a logged
    ''' exception.
    ''' </summary>
    Public Function CheckIfPOIssues(ByVal slno As String)
        Dim _cmd As New OleDbCommand
        Dim _con As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim _Str As String = ""
        Dim dt As New DataTable
        Dim _str1 As String = ""
        Try
            _con.ConnectionString = _appSetting.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            _Str = " select max(PDN_SUPQTY)  from PORDDETL where poc_slno=? "
            _cmd.Parameters.AddWithValue("?", slno)
            ' This condition is appended after the parameter is added. That works because only the
            ' order of ? markers against the parameter list matters, not when the text is built.
            _Str += " And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            _cmd.CommandText = _Str
            Dim oValue As Object = _cmd.ExecuteScalar()
            ' AndAlso skips the numeric comparison when the value is DBNull.
            If Not IsDBNull(oValue) AndAlso oValue > 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the GRN's cancel flag, with null read as 'N'. If no GRNMAST row matches,
    ''' ExecuteScalar returns Nothing and so does this method.
    ''' </summary>
    Public Function CheckTempGrnCancelStatus(ByVal slno As String) As String
        Dim _cmd As New OleDbCommand
        Dim _con As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim _Str As String = ""
        Dim dt As New DataTable
        Dim _str1 As String = ""
        Try
            _con.ConnectionString = _appSetting.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            _Str = "select nvl(GRC_CANCEL,'N') GRC_CANCEL from GRNMAST where  GRC_SLNO=?"
            _cmd.Parameters.AddWithValue("?", slno)
            _cmd.CommandText = _Str
            Dim oValue As Object = _cmd.ExecuteScalar()
            Return oValue
        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the closed flag the same way, with null read as 'N'. A missing row and a logged error
    ''' both return Nothing, so a Nothing result does not by itself say which happened.
    ''' </summary>
    Public Function CheckTempGrnClosedStatus(ByVal slno As String) As String
        Dim _cmd As New OleDbCommand
        Dim _con As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim _Str As String = ""
        Dim dt As New DataTable
        Dim _str1 As String = ""
        Try
            _con.ConnectionString = _appSetting.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            _Str = "select nvl(GRC_CLOSED,'N') GRC_CLOSED from GRNMAST where  GRC_SLNO=?"
            _cmd.Parameters.AddWithValue("?", slno)
            _cmd.CommandText = _Str
            Dim oValue As Object = _cmd.ExecuteScalar()
            Return oValue
        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Lists purchase returns for one MhCode between two dates, newest first, with supplier names.
    ''' The inner join to SUPPLIER drops returns whose supplier has no row. The optional return
    ''' number and supplier code each add an equality filter only when non-blank.
    ''' </summary>
    Public Function GetPurchaseReturnDataList(ByVal _FromDate As Date, ByVal _ToDate As Date, ByVal _MhCode As String, Optional ByVal _RetNo As String = "", Optional ByVal _SuCode As String = "") As System.Data.DataTable
        Dim _cmd As New OleDbCommand
        Dim _con As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim _Str As String = ""
        Dim dt As New DataTable
        Try
            _con.ConnectionString = _appSetting.GetConnectionString
            _con.Open()
            _cmd.Connection = _con

            _Str = " SELECT P.PRC_SLNO,P.PR_NO,P.PRD_DATE,P.SU_CODE,P.PRC_CANCEL,P.PRC_TYPE,S.SUC_NAME FROM  "
            _Str &= " PURETMAST P, SUPPLIER S WHERE P.PRC_MHCODE=? AND S.SU_CODE=P.SU_CODE "
            _cmd.Parameters.AddWithValue("?", _MhCode)
            ' Dates are formatted with the invariant culture as dd/MM/yyyy so the text follows the
            ' TO_DATE mask regardless of regional settings. The lower bound is midnight of
            ' _FromDate, and the upper bound is built with the time 23:59:59 on _ToDate.
            _Str &= " AND P.PRD_DATE >= TO_DATE('" & _FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _Str &= " AND P.PRD_DATE <= TO_DATE('" & _ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            ' Each optional filter adds its ? and its parameter together, so marker order and
            ' parameter order stay in step whichever filters are present.
            If _RetNo.Trim.Length > 0 Then
                _Str &= " AND P.PR_NO=? "
                _cmd.Parameters.AddWithValue("?", _RetNo)
            End If
            If _SuCode.Trim.Length > 0 Then
                _Str &= " AND P.SU_CODE=? "
                _cmd.Parameters.AddWithValue("?", _SuCode)
            End If
            _Str &= " ORDER BY P.PRD_DATE DESC "

            _cmd.CommandText = _Str


            Using oReader As OleDbDataReader = _cmd.ExecuteReader
                dt.Load(oReader)
            End Using

            Return dt
        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels one supplier or manufacturer quotation inside a transaction: it reads the header,
    ''' writes an APPLOG audit row, then sets QUC_CANCEL to 'Y'. Returns True after commit. Any
    ''' failure inside Try rolls back all of it, is logged and returns False.
    ''' </summary>
    Public Function CancelQuotationManuFacturAndSupplierWise(ByVal QuotSlNo As String, ByVal Reason As String, ByVal UsCode As String, ByVal MHCode As String) As Boolean
        Dim appsetting As New AppSettings
        Dim ocmdApplog As New OleDb.OleDbCommand
        Dim odbConApplog As New OleDb.OleDbConnection
        Dim odbTranApplog As System.Data.OleDb.OleDbTransaction
        Dim sAppLog As String = ""

        ' The connection is opened and the transaction begun before Try, so a failure here
        ' propagates to the caller instead of returning False.
        odbConApplog.ConnectionString = appsetting.GetConnectionString
        odbConApplog.Open()
        ocmdApplog.Connection = odbConApplog
        odbTranApplog = odbConApplog.BeginTransaction
        ocmdApplog.Transaction = odbTranApplog
        Try
            Dim oApplogTbl As New DataTable


            sAppLog = "Select QUOTATIONMAST.*,(select SUPPLIER.SUC_NAME from supplier where SUPPLIER.su_code=QUOTATIONMAST.SU_CODE) SupName from QUOTATIONMAST where QUC_SLNO='" & QuotSlNo.Trim & "' "
            ' The outer joins keep the header row when the supplier or manufacturer is missing, so
            ' the party name can fall back from one to the other.
            sAppLog = " select QUOTATIONMASTSUPP.*,SUPPLIER.SUC_NAME,MEDMANUF.MFC_DESC from QUOTATIONMASTSUPP,SUPPLIER,MEDMANUF"
            sAppLog += " where QUOTATIONMASTSUPP.QUC_SLNO=?  and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+) and QUOTATIONMASTSUPP.QUC_MFCODE= MEDMANUF.MF_CODE(+) "
            ocmdApplog.Parameters.AddWithValue("?", QuotSlNo.Trim)
            ocmdApplog.CommandText = sAppLog

            Using odbRsAppLog As OleDbDataReader = ocmdApplog.ExecuteReader
                oApplogTbl.Load(odbRsAppLog)
            End Using
            ' Environment.UserName is the account the process runs under; it is stored as
            ' apc_osuser.
            Dim strUser As String = Environment.UserName

            ' The party name is the supplier name, or the manufacturer description when the
            ' supplier name is null. If no header row matches, Rows(0) throws and the cancellation
            ' is rolled back and returns False.
            Dim sPartyName As Object = If(IsDBNull(oApplogTbl.Rows(0)("SUC_NAME")), oApplogTbl.Rows(0)("MFC_DESC"), oApplogTbl.Rows(0)("SUC_NAME"))

            ocmdApplog.Parameters.Clear()
            sAppLog = " INSERT INTO APPLOG (APC_MODULE, "
            sAppLog += "                    APD_DATE, "
            sAppLog += "                    APC_DOCNO, "
            sAppLog += "                    APD_DOCDATE, "
            sAppLog += "                    APC_TYPE, "
            sAppLog += "                    APC_BEFORE, "
            sAppLog += "                    APC_ACTION, "
            sAppLog += "                    APC_AFTER, "
            sAppLog += "                    PT_NO, "
            sAppLog += "                    US_CODE, "
            sAppLog += "                    APC_REASON, "
            sAppLog += "                    CREATED_US_CODE, "
            sAppLog += "                    apc_mhcode, "
            sAppLog += "                    apc_machine, "
            sAppLog += "                    apc_osuser, "
            sAppLog += "                    apc_modulefrom) "
            sAppLog += "     VALUES ('PS', "
            sAppLog += "             SYSDATE, "
            sAppLog += "             ?, "
            ' Each parameter is added right after its ?, so the binding order follows the column
            ' list: QU_NO, before text, after text, QU_NO again for PT_NO, UsCode, reason, the
            ' quotation's own US_CODE as creator, then MHCode.
            ocmdApplog.Parameters.AddWithValue("?", oApplogTbl.Rows(0)("QU_NO"))
            ' The quotation date is inlined as dd/MM/yyyy text rather than bound, and parsed back
            ' with the same mask.
            sAppLog += "             to_date('" & New ClassDbFunctions().GetDateString(oApplogTbl.Rows(0)("QUD_Date"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
            sAppLog += "             'QUOTATION', "
            sAppLog += "             ?, "
            ' APC_BEFORE and APC_AFTER receive the same text, the word TEMPORARY followed by the
            ' party name in parentheses.
            ocmdApplog.Parameters.AddWithValue("?", "TEMPORARY  ( " & sPartyName & " ) ")
            sAppLog += "             'C', "
            sAppLog += "             ?, "
            ocmdApplog.Parameters.AddWithValue("?", "TEMPORARY  ( " & sPartyName & " ) ")
            sAppLog += "             ?, "
            ocmdApplog.Parameters.AddWithValue("?", oApplogTbl.Rows(0)("QU_NO"))
            sAppLog += "             ?, "
            ocmdApplog.Parameters.AddWithValue("?", UsCode.Trim)
            sAppLog += "             ?, "
            ' Single quotes are removed from the reason before it is stored.
            ocmdApplog.Parameters.AddWithValue("?", Reason.Trim.Replace("'", ""))
            sAppLog += "             ?, "
            ocmdApplog.Parameters.AddWithValue("?", oApplogTbl.Rows(0)("US_CODE"))
            sAppLog += "             ?, "
            ocmdApplog.Parameters.AddWithValue("?", MHCode.Trim)
            ' The machine name, OS user and version text are concatenated into the SQL as literals
            ' rather than bound.
            sAppLog += "                 '" & System.Net.Dns.GetHostName() & "',"
            sAppLog += "                 '" & strUser.Trim & "',"
            sAppLog += "               '" & "Store Ver. " & appsetting.GetVersionNumber().ToString & "'"
            sAppLog += "               )"

            ocmdApplog.CommandText = sAppLog
            ocmdApplog.ExecuteNonQuery()


            ocmdApplog.Parameters.Clear()
            ' The cancel flag is set after the audit insert on the same transaction, so neither
            ' change persists without the other.
            sAppLog = " UPDATE QUOTATIONMASTSUPP SET QUC_CANCEL = 'Y' WHERE QUC_SLNO = ?  "
            ocmdApplog.Parameters.AddWithValue("?", QuotSlNo.Trim)
            ocmdApplog.CommandText = sAppLog
            ocmdApplog.ExecuteNonQuery()

            ocmdApplog.Parameters.Clear()
            sAppLog = " UPDATE QUOTATIONMASTSUPP "
            sAppLog += "   SET QUC_CANCEL = 'Y' "
            sAppLog += " WHERE QUC_SLNO = ?  "
            ocmdApplog.Parameters.AddWithValue("?", QuotSlNo.Trim)

            ocmdApplog.CommandText = sAppLog
            ocmdApplog.ExecuteNonQuery()

            odbTranApplog.Commit()
            odbConApplog.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes the audit insert as well as any flag update made before the failure.
            odbTranApplog.Rollback()
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            appsetting.SaveTextToFile(_strErr, ex, "", "")
            Return False
        Finally
            ocmdApplog.Dispose()
            odbConApplog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns current quotation lines for one item under the session's HoCode, newest quotation
    ''' first and lowest rate first within one quotation, with manufacturer and supplier names.
    ''' </summary>
    Public Function GetQutationsAgainstItemSuppAndManuf(ByVal ItemCode As String, ByVal Fdate As DateTime) As System.Data.DataTable
        Dim _Str As String = ""
        Dim dtDetail As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _Str = "      SELECT QUOTATIONMAST.QU_NO,    QUOTATIONMAST.SU_CODE, "
            _Str += "         QUOTATIONMAST.MF_CODE, "
            _Str += "         QUOTATIONDETL.QUN_RATE, "
            _Str += "         QUOTATIONDETL.QUN_QTY, "
            _Str += "         QUOTATIONDETL.QUN_FREEQTY, "
            ' ind_qty and bal_qty are returned as constant 0 columns.
            _Str += "         0 ind_qty, "
            _Str += "         0 bal_qty, "
            _Str += "         quotationdetl.quc_slno, "
            _Str += "         quotationdetl.it_code, "
            _Str += "         QUOTATIONMAST.QUD_DATE, "
            _Str += "         (SELECT medmanuf.MFC_DESC "
            _Str += "              FROM medmanuf "
            _Str += "              WHERE medmanuf.MF_CODE = QUOTATIONMAST.mf_code "
            _Str += "         ) Manu_NAME , "
            _Str += "         (SELECT SUPPLIER.SUC_NAME "
            _Str += "            FROM supplier "
            _Str += "           WHERE SUPPLIER.SU_CODE = QUOTATIONMAST.SU_CODE) "
            _Str += "            SUC_NAME ,rownum slno, nvl(quotationdetl.QUN_DISAMT,0) QUN_DISAMT, nvl(quotationdetl.QUN_DISPER,0) QUN_DISPER "
            _Str += "    FROM QUOTATIONMAST, QUOTATIONDETL ,QUOTATIONMASTSUPP"
            _Str += "   WHERE (QUOTATIONMAST.QUC_SLNO = QUOTATIONDETL.QUC_SLNO) "
            ' Only quotations whose cancel flag is null are kept.
            _Str += "         AND QUOTATIONMAST.QUC_cancel IS NULL "
            ' The join to QUOTATIONMASTSUPP through QUOT_DOCNO keeps only detail lines that point
            ' at a supplier quotation serial; no columns are read from that table.
            _Str += "  and QUOTATIONMASTSUPP.QUC_SLNO=QUOTATIONDETL.QUOT_DOCNO "
            ' Type 'P' quotations pass regardless of expiry; any other type needs QUD_EXPIRY on or
            ' after midnight of Fdate's day. A non-P quotation that expired the day before Fdate
            ' is dropped, while one expiring on that day is kept.
            _Str += "         AND (QUOTATIONMAST.QUC_TYPE = 'P' "
            _Str += "              OR QUOTATIONMAST.QUD_EXPIRY >= "
            _Str += "                    TO_DATE ('" & New ClassDbFunctions().GetDateString(Fdate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')) "
            _Str += "         AND (QUOTATIONDETL.IT_CODE = ?) "
            _OleDbCommand.Parameters.AddWithValue("?", ItemCode.Trim)
            _Str += "         AND (NVL (QUOTATIONDETL.QUC_ACTIVE, 'Y') = 'Y')  and  QUOTATIONMAST.quc_mhcode=?      "
            ' The MhCode filter comes from the web session's HoCode rather than from an argument,
            ' so this method needs a current session.
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode"))
            _Str += " ORDER BY QUOTATIONMAST.QUD_DATE DESC, "
            _Str += "         QUOTATIONMAST.QU_NO DESC, "
            _Str += "         QUOTATIONDETL.QUN_RATE "
            _OleDbCommand.CommandText = _Str

            Using oRsDetl As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtDetail.Load(oRsDetl)
            End Using


            Return dtDetail
        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the most recent purchase-order lines for one item, at most numberOfPOToBeListed
    ''' rows, with ordered, supplied and pending quantities. Cancelled lines and cancelled orders
    ''' are excluded, and a non-blank stcode narrows the result to one store.
    ''' </summary>
    Public Function GetLast_N_PurchaseOrderForItems(ByVal ItemCode As String, ByVal numberOfPOToBeListed As String, Optional ByVal stcode As String = "") As System.Data.DataTable
        Dim _Str As String = ""
        Dim dtDetail As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _Str = "SELECT * FROM ("
            _Str += "  SELECT PORDMAST.POD_DATE, "
            _Str += "    PORDDETL.pdn_rate, "
            _Str += "    NVL(PORDDETL.PON_ACTQTY,0) PON_ACTQTY, "
            _Str += "    NVL(PORDDETL.PON_ACTFREE,0) PON_ACTFREE, "
            _Str += "    NVL(PORDDETL.pdn_supqty,0) pdn_supqty, "
            _Str += "    NVL(PORDDETL.pdn_supfrqty,0) pdn_supfrqty, "
            ' Pending quantities are ordered minus supplied, with nulls read as 0. Ordered 100 and
            ' supplied 40 give PENDING_QTY 60; free goods are computed the same way.
            _Str += "    (NVL(PORDDETL.PON_ACTQTY,0)  - NVL(pdn_supqty,0)) PENDING_QTY, "
            _Str += "    (NVL(PORDDETL.PON_ACTFREE,0) - NVL(pdn_supfrqty,0)) PENDING_FREE, "
            _Str += "    PORDMAST.su_code, "
            _Str += "    PORDMAST.PO_NO, "
            _Str += " (select supplier.SUC_NAME from supplier where su_code=PORDMAST.su_code) SUC_NAME "
            _Str += " FROM PORDMAST,PORDDETL WHERE PORDMAST.POC_SLNO=PORDDETL.POC_SLNO "
            _Str += "  AND PORDDETL.IT_CODE              =? "
            _OleDbCommand.Parameters.AddWithValue("?", ItemCode)
            If Len(Trim(stcode)) > 0 Then
                _Str += "  AND PORDMAST.ST_CODE              = ? "
                _OleDbCommand.Parameters.AddWithValue("?", stcode)
            End If
            _Str += "  AND NVL(PORDDETL.POC_CANCEL, 'N') = 'N' "
            _Str += "  AND NVL(PORDMAST.POC_CANCEL,'N')  = 'N' "
            _Str += "  ORDER BY PORDMAST.POD_DATE DESC "
            _Str += " ) "
            ' ROWNUM is applied outside the date-sorted query, so a limit of 3 keeps the three
            ' newest rows. Rows are order lines, so two lines for the item on one order count as
            ' two. The limit's parameter is added last because its ? is the last marker.
            _Str += " WHERE ROWNUM <=?"
            _OleDbCommand.Parameters.AddWithValue("?", numberOfPOToBeListed)
            _OleDbCommand.CommandText = _Str

            Using oRsDetl As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtDetail.Load(oRsDetl)
            End Using


            Return dtDetail
        Catch ex As Exception
            Dim _strErr As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _appSetting.SaveTextToFile(_strErr, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
