' Pharmacy-store data access against an Oracle database over OLE DB, using positional '?'
' parameters and a connection string from AppSettings. Each method returns a DataTable, a scalar
' or a success flag. Cancelling a direct issue is the only method that writes. It flags the issue
' header and lines, reads the issue back, runs a processing-date procedure and inserts an audit
' row, all in one transaction that is rolled back on error. The other methods are lookups for
' stock batches, goods-receipt settings, charges, purchase and quotation numbers, and quotation
' lists. Every method logs exceptions through SaveTextToFile, reads HttpContext.Current at least
' when logging, and returns Nothing or False instead of throwing.
Imports System
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.OtherClass
Imports Cylaza.Sysatro.CAS.ServiceDefn
Imports System.Security
Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Cancels the direct store issue identified by SicSlno. The function has no declared return
    ''' type, so callers receive True or False as Object. Everything it runs on _OleDbCommand shares
    ''' one connection and one transaction, so the flags, the processing-date call and the audit row
    ''' commit or roll back together. GetStoreIssueDetails is called with only SicSlno and StCode,
    ''' not with this command or transaction. Any exception, including an empty issue or store
    ''' lookup, is logged and yields False.
    ''' </summary>
    Public Function CancelDirectIssuetoOutlet(ByVal SicSlno As String, ByVal StCode As String, Optional ByVal reason As String = "")
        Dim _appSetting As New AppSettings

        Dim _OleDbCommand As New OleDbCommand

        ' Stays Nothing until BeginTransaction succeeds, which is how the Catch block knows
        ' whether there is anything to roll back.
        Dim _sqlTrans As OleDbTransaction


        Dim _sqlCon As New OleDbConnection
        Dim _sSQL As String = ""
        Dim _sSQL1 As String = ""
        Dim _sIPDno As String = ""
        Dim _dTotRefund As Decimal = 0.0
        Dim _iTempslno As Int32 = 0

        Dim _iTempane As Int32 = 0

        Try

            With _sqlCon

                .ConnectionString = _appSetting.GetConnectionString()

                .Open()

                _OleDbCommand.Connection = _sqlCon


                _sqlTrans = _sqlCon.BeginTransaction


                ' The command must carry the transaction, because OLE DB refuses to execute a
                ' command on a connection with a pending local transaction unless the command is
                ' enlisted in it.
                _OleDbCommand.Transaction = _sqlTrans

            End With


            ' Header and detail rows are both marked SIC_CANCEL = 'Y' for the same serial number,
            ' first in SISMEDMAST and then in SISMEDDETL.
            _sSQL = " UPDATE SISMEDMAST "

            _sSQL = _sSQL & "   SET SIC_CANCEL = 'Y' "

            _sSQL = _sSQL & " WHERE SIC_SLNO = ? "


            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            ' A Nothing serial number is replaced by an empty string, so the parameter always
            ' carries a String value.
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, ""))


            Dim IntRefCount1 As Integer = _OleDbCommand.ExecuteNonQuery()
            _sSQL = " UPDATE SISMEDDETL "
            _sSQL = _sSQL & "   SET SIC_CANCEL = 'Y' "
            _sSQL = _sSQL & " WHERE SIC_SLNO = ? "
            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, ""))

            Dim IntRefCount As Integer = _OleDbCommand.ExecuteNonQuery()

            ' Reads the issue back after the updates. The distinct projection collapses per-line
            ' rows into one row per combination of the listed columns, and only row 0 is used. If
            ' the lookup returns no rows, Rows(0) throws, and the Catch block rolls back the
            ' cancellation.
            Dim dtDirectIssue As DataTable = GetStoreIssueDetails(SicSlno, StCode)
            Dim dv As DataView = New DataView(dtDirectIssue)
            Dim dt As DataTable = dv.ToTable(True, "SI_NO", "SIC_ISSUEDBY", "SIC_RECVDBY", "SIN_AMOUNT", "OUC_DESC", "SID_DATE", "SIC_MANINNO", "SRD_DATE", "OU_CODE")
            Dim IssueTo As Object
            Dim UnitRef As Object
            Dim Amount As Object
            Dim StoreCode As Object
            Dim Pcode As Object
            Dim AuditDate As Object
            IssueTo = dt.Rows(0).Item("SI_NO")
            Amount = dt.Rows(0).Item("SIN_AMOUNT")
            UnitRef = dt.Rows(0).Item("OUC_DESC")
            ' The store description comes from GetStore for the session HoCode, filtered to
            ' ST_CODE = StCode. If no store matches, the (0) index throws, which likewise rolls
            ' everything back.
            StoreCode = GetStore(HttpContext.Current.Session("HoCode"), "", "", "").Select("[ST_CODE]='" & StCode & "'")(0)("PSC_DESC")
            AuditDate = dt.Rows(0).Item("SID_DATE")
            Dim oclass As New ClassDbFunctions
            ' Anonymous PL/SQL block that passes the database's current time and the store code to
            ' PST_PROCESSDATE. Because it runs on the same command, it executes inside the
            ' cancellation transaction.
            _sSQL = " BEGIN  PST_PROCESSDATE(Sysdate,?); END; "
            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(StCode, ""))

            _OleDbCommand.ExecuteNonQuery()
            ' Audit text used for both the before and the after column: unit description in
            ' brackets, then the amount, then the store description in brackets. For example, unit
            ' "Ward A", amount 150 and store "Main Store" give "(Ward A)150(Main Store)".
            Pcode = "(" & UnitRef & ")" & Amount & "(" & StoreCode & ")"
            ' Writes the audit row with module 'PS', type 'STORE ISSUE' and action 'C'. The
            ' document date is inlined as a dd/MM/yyyy literal, and that pattern must match the
            ' TO_DATE mask. The eleven markers are positional: APC_DOCNO, APC_BEFORE, APC_AFTER,
            ' PT_NO, US_CODE, APC_REASON, CREATED_US_CODE, apc_mhcode, apc_machine, apc_osuser,
            ' apc_modulefrom. The parameters below must stay in that order.
            _sSQL = " INSERT INTO APPLOG (APC_MODULE, "
            _sSQL = _sSQL & "                    APD_DATE, "
            _sSQL = _sSQL & "                    APC_DOCNO, "
            _sSQL = _sSQL & "                    APD_DOCDATE, "
            _sSQL = _sSQL & "                    APC_TYPE, "
            _sSQL = _sSQL & "                    APC_BEFORE, "
            _sSQL = _sSQL & "                    APC_ACTION, "
            _sSQL = _sSQL & "                    APC_AFTER, "
            _sSQL = _sSQL & "                    PT_NO, "
            _sSQL = _sSQL & "                    US_CODE, "
            _sSQL = _sSQL & "                    APC_REASON, "
            _sSQL = _sSQL & "                    CREATED_US_CODE, "
            _sSQL = _sSQL & "                    apc_mhcode, "
            _sSQL = _sSQL & "                    apc_machine, "
            _sSQL = _sSQL & "                    apc_osuser, "
            _sSQL = _sSQL & "                    apc_modulefrom) "
            _sSQL = _sSQL & "     VALUES ('PS', "
            _sSQL = _sSQL & "             SYSDATE, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             TO_DATE('" & (New ClassDbFunctions).GetDateString(AuditDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
            _sSQL = _sSQL & "             'STORE ISSUE', "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             'C', "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?, "
            _sSQL = _sSQL & "             ?) "

            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            ' SI_NO fills both APC_DOCNO and PT_NO, Pcode fills both APC_BEFORE and APC_AFTER, and
            ' the session UserCode fills both US_CODE and CREATED_US_CODE.
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(IssueTo))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(Pcode))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(Pcode))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(IssueTo))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            _OleDbCommand.Parameters.AddWithValue("?", If(reason, ""))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(_appSetting.GetClientIPAddress()))
            ' Environment.UserName is the Windows account the server-side code runs under, not the
            ' signed-in application user.
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(Environment.UserName))
            _OleDbCommand.Parameters.AddWithValue("?", "Store Ver. " & _appSetting.GetVersionNumber().ToString())

            _OleDbCommand.ExecuteNonQuery()

            ' Commit happens only after the audit insert succeeds. Finally then disposes the
            ' command and connection on both the success and the failure path.
            _sqlTrans.Commit()

            _sqlCon.Close()


            Return True

        Catch ex As Exception

            ' Rolls back whatever uncommitted work this transaction holds. This runs only when
            ' BeginTransaction was reached.
            If _sqlTrans IsNot Nothing Then
                If _sqlTrans IsNot Nothing Then _sqlTrans.Rollback()
            End If

            ' Logs the class and method name, the message and the request RawUrl. Callers learn of
            ' the failure only through this log and the False result.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False

        Finally

            _OleDbCommand.Dispose()

            _sqlCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists stock batches of one item in one store with ITN_QTY above zero: item, SU_CODE, batch,
    ''' expiry and quantity. Returns an empty table when nothing qualifies, and Nothing after
    ''' logging on error.
    ''' </summary>
    Public Function GetItemExpiryAndBatch(ByVal StoreCode As String, ByVal ItemCode As String, ByVal SelDate As Date) As DataTable
        Dim _appSetting As New AppSettings

        Dim _sqlCon As New OleDbConnection

        Dim _OleDbCommand As New OleDbCommand

        Dim _DataTable As New DataTable

        Dim _sSQL As String = ""

        Dim dt As DataTable

        Try

            With _sqlCon

                .ConnectionString = _appSetting.GetConnectionString

                .Open()

            End With

            _OleDbCommand.Connection = _sqlCon


            _sSQL = "SELECT PSTMEDSTOCK.IT_CODE,    "
            _sSQL = _sSQL & "PSTMEDSTOCK.SU_CODE,    "
            _sSQL = _sSQL & "PSTMEDSTOCK.ITC_BATCHNO,    "
            _sSQL = _sSQL & "PSTMEDSTOCK.ITD_EXPDATE,    "
            _sSQL = _sSQL & "PSTMEDSTOCK.ITN_QTY   "
            _sSQL = _sSQL & "FROM PSTMEDSTOCK     "
            _sSQL = _sSQL & "WHERE PSTMEDSTOCK.IT_CODE = ?   and  "
            _sSQL = _sSQL & "PSTMEDSTOCK.ST_CODE = ? and "
            _sSQL = _sSQL & "PSTMEDSTOCK.ITN_QTY  > 0 "
            ' A SelDate equal to Nothing is the default Date value and disables the expiry filter.
            ' Otherwise only batches expiring after midnight at the start of SelDate remain. A
            ' batch stored as expiring exactly at that midnight is excluded, while one expiring
            ' later the same day is kept.
            If SelDate <> Nothing Then
                _sSQL = _sSQL & "and PSTMEDSTOCK.ITD_EXPDATE  > TO_DATE('" & (New ClassDbFunctions).GetDateString(SelDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            End If


            _OleDbCommand.CommandText = _sSQL
            ' Binding order matters: the item code fills the first marker and the store code the
            ' second. The inlined date adds no marker.
            _OleDbCommand.Parameters.AddWithValue("?", Trim(ItemCode))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(StoreCode))


            Using dr = _OleDbCommand.ExecuteReader()


                _DataTable.Load(dr)

            End Using


            _sqlCon.Close()


            dt = _DataTable

            Return dt

        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            _OleDbCommand.Dispose()

            _sqlCon.Dispose()

        End Try


    End Function
    ''' <summary>
    ''' Reads a store's PSTPARAM settings row, with NVL supplying defaults for unset flags. It also
    ''' returns the GST flag of the session hospital and the MEDDESC description of the configured
    ''' work-order item. An unknown store gives an empty table; an error gives Nothing.
    ''' </summary>
    Public Function GetGRNbasedParameters(ByVal StoreCode As String) As DataTable
        Dim _appSetting As New AppSettings

        Dim _sqlCon As New OleDbConnection

        Dim _OleDbCommand As New OleDbCommand

        Dim _DataTable As New DataTable

        Dim _sSQL As String = ""

        Dim dt As DataTable

        Try

            With _sqlCon

                .ConnectionString = _appSetting.GetConnectionString

                .Open()

            End With


            _OleDbCommand.Connection = _sqlCon
            _sSQL = " SELECT PSC_amtreq, "
            _sSQL = _sSQL & "psc_supp_item, "
            _sSQL = _sSQL & "psn_days, "
            _sSQL = _sSQL & "psn_expgrace, "
            _sSQL = _sSQL & "psn_purchdays, "
            ' Expressions without an alias, such as this NVL and the psc_pogeneration and
            ' psc_grnnonstockable ones, take Oracle-derived column names built from the expression
            ' text. Callers must read those columns by that name or by position.
            _sSQL = _sSQL & "NVL (psn_expbatch, 'Y'), "
            _sSQL = _sSQL & "NVL (PSN_PURCHTAXMRPWISE, 'N') PSN_PURCHTAXMRPWISE, "
            _sSQL = _sSQL & "NVL (PSC_BARCODE, 'N')PSC_BARCODE, "
            _sSQL = _sSQL & "NVL (psc_cess, 0) psc_cess, "
            _sSQL = _sSQL & "NVL (psc_poqtycheck, 'N') psc_poqtycheck, "
            _sSQL = _sSQL & "NVL (PSC_PURAPPROVALFORPOST, 'N') PSC_PURAPPROVALFORPOST, "
            _sSQL = _sSQL & "NVL (psc_cashtype_grn, 'Y') psc_cashtype_grn, "
            _sSQL = _sSQL & "NVL (psc_credittype_grn, 'Y') psc_credittype_grn, "
            _sSQL = _sSQL & "NVL (PSC_BARCODEQTY_IN_NUMBERS, 'N') PSC_BARCODEQTY_IN_NUMBERS, "
            ' The aliased PSN_EXPBATCH column defaults to 'N'. The unaliased NVL of the same field
            ' above defaults to 'Y'.
            _sSQL = _sSQL & "NVL (psc_pogeneration, 'S'),NVL(PSN_EXPBATCH,'N') PSN_EXPBATCH,  "
            _sSQL = _sSQL & "psn_grn_netround,nvl(PSN_GRNQTYDECIMAL,0) PSN_GRNQTYDECIMAL, "
            ' This subquery's marker comes before the st_code marker, so the session HoCode is
            ' added first. If no MULTIHOSPITAL row matches, the column is null.
            _sSQL = _sSQL & "(SELECT NVL(MHC_GST,'N') FROM MULTIHOSPITAL WHERE MH_CODE=?) MHC_GST, "
            _sSQL = _sSQL & "NVL (psc_grnnonstockable, 'N'), NVL(PSTPARAM.PSC_SUPP_ITEM,'N') PSC_SUPP_ITEM, "
            _sSQL = _sSQL & " PSC_DLNO1,"
            _sSQL = _sSQL & " PSC_DLNO2,"
            _sSQL = _sSQL & " PSC_DLNO3,"
            _sSQL = _sSQL & " PSC_DLNO4,psc_desc,nvl(psc_statecess,'N') psc_statecess,PSC_POPREFIX, "
            ' The work-order item description is null when PSC_WorkOrderItem is null or has no
            ' MEDDESC row.
            _sSQL = _sSQL & " PSC_WorkOrderItem,(Select Itc_desc From meddesc Where meddesc.it_code= PSC_WorkOrderItem) PSC_WorkOrderItemDesc "
            _sSQL = _sSQL & " FROM pstparam "
            _sSQL = _sSQL & " WHERE st_code = ?"


            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(StoreCode))


            Using dr = _OleDbCommand.ExecuteReader()


                _DataTable.Load(dr)

            End Using


            _sqlCon.Close()


            dt = _DataTable

            Return dt

        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            _OleDbCommand.Dispose()

            _sqlCon.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Returns active charges (CHC_STATUS = 'Y') sorted by description, capped at 50 rows.
    ''' Filtering by ChargeTyle and by description text is optional; an empty or blank value skips
    ''' that filter.
    ''' </summary>
    Public Function GetCharges(SearchVal As String, Optional ByVal ChargeTyle As String = "") As DataTable

        Dim dta As New DataTable

        Dim _appSetting As New AppSettings

        Dim _OleDbCommand As New OleDbCommand

        Dim _sqlCon As New OleDbConnection

        Dim _sSQL As String = ""

        Dim dt As DataTable

        Try

            With _sqlCon

                .ConnectionString = _appSetting.GetConnectionString

                .Open()

            End With


            _OleDbCommand.Connection = _sqlCon


            _sSQL = " SELECT CHARGES.CHC_DESC, nvl(CHN_PER,0) CHN_PER,"
            _sSQL = _sSQL & "CHARGES.CH_CODE, "
            _sSQL = _sSQL & "CHARGES.CHC_ALIAS, "
            _sSQL = _sSQL & "CHARGES.CHC_TYPE, "
            ' TYPENAME maps 'A' to Addition and 'D' to Deduction; any other type yields null.
            _sSQL = _sSQL & "decode(CHARGES.CHC_TYPE,'A','Addition','D','Deduction') TYPENAME, "
            _sSQL = _sSQL & "CHARGES.CHC_STATUS,nvl(CHC_EXCLUDESTOCKVAL,'N') EXCLUDESTOCKVAL "
            _sSQL = _sSQL & "FROM CHARGES "
            _sSQL = _sSQL & "WHERE CHARGES.CHC_STATUS = 'Y' "

            ' A type filter also drops charges whose CHC_EXCLUDESTOCKVAL is anything other than
            ' 'N' after NVL. The type is uppercased, so 'd' selects 'D'.
            If Len(Trim(ChargeTyle)) > 0 Then

                _sSQL = _sSQL & "AND CHARGES.CHC_TYPE = ? "
                _sSQL = _sSQL & "AND nvl(CHC_EXCLUDESTOCKVAL,'N')='N' "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ChargeTyle).ToUpper)

            End If

            ' Parameters are appended in the same order as their markers: type first, then search
            ' text. The search text is uppercased but CHC_DESC is compared as stored, so it
            ' matches only descriptions that contain the uppercase form.
            If Len(Trim(SearchVal)) > 0 Then

                _sSQL = _sSQL & "AND CHARGES.CHC_DESC like '%' || ? || '%' "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(SearchVal).ToUpper)

            End If

            _sSQL = _sSQL & "ORDER BY CHARGES.CHC_DESC ASC "
            ' The ORDER BY sits in an inner query so ROWNUM limits the rows after sorting. At the
            ' same query level, Oracle would number rows before ordering and return an unsorted
            ' 50.
            _sSQL = "SELECT * FROM (" & _sSQL & ") WHERE ROWNUM <= 50"


            _OleDbCommand.CommandText = _sSQL


            ' There is no explicit Close; Dispose in Finally closes the connection.
            Using dr = _OleDbCommand.ExecuteReader()


                dta.Load(dr)

            End Using

            dt = dta

            Return dt

        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            _OleDbCommand.Dispose()

            _sqlCon.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Asks the database function gen_purchaseno for a purchase number for the store. The result is
    ''' a one-row table whose column is PURCHASENUM, because Oracle uppercases the unquoted alias.
    ''' It uses the class-level _sqlCon, _OleDbCommand and _appSetting rather than locals and
    ''' disposes them in Finally. That state is shared by every method on the instance that does the
    ''' same.
    ''' </summary>
    Public Function GetPurchaseNO(ByVal St_Code As String) As DataTable
        Dim _sSQL As String = ""
        Dim _datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _sSQL = "select gen_purchaseno(?) purchasenum from dual"
            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(St_Code, ""))
            Using dr = _OleDbCommand.ExecuteReader()
                _datatable.Load(dr)
            End Using

            Return _datatable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetPurchaseNO, using gen_quotationno and returning the value as a String.
    ''' St_Code.Trim throws on Nothing; the Catch block logs that and returns Nothing.
    ''' </summary>
    Public Function GetQuotationNo(ByVal St_Code As String) As String
        Dim _sSQL As String = ""
        Dim _datatable As New DataTable
        Dim _Codeprv As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _sSQL = " select gen_quotationno(?) from dual "
            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", St_Code.Trim)
            ' ExecuteScalar returns the first column of the first row, which is converted
            ' implicitly to String.
            _Codeprv = _OleDbCommand.ExecuteScalar

            Return _Codeprv

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists quotations for a store and the session HoCode whose su_code is set, newest date first,
    ''' then by number descending. Searching by QtNo replaces the date range, and itcode further
    ''' restricts to quotations with that item.
    ''' </summary>
    Public Function GetQutationList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal QtNo As String = "", Optional ByVal itcode As String = "") As DataTable
        Dim _sSQL As String = ""
        Dim _datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' DISTINCT collapses the repeats created by joining quotationdetl, which yields one
            ' row per detail line.
            _sSQL = "  SELECT DISTINCT quotationmast.QU_NO, "
            _sSQL = _sSQL & "         quotationmast.QUD_DATE, "
            _sSQL = _sSQL & "         quotationmast.SU_CODE, "
            _sSQL = _sSQL & "       initcap(  quotationmast.QUC_DESC) QUC_DESC, "
            _sSQL = _sSQL & "       nvl(quotationmast.QUC_CANCEL,'N') QUC_CANCEL, "
            _sSQL = _sSQL & "         quotationmast.QUC_slno, "
            _sSQL = _sSQL & "         quotationmast.MF_CODE, "
            _sSQL = _sSQL & "       initcap(SUPPLIER.SUC_NAME) SUC_NAME, "
            _sSQL = _sSQL & "         USERS.USC_NAME, "
            ' Expiry is 'Y' only when the expiry day is before today. Expiry yesterday gives sign
            ' -1, so 'Y'. Expiry today gives 0, so 'N'. A null expiry gives a null sign, so 'N'.
            _sSQL = _sSQL & "         MEDMANUF.MFC_DESC,quotationmast.QUD_EXPIRY,nvl(quotationmast.QUN_AMOUNT,0) QUN_AMOUNT,decode(sign(trunc(quotationmast.QUD_EXPIRY)-trunc(sysdate)),-1,'Y','N') Expiry "
            _sSQL = _sSQL & "         FROM quotationmast,quotationdetl, "
            _sSQL = _sSQL & "         SUPPLIER, "
            _sSQL = _sSQL & "         USERS, "
            _sSQL = _sSQL & "         MEDMANUF "
            ' USERS is an inner join, so a quotation whose US_CODE has no USERS row is left out.
            ' The detail, supplier and manufacturer joins are outer joins, marked (+).
            _sSQL = _sSQL & "   WHERE     quotationmast.US_CODE = USERS.US_CODE "
            _sSQL = _sSQL & "         AND quotationmast.QUC_slno = quotationdetl.QUC_slno(+) "
            _sSQL = _sSQL & "         AND supplier.su_code(+) = quotationmast.su_code "
            _sSQL = _sSQL & "         AND medmanuf.mf_code(+) = quotationmast.MF_CODE "
            _sSQL = _sSQL & "         AND quotationmast.quc_stcode = ? "
            ' Each parameter is added right after its marker is appended, which keeps positional
            ' order whichever optional filters apply.
            _OleDbCommand.Parameters.AddWithValue("?", StCode.Trim)
            _sSQL = _sSQL & "         AND quotationmast.quc_mhcode = ? "
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _sSQL = _sSQL & "         AND quotationmast.su_code IS NOT NULL"
            ' A quotation-number search replaces the date range entirely. Any quotation whose
            ' QU_NO contains the text matches, regardless of DateFrm and DateTo.
            If QtNo.Trim.Length > 0 Then
                _sSQL = _sSQL & " and quotationmast.QU_NO like '%' || ? || '%' "
                _OleDbCommand.Parameters.AddWithValue("?", QtNo.Trim)
            Else
                ' The range is inclusive, from 00:00:00 on DateFrm to 23:59:59 on DateTo.
                ' InvariantCulture keeps '/' as the separator, so the text matches the TO_DATE
                ' mask on any server culture.
                _sSQL = _sSQL & "  and quotationmast.QUD_DATE >=to_date('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                 " and quotationmast.QUD_DATE <=to_date('" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            ' Comparing quotationdetl.it_code discards rows where the outer join found no detail,
            ' so only quotations containing that item remain.
            If itcode.Trim.Length > 0 Then
                _sSQL = _sSQL & " and quotationdetl.it_code=? "
                _OleDbCommand.Parameters.AddWithValue("?", itcode.Trim)
            End If
            _sSQL = _sSQL & "ORDER BY quotationmast.QUD_DATE desc, quotationmast.QU_NO DESC "
            _OleDbCommand.CommandText = _sSQL
            Using dr = _OleDbCommand.ExecuteReader()
                _datatable.Load(dr)
            End Using
            Return _datatable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches one quotation header by matching QtNo against QUC_SLNO, not QU_NO. The supplier name
    ''' comes from a scalar subquery and is null when no supplier matches; QUC_CANCEL defaults to
    ''' 'N'. Returns an empty table when nothing matches.
    ''' </summary>
    Public Function GetQutationMaster(ByVal QtNo As String) As DataTable
        Dim _sSQL As String = ""
        Dim _datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _sSQL = " SELECT  QUOTATIONMAST.QUD_DATE ,      "
            _sSQL = _sSQL & "            QUOTATIONMAST.SU_CODE , (select SUPPLIER.SUC_NAME from SUPPLIER where SUPPLIER.SU_CODE=QUOTATIONMAST.SU_CODE ) SUC_NAME,          "
            _sSQL = _sSQL & "            QUOTATIONMAST.QUC_TYPE ,          "
            _sSQL = _sSQL & "            QUOTATIONMAST.QUC_DESC , "
            _sSQL = _sSQL & "            QUOTATIONMAST.QUD_EXPIRY , "
            _sSQL = _sSQL & "            QUOTATIONMAST.QUC_SLNO ,       "
            _sSQL = _sSQL & "            QUOTATIONMAST.QU_NO ,          "
            _sSQL = _sSQL & "            QUOTATIONMAST.US_CODE, "
            _sSQL = _sSQL & "            QUOTATIONMAST.QUC_finyear,QUOTATIONMAST.QUC_mhcode,nvl(QUC_CANCEL,'N') QUC_CANCEL, "
            _sSQL = _sSQL & "         QUOTATIONMAST.QUC_stcode "
            _sSQL = _sSQL & "    FROM QUOTATIONMAST       "
            _sSQL = _sSQL & "    WHERE ( QUOTATIONMAST.QUC_SLNO = ? )   "
            _sSQL = _sSQL & "    ORDER BY QUOTATIONMAST.QUC_SLNO          ASC   "

            _OleDbCommand.CommandText = _sSQL
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(QtNo, ""))
            Using dr = _OleDbCommand.ExecuteReader()
                _datatable.Load(dr)
            End Using
            Return _datatable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
