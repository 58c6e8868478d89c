' Handles the data side of pharmacy purchase returns against an Oracle database through OleDb. It
' looks up returnable stock batches, purchase rates, return numbers and batch suppliers, and saves
' a return header with its detail lines. The lookup methods share the class-level _sqlCon and
' _OleDbCommand: each one sets the connection string, opens, runs one query with positional ?
' placeholders bound in order, and disposes both objects in Finally. SavePurchaseReturn builds its
' own connection, command and AppSettings, so its transaction does not touch the shared objects.
' Every method catches exceptions, logs the method name and current request URL through
' SaveTextToFile, and returns Nothing or 0 instead of throwing.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns at most 50 in-stock batches of one item in one store whose batch number contains
    ''' sWord. Each row is joined with its tax rates, category flags and, when present, its supplier
    ''' name.
    ''' </summary>
    Public Function GetBatchDetails(ByVal sWord As String, ByVal ItemCode As String, ByVal StoreCode As String,
                                    Optional ByVal sFrom As String = "") As DataTable
        Dim sSql As String = ""
        Dim dtItems As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sSql = " SELECT PSTMEDSTOCK.ITC_BATCHNO, "
            ' NVL turns a category with no batch-required or stockable flag into 'N'.
            sSql = sSql & "         PSTMEDSTOCK.ITD_EXPDATE,nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD,NVL(MEDCATEGORY.MCC_STOCKABLE,'N') MCC_STOCKABLE ,"
            sSql = sSql & "         PSTMEDSTOCK.ITC_MRPTYPE, "
            sSql = sSql & "         PSTMEDSTOCK.ITN_MRP, "
            sSql = sSql & "         NVL(PSTMEDSTOCK.ITN_STRIP,0) ITN_STRIP, "
            sSql = sSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) ITN_PACK, "
            ' QtyInBox is pack times strip, with a null in either counted as 0: pack 10 and strip
            ' 15 give 150, and a null pack gives 0.
            sSql = sSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) * NVL(PSTMEDSTOCK.ITN_STRIP,0) QtyInBox , "
            sSql = sSql & "         PSTMEDSTOCK.TX_CODE, "
            sSql = sSql & "         TAX.TXN_SALPER, "
            sSql = sSql & "         TAX.TXN_PURPER, "
            sSql = sSql & "         PSTMEDSTOCK.ITC_DOCNO, "
            sSql = sSql & "         PSTMEDSTOCK.ITD_DOCDT, "
            sSql = sSql & "         PSTMEDSTOCK.ITC_DOCTYPE, "
            sSql = sSql & "         PSTMEDSTOCK.ITC_SLNO, "
            sSql = sSql & "         PSTMEDSTOCK.ITN_PRATE, "
            sSql = sSql & "         PSTMEDSTOCK.ITC_PURTYPE, "
            sSql = sSql & "         PSTMEDSTOCK.SU_CODE, "
            sSql = sSql & "         PSTMEDSTOCK.IT_CODE, "
            sSql = sSql & "          PSTMEDSTOCK.ITN_QTY ITN_QTY , "
            sSql = sSql & "         nvl(PSTMEDSTOCK.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            sSql = sSql & "         PSTMEDSTOCK.PDN_BARCODE, "
            sSql = sSql & "         PSTMEDSTOCK.ST_CODE, "
            sSql = sSql & "         SUPPLIER.SUC_NAME,TAX.TXC_DESC, "
            sSql = sSql & "         MEDCATEGORY.MCC_BATCHRQD "
            ' These are comma joins, so every join condition lives in the WHERE clause below.
            sSql = sSql & "    FROM PSTMEDSTOCK, TAX,SUPPLIER,MEDCATEGORY,MEDDESC "
            sSql = sSql & "   WHERE (PSTMEDSTOCK.IT_CODE = ?) "
            sSql = sSql & "   AND PSTMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "
            sSql = sSql & "   AND meddesc.mc_code = MEDCATEGORY.MC_CODE "
            ' TAX is an inner join, so a stock row whose TX_CODE has no TAX row is left out of the
            ' result.
            sSql = sSql & "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE) "
            ' The (+) makes SUPPLIER an outer join, so stock rows with no matching supplier are
            ' still returned with a null SUC_NAME.
            sSql = sSql & "         AND(PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE(+)) "
            ' Only batches with a positive quantity on hand are offered, so exhausted batches
            ' never appear.
            sSql = sSql & "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
            ' With sFrom = "DE" expired batches are kept. Any other value, including the default
            ' empty string, drops batches whose expiry is not after the database's current date
            ' and time.
            If sFrom <> "DE" Then
                sSql = sSql & "         AND (PSTMEDSTOCK.ITD_EXPDATE > (SYSDATE)) "
            End If
            sSql = sSql & "         AND PSTMEDSTOCK.ST_CODE = ? "
            sSql = sSql & "         AND (PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE) "
            sSql = sSql & "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            ' Batch numbers and sWord are both uppercased before the match. An empty
            ' or Nothing sWord gives '%' || '' || '%', and Oracle reads '' as NULL, so this
            ' becomes '%%' and matches every batch. ROWNUM is applied before ORDER BY, so the sort
            ' only arranges the 50 or fewer rows already taken.
            sSql = sSql & "         AND (UPPER(ITC_BATCHNO) LIKE '%' || UPPER(?) || '%')    and rownum <=50   "
            ' Earliest expiry comes first, and batch number breaks ties.
            sSql = sSql & "  ORDER BY PSTMEDSTOCK.ITD_EXPDATE ASC, PSTMEDSTOCK.ITC_BATCHNO ASC "

            ' The shared command may still hold parameters from an earlier call, so they are
            ' cleared before the three new ones are bound.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.CommandText = sSql
            ' Values are bound in placeholder order: item code, store code, then search word.
            ' If(x, "") turns Nothing into an empty string, which Oracle treats as NULL, so a
            ' missing item or store code matches no rows.
            _OleDbCommand.Parameters.AddWithValue("", If(ItemCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(StoreCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(sWord, ""))
            ' Load reads every row into the table, and the Using block closes the reader before
            ' the connection is disposed in Finally.
            Using myReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dtItems.Load(myReader)
            End Using
            Return dtItems
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing rather than an empty table, so it must test for
            ' Nothing before using the result.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the purchase rate for one stock entry from the database function GET_ITEMPRATE. The
    ''' entry is keyed by document number, document type, item code and serial number, passed in
    ''' that order.
    ''' </summary>
    Public Function GetItemPrate(ByVal ITC_DOCNO As String, ByVal ITC_DECTYPE As String, ByVal IT_CODE As String, ByVal ITC_SLNO As String) As Decimal
        Dim sSql As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' NVL turns a null result into 0, so ExecuteScalar always returns a value that CDec
            ' can convert.
            sSql = " SELECT NVL(GET_ITEMPRATE(?,?,?,?),0) FROM DUAL "

            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("", If(ITC_DOCNO, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(ITC_DECTYPE, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(IT_CODE, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(ITC_SLNO, ""))

            Dim RetPrate As Decimal = CDec(_OleDbCommand.ExecuteScalar)
            Return RetPrate
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure also returns 0, so callers cannot tell a zero rate from an error except
            ' through the log.
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the next purchase return number that GEN_PURRET_NO gives for a store, outside any
    ''' transaction. SavePurchaseReturn does not use this value; it calls GEN_PURRET_NO again inside
    ''' its own transaction.
    ''' </summary>
    Public Function GetPurchaseRetNumber(ByVal StoreCode As String) As String
        Dim sSql As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' NVL supplies '000001' when the function returns null, so CStr never receives DBNull
            ' here.
            sSql = " SELECT NVL(GEN_PURRET_NO(?),'000001') FROM DUAL "
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("", If(StoreCode, ""))
            Dim ISLNumber As String = CStr(_OleDbCommand.ExecuteScalar)
            Return ISLNumber
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a purchase return only when Mode is "S". The header row and every detail row are
    ''' written in one transaction, followed by a PST_PROCESSDATE call. The result is the generated
    ''' PRC_SLNO string on success, a message string after a rollback for short stock, Nothing after
    ''' an exception, and "" when Mode is anything else. Callers must tell these cases apart by type
    ''' and value.
    ''' </summary>
    Public Function SavePurchaseReturn(ByVal PurchaseReturnDto As PurchaseReturnDTO, Optional ByVal Mode As String = "") As Object
        Dim objAppSetting As New AppSettings
        ' These locals shadow the class fields of the same names, so only this method's connection
        ' and command are used and disposed here.
        Dim _sqlCon As New OleDb.OleDbConnection
        ' The transaction stays Nothing if opening the connection fails, which is why the Catch
        ' block checks it before rolling back.
        Dim OleDbTransaction As OleDb.OleDbTransaction
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim ODP As OleDb.OleDbParameter
        Dim iCnt As Integer = 0
        Dim AccSlnumber As String = ""
        Try
            _sqlCon.ConnectionString = objAppSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            OleDbTransaction = _sqlCon.BeginTransaction
            ' Every command on this connection must carry the pending transaction, so it is
            ' attached once and reused for every statement below.
            _OleDbCommand.Transaction = OleDbTransaction

            ' The first test adds nothing, so the block runs exactly when Mode = "S".
            If Mode <> "" And Mode = "S" Then
                With PurchaseReturnDto
                    '======================= Generation of Purchase return Slno =========================================
                    sSql = " SELECT GEN_PURRET_SLNO(" & DateTime.Now.Year & ",?) FROM DUAL "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("", If(PurchaseReturnDto.MultiHospitalCode, ""))
                    ' PrcSlno is stored back on the DTO so the detail inserts reuse the same
                    ' serial, and it is also kept as the method's return value.
                    .PrcSlno = CStr(_OleDbCommand.ExecuteScalar)
                    AccSlnumber = .PrcSlno
                    '======================= Generation of Purchase return Number =========================================
                    sSql = "SELECT GEN_PURRET_NO(?) FROM DUAL "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("", If(.StCode, ""))
                    ' CStr of a DBNull result throws, so a null from GEN_PURRET_NO sends control
                    ' to the Catch block and rolls everything back. Prno is also stored on the DTO
                    ' for the detail rows.
                    .Prno = CStr(_OleDbCommand.ExecuteScalar)
                    ' The financial year is worked out from today's date, not from the bill date.
                    .FinYear = New SettingsDAL().GetFinancialYear(DateTime.Now.Date)

                    ' The header insert has 21 columns. PRD_DATE, PRC_CANCEL, PRC_IGSTBILL and,
                    ' when blank, PUCSLNO and BILLDATE are written as literals; the rest are ?
                    ' placeholders bound below in the same order. Adding a column means keeping
                    ' the column list, the VALUES list and the bind order in step.
                    sSql = " INSERT INTO PURETMAST (SU_CODE, "
                    sSql = sSql & "                       PRC_TYPE, "
                    sSql = sSql & "                       PRC_BILLNO, "
                    sSql = sSql & "                       PRC_NARR, "
                    sSql = sSql & "                       PRC_SLNO, "
                    sSql = sSql & "                       PR_NO, "
                    sSql = sSql & "                       PRD_DATE, "
                    sSql = sSql & "                       PRN_AMOUNT, "
                    sSql = sSql & "                       PRN_TAX, "
                    sSql = sSql & "                       PRC_CANCEL, "
                    sSql = sSql & "                       US_CODE, "
                    sSql = sSql & "                       PRC_FINYEAR, "
                    sSql = sSql & "                       ST_CODE, PRC_IGSTBILL, PRN_SGSTAMT, PRN_CGSTAMT, PRN_IGSTAMT, PRC_GSTSUPPLIER, PRC_PUCSLNO, PUD_BILLDATE, "
                    sSql = sSql & "                       PRC_MHCODE) "
                    sSql = sSql & "     VALUES (?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    ' The return date comes from the database clock, and each new header is marked
                    ' not cancelled with 'N'.
                    sSql = sSql & "             SYSDATE, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             'N', "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    ' The inter-state GST flag is written as a literal: False gives 'N' and True
                    ' gives 'Y'.
                    sSql = sSql & "             '" & If(.InterStateGST = False, "N", "Y") & "', "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    sSql = sSql & "             ?, "
                    ' A Nothing or empty PucSlno has length 0, so NULL is written and no parameter
                    ' is bound for it later. This test and the one before its binding must agree,
                    ' or every later parameter shifts by one.
                    If Len(.PucSlno) > 0 Then
                        sSql = sSql & "             ?, "
                    Else
                        sSql = sSql & "NULL, "
                    End If
                    ' Date.MinValue means no bill date, so NULL is stored. Any other date is
                    ' formatted as dd/MM/yyyy and parsed back by TO_DATE with the same mask.
                    If .BillDate = Date.MinValue Then
                        sSql = sSql & "NULL, "
                    Else
                        sSql = sSql & "             TO_DATE('" & New ClassDbFunctions().GetDateString(.BillDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    End If
                    sSql = sSql & "             ?) "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("", If(.MastSuCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.Prc_Type, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.BillNo, ""))
                    ' Narration is bound through an explicitly VarChar-typed parameter and, unlike
                    ' the other strings, is not passed through If(x, "").
                    ODP = New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)
                    ODP.Value = .Narration

                    _OleDbCommand.Parameters.Add(ODP)
                    _OleDbCommand.Parameters.AddWithValue("", If(.PrcSlno, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.Prno, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.PrnAmount, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.prnTax, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.UserCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.FinYear, ""))
                    _OleDbCommand.Parameters.AddWithValue("", If(.StCode, ""))
                    ' The GST amounts are bound as strings by concatenating with "", so a Nothing
                    ' amount becomes an empty string and the database converts the text to the
                    ' column's type.
                    _OleDbCommand.Parameters.AddWithValue("", "" & .SGSTAMT)
                    _OleDbCommand.Parameters.AddWithValue("", "" & .CGSTAMT)
                    _OleDbCommand.Parameters.AddWithValue("", "" & .IGSTAMT)
                    _OleDbCommand.Parameters.AddWithValue("", If(.RegisteredSupplier, ""))
                    If Len(.PucSlno) > 0 Then
                        _OleDbCommand.Parameters.AddWithValue("", .PucSlno)
                    End If
                    _OleDbCommand.Parameters.AddWithValue("", If(PurchaseReturnDto.MultiHospitalCode, ""))
                    ' Detail lines are written only when the header insert affected at least one
                    ' row.
                    iCnt = _OleDbCommand.ExecuteNonQuery

                    If iCnt > 0 Then
                        ' For each detail line the code checks stock, fetches the item description
                        ' for messages, and inserts one PURETDETL row.
                        For Each item As PurchaseReturnDetlDTO In .PurchaseRetDetl
                            With item

                                Dim PsqtyDTO As Decimal = GetitnqtyInpststock(PurchaseReturnDto.StCode,
                               .ItCode, .DocNo, .ItcSlno, .DocType)

                                ' The description is used only to build the stock error messages
                                ' below.
                                sSql = "SELECT ITC_DESC FROM MEDDESC WHERE IT_CODE=?"
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.CommandText = sSql
                                _OleDbCommand.Parameters.AddWithValue("", If(.ItCode, ""))
                                Dim ITC_DESC As Object = _OleDbCommand.ExecuteScalar

                                ' When the stock quantity is zero or negative, the rollback undoes
                                ' the header and any detail rows already inserted. The message is
                                ' then returned, and Commit is never reached.
                                If PsqtyDTO <= 0 Then
                                    OleDbTransaction.Rollback()
                                    Return "Insufficient Qty on Stock for " & ITC_DESC & "-" & .Batchno
                                End If
                                ' Val reads the leading number in Qty, and text with no leading
                                ' number gives 0. With stock 5, a Qty of "8" is rejected, while
                                ' "5" passes because equal quantities are allowed. FreeQty plays
                                ' no part in this check.
                                If PsqtyDTO < Val(.Qty) Then
                                    OleDbTransaction.Rollback()
                                    Return "Qty Must Be Less Than Stock qty for " & ITC_DESC & "-" & .Batchno
                                End If

                                ' The detail insert has 41 columns: PRD_DATE, ITD_DOCDT,
                                ' ITD_EXPDATE and PRC_CANCEL are literals, and the other 37 are
                                ' placeholders bound below in exactly the column order.
                                sSql = " INSERT INTO PURETDETL (IT_CODE, "
                                sSql = sSql & "                       ITC_BATCHNO, "
                                sSql = sSql & "                       PRN_QTY, "
                                sSql = sSql & "                       PRN_FREE, "
                                sSql = sSql & "                       ITC_PURTYPE, "
                                sSql = sSql & "                       ITN_PRATE, "
                                sSql = sSql & "                       PRN_STVAL, "
                                sSql = sSql & "                       PRN_TAXPER, "
                                sSql = sSql & "                       PRN_TAXAMT, "
                                sSql = sSql & "                       PRC_SLNO, "
                                sSql = sSql & "                       PRD_DATE, "
                                sSql = sSql & "                       PR_NO, "
                                sSql = sSql & "                       ITC_DOCTYPE, "
                                sSql = sSql & "                       ITN_ACTMRP, "
                                sSql = sSql & "                       ITN_MRP, "
                                sSql = sSql & "                       ITD_DOCDT, "
                                sSql = sSql & "                       ITC_DOCNO, "
                                sSql = sSql & "                       ITC_MRPTYPE, "
                                sSql = sSql & "                       ITN_STRIP, "
                                sSql = sSql & "                       ITC_SLNO, "
                                sSql = sSql & "                       MCC_STOCKABLE, "
                                sSql = sSql & "                       MCC_BATCHRQD, "
                                sSql = sSql & "                       ITD_EXPDATE, "
                                sSql = sSql & "                       PRN_QOH, "
                                sSql = sSql & "                       PRN_AMOUNT, "
                                sSql = sSql & "                       PRC_CANCEL, "
                                sSql = sSql & "                       SU_CODE, "
                                sSql = sSql & "                       ITN_PACK, "
                                sSql = sSql & "                       TX_CODE, "
                                sSql = sSql & "                       TXN_SALPER, "
                                sSql = sSql & "                       ST_CODE, "
                                sSql = sSql & "                       ITN_ORIGINALMRP, "
                                sSql = sSql & "                       PDN_BARCODE, PRC_RETTYPE, PRN_IGSTAMT,  PRN_IGSTPER, PRN_CGSTAMT, PRN_SGSTAMT, PRN_CGSTPER, PRN_SGSTPER, "
                                sSql = sSql & "                       PRC_MHCODE) "
                                sSql = sSql & "     VALUES (?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             SYSDATE, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                ' Document and expiry dates are written into the SQL text as
                                ' dd/MM/yyyy literals rather than bound.
                                sSql = sSql & "             TO_DATE('" & New ClassDbFunctions().GetDateString(.DocDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ExpDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             'N', "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?, "
                                sSql = sSql & "             ?) "
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.CommandText = sSql
                                _OleDbCommand.Parameters.AddWithValue("", If(.ItCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.Batchno, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Qty)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .FreeQty)
                                _OleDbCommand.Parameters.AddWithValue("", If(.PurType, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .PRate)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .PRNSTVAL)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .TaxPer)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .TaxAmt)
                                ' PrcSlno and Prno come from the header DTO, which ties each
                                ' detail row to the header inserted above.
                                _OleDbCommand.Parameters.AddWithValue("", If(PurchaseReturnDto.PrcSlno, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(PurchaseReturnDto.Prno, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.DocType, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .ActMarp)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Mrp)
                                _OleDbCommand.Parameters.AddWithValue("", If(.DocNo, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.MrpType, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .StripQty)
                                _OleDbCommand.Parameters.AddWithValue("", If(.ItcSlno, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.Stockable, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.BatchRqd, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Qoh)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Amount)
                                _OleDbCommand.Parameters.AddWithValue("", If(.SuCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.PackQty, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.TaxCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.TaxSalPer, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(PurchaseReturnDto.StCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .OriginalMrp)
                                _OleDbCommand.Parameters.AddWithValue("", If(.Barcode, ""))
                                _OleDbCommand.Parameters.AddWithValue("", If(.RtnType, ""))
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Iamt)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Iper)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Camt)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Samt)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Cper)
                                _OleDbCommand.Parameters.AddWithValue("", "" & .Sper)
                                _OleDbCommand.Parameters.AddWithValue("", If(PurchaseReturnDto.MultiHospitalCode, ""))
                                iCnt = _OleDbCommand.ExecuteNonQuery
                            End With
                        Next
                    End If

                    ' PST_PROCESSDATE runs for the store inside the same transaction, so a failure
                    ' here also rolls back the header and details. It runs even when the header
                    ' insert affected no rows.
                    sSql = "BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("", If(.StCode, ""))
                    Dim iRetVal4 As Integer = _OleDbCommand.ExecuteNonQuery
                End With
            End If
            ' Commit makes the header, details and procedure call permanent together. When Mode is
            ' not "S" it commits a transaction with no work in it.
            OleDbTransaction.Commit()
            _sqlCon.Close()
            Return AccSlnumber
        Catch ex As Exception
            ' The rollback discards every write made so far, whichever statement failed.
            If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            objAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Lists the supplier name for every stock row matching the batch and item in any store,
    ''' whatever its quantity. There is no DISTINCT, so a supplier appears once per matching stock
    ''' row, and stock rows without a matching supplier are left out by the inner join.
    ''' </summary>
    Public Function GetSupplierListofItem(ByVal ItemCode As String, ByVal BatchCode As String) As DataTable
        Dim sSql As String = ""
        Dim dtItems As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sSql = " SELECT SUC_NAME "
            sSql = sSql & "  FROM SUPPLIER, PSTMEDSTOCK "
            sSql = sSql & " WHERE     PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE "
            sSql = sSql & "       AND PSTMEDSTOCK.ITC_BATCHNO = ? "
            sSql = sSql & "       AND PSTMEDSTOCK.IT_CODE = ? "
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.CommandText = sSql
            ' The batch is bound first and the item second, matching the placeholder order in the
            ' WHERE clause.
            _OleDbCommand.Parameters.AddWithValue("", If(BatchCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(ItemCode, ""))
            Using myReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dtItems.Load(myReader)
            End Using
            Return dtItems
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


End Class
