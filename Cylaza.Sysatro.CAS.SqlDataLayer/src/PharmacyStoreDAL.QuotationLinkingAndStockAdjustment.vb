' Data-access routines for a pharmacy store run Oracle-style SQL (NVL, DUAL, SYSDATE, TO_DATE)
' over OleDb: looking up the latest quotation for an item, linking indent lines to quotations and
' queuing order-preparation rows, recording a stock adjustment, and reading adjustment settings
' and history. GetLastQuotations and SaveQuotationLinking use the class-level _sqlCon,
' _OleDbCommand and _appSetting: they set the connection string, open the connection and dispose
' both in Finally. The last three methods declare locals with the same names, which shadow those
' fields, so each builds its own connection. All SQL uses positional "?" placeholders, so the
' order of the parameter calls must match the order of the markers. Every method logs exceptions
' through SaveTextToFile with the current request's RawUrl and returns Nothing or False instead of
' throwing, so it expects to run inside a web request that has a session.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Returns a DataSet with table "QuoMaster" (one row: highest quotation serial, supplier name
    ''' and supplier code) and, when a quotation exists, table "QuoDetail" with that quotation's
    ''' qu_no and qun_rate for the item. ItemCodes is bound as one it_code value in every query. On
    ''' any exception it logs and returns Nothing. Callers must check for "QuoDetail" before reading
    ''' it, because that table is added only when a quotation serial was found.
    ''' </summary>
    Public Function GetLastQuotations(ItemCodes As String, Suppliers As String) As DataSet
        Dim QueryString As String = ""
        Dim ds As New DataSet
        Dim oAdapter As OleDb.OleDbDataAdapter
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' With no supplier given, it takes the supplier of the item's most recent purchase.
            ' row_number restarts per it_code and orders by pud_date descending, so rownumber=1 is
            ' the purmast row with the latest date. With ties on date, either row may come back.
            If Suppliers.Trim = "" Then
                QueryString = "Select su_code from ("
                QueryString = QueryString & " Select b.su_code,row_number() over (partition by a.it_code order by a.it_code,b.pud_date desc) rownumber from purdetl a, purmast b "
                QueryString = QueryString & " where a.puc_slno=b.puc_slno and a.it_code=?  "
                QueryString = QueryString & " order by a.it_code) where rownumber=1"
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.CommandText = QueryString
                _OleDbCommand.Parameters.AddWithValue("", ItemCodes.Trim)

                ' Appending "" turns a missing result into an empty string. The quotation query
                ' then runs with an empty su_code and matches nothing.
                Suppliers = _OleDbCommand.ExecuteScalar & ""
            End If

            ' Because these are aggregates with no GROUP BY, the query always returns exactly one
            ' row, even when nothing matches. In that case the row holds NULLs, which is why the
            ' check below tests quc_slno for DBNull rather than only counting rows. Cancelled
            ' detail lines and inactive quotations are excluded by the NVL defaults.
            QueryString = " SELECT MAX (quotationmast.quc_slno) quc_slno,max(SUC_NAME) SUC_NAME,max(quotationmast.su_code ) su_code "
            QueryString = QueryString & "    FROM quotationmast, quotationdetl,supplier "
            QueryString = QueryString & " WHERE     quotationmast.quc_slno = quotationdetl.quc_slno  and quotationmast.su_code = supplier.su_code "
            QueryString = QueryString & "       AND quotationmast.su_code = ? "
            QueryString = QueryString & "       AND it_code = ? "
            QueryString = QueryString & "       AND NVL (quotationdetl.quc_cancel, 'N') = 'N' "
            QueryString = QueryString & "       AND NVL (quc_active, 'Y') = 'Y' and quotationmast.quc_mhcode=?"
            _OleDbCommand.CommandText = QueryString

            ' The adapter builds its own select command on the shared connection. Its three
            ' parameters bind in order to su_code, it_code and quc_mhcode.
            oAdapter = New OleDb.OleDbDataAdapter(QueryString.Trim, _sqlCon)
            oAdapter.SelectCommand.Parameters.AddWithValue("", Suppliers.Trim)
            oAdapter.SelectCommand.Parameters.AddWithValue("", ItemCodes.Trim)
            ' The session value "HoCode" limits the lookup to quotations whose quc_mhcode matches
            ' it. A missing session entry becomes "".
            oAdapter.SelectCommand.Parameters.AddWithValue("", HttpContext.Current.Session("HoCode") & "")

            oAdapter.Fill(ds, "QuoMaster")

            ' Both conditions are needed. The aggregate row is always present, so only a non-null
            ' quc_slno shows that a quotation was found.
            If (ds.Tables("QuoMaster").Rows.Count > 0) AndAlso (Not IsDBNull(ds.Tables("QuoMaster").Rows(0).Item("quc_slno"))) Then

                QueryString = " SELECT qu_no, qun_rate "
                QueryString = QueryString & "   FROM quotationdetl "
                ' The serial found above goes into the text as a quoted literal. Only it_code and
                ' QUC_MHCODE are bound, in that order.
                QueryString = QueryString & " WHERE quc_slno = '" & ds.Tables("QuoMaster").Rows(0).Item("quc_slno") & "' AND it_code = ? and quotationdetl.QUC_MHCODE=? "
                oAdapter = New OleDb.OleDbDataAdapter(QueryString.Trim, _sqlCon)
                oAdapter.SelectCommand.Parameters.AddWithValue("", ItemCodes.Trim)
                oAdapter.SelectCommand.Parameters.AddWithValue("", HttpContext.Current.Session("HoCode") & "")
                oAdapter.Fill(ds, "QuoDetail")

            End If

            Return ds
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This cleanup runs after both the normal return and the error return. It closes and
            ' disposes the class-level connection and command.
            _OleDbCommand.Dispose()

            _sqlCon.Close()
            _sqlCon.Dispose()
            ds.Dispose()
            If oAdapter IsNot Nothing Then oAdapter.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Links each indent line in the list to its chosen quotation and supplier, and queues an
    ''' ORDERPREP row for it. When the ordered quantity exceeds the indented quantity, it also adds
    ''' a follow-up indent line. All statements run in one transaction: it returns True after
    ''' commit, and on any exception it rolls back every item and returns False.
    ''' </summary>
    Public Function SaveQuotationLinking(ListStoreQuotationLinking As List(Of StoreQuotationLinking)) As Boolean
        Dim QueryStr As String = ""
        Dim Trns As OleDbTransaction
        Try
            Dim PoAuthMarkLV2 As String
            Dim FinYear As String
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The transaction is attached to the shared command. Every statement below, including
            ' the MAX lookup, runs inside it and sees the rows already updated in this call.
            Trns = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = Trns
            PoAuthMarkLV2 = ""
            QueryStr = "select nvl(PSC_PO_REQAUTH,'N')  from pstparam where st_code =?"
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.CommandText = QueryStr
            _OleDbCommand.Parameters.AddWithValue("", HttpContext.Current.Session("StoreCounter") & "")
            ' The store parameter for the session's "StoreCounter" decides the mark. When
            ' PSC_PO_REQAUTH is "Y" the mark is "N"; any other value gives "Y". The same mark is
            ' then written to the updated indent line, the ORDERPREP row and any new indent line.
            If _OleDbCommand.ExecuteScalar = "Y" Then
                PoAuthMarkLV2 = "N"
            Else
                PoAuthMarkLV2 = "Y"
            End If

            FinYear = ""
            Dim oSettingsDAL As New SettingsDAL

            ' The financial year is worked out once, for today's date, and written into every
            ' ORDERPREP row of this call. It is not based on each item's OR_DATE.
            FinYear = oSettingsDAL.GetFinancialYear(Date.Now.Date)




            For Each oStoreQuotationLinking As StoreQuotationLinking In ListStoreQuotationLinking
                With oStoreQuotationLinking
                    ' The indent line is matched on INC_SLNO, IT_CODE and ITN_SLNO together. Its
                    ' quotation number, supplier, rate and mark are overwritten with the values
                    ' from the list.
                    QueryStr = " UPDATE INDENTDETL "
                    QueryStr = QueryStr & "   SET QU_NO = ?, "
                    QueryStr = QueryStr & "       SU_CODE = ?, "
                    QueryStr = QueryStr & "       INN_RATE = ?, "
                    QueryStr = QueryStr & "       INC_MARK_LV2 = '" & PoAuthMarkLV2 & "' "
                    QueryStr = QueryStr & " WHERE INC_SLNO = ? AND IT_CODE = ? AND ITN_SLNO = ? "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = QueryStr
                    _OleDbCommand.Parameters.AddWithValue("", .QU_NO.Trim)
                    _OleDbCommand.Parameters.AddWithValue("", .SU_CODE.Trim)
                    _OleDbCommand.Parameters.AddWithValue("", .INN_RATE & "")
                    _OleDbCommand.Parameters.AddWithValue("", .INC_SLNO.Trim)
                    _OleDbCommand.Parameters.AddWithValue("", .IT_CODE.Trim)
                    _OleDbCommand.Parameters.AddWithValue("", .ITN_SLNO & "")
                    Dim RetValue As Integer
                    RetValue = _OleDbCommand.ExecuteNonQuery
                    ' The later inserts run only when the update matched a row. A list entry whose
                    ' indent line does not exist is skipped without error, and the method still
                    ' returns True.
                    If RetValue > 0 Then
                        ' The columns are listed in the same order as the placeholders. MF_CODE,
                        ' OR_DATE, IND_FINYEAR and INC_POAUTHMARK are written as literals, so the
                        ' parameter list below skips them. Adding a column means adding its marker
                        ' and its parameter at matching positions.
                        QueryStr = " INSERT INTO ORDERPREP (IT_CODE, "
                        QueryStr = QueryStr & "                         PDN_RATE, "
                        QueryStr = QueryStr & "     ORN_QOH, "
                        QueryStr = QueryStr & "    ORN_PHQOH, "
                        QueryStr = QueryStr & "    ORN_MEDIUM, "
                        QueryStr = QueryStr & "   ORN_MINIMUM, "
                        QueryStr = QueryStr & "   ORN_MAXIMUM, "
                        QueryStr = QueryStr & "      ORN_REORDER,ORN_FREE, "
                        QueryStr = QueryStr & "                         SU_CODE, "
                        QueryStr = QueryStr & "                         MF_CODE, "
                        QueryStr = QueryStr & "                         OR_DATE, "
                        QueryStr = QueryStr & "                         IN_NO, "
                        QueryStr = QueryStr & "                         QU_NO, "
                        QueryStr = QueryStr & "                         ST_CODE, "
                        QueryStr = QueryStr & "                         ORN_MANUAL, "
                        QueryStr = QueryStr & "                         IND_FINYEAR, "
                        QueryStr = QueryStr & "                         INC_SLNO, "
                        QueryStr = QueryStr & "                         ITN_SLNO, "
                        QueryStr = QueryStr & "                         INC_POAUTHMARK, "
                        QueryStr = QueryStr & "                         ORC_MHCODE,QUC_SLNO) "
                        QueryStr = QueryStr & "     VALUES (?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             NULL, "
                        ' The date is formatted with the invariant culture and parsed back with
                        ' the same dd/MM/yyyy mask, so the server's date settings do not change
                        ' how it is read.
                        QueryStr = QueryStr & "             to_date('" & .OR_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             '" & FinYear.Trim & "', "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             ?, "
                        QueryStr = QueryStr & "             '" & PoAuthMarkLV2 & "', "
                        QueryStr = QueryStr & "             ?,?) "
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.CommandText = QueryStr
                        _OleDbCommand.Parameters.AddWithValue("", .IT_CODE.Trim)
                        _OleDbCommand.Parameters.AddWithValue("", .PDN_RATE & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ITN_QOH & "")
                        _OleDbCommand.Parameters.AddWithValue("", .PHA_STOCK & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ITN_REMEDLVL & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ITN_REMINLVL & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ITN_REMAXLVL & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ITN_REORDERQTY & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ORNfree & "")
                        _OleDbCommand.Parameters.AddWithValue("", .SU_CODE.Trim)
                        _OleDbCommand.Parameters.AddWithValue("", .IN_NO & "")
                        _OleDbCommand.Parameters.AddWithValue("", .QU_NO.Trim)
                        _OleDbCommand.Parameters.AddWithValue("", .StCode.Trim)
                        _OleDbCommand.Parameters.AddWithValue("", .ORN_MANUAL & "")
                        _OleDbCommand.Parameters.AddWithValue("", .INC_SLNO.Trim)
                        _OleDbCommand.Parameters.AddWithValue("", .ITN_SLNO & "")
                        _OleDbCommand.Parameters.AddWithValue("", .ORC_MHCODE.Trim)
                        _OleDbCommand.Parameters.AddWithValue("", .QUC_SLNO & "")
                        _OleDbCommand.ExecuteNonQuery()

                        ' A new indent line is added only when the ordered quantity is greater
                        ' than the indented quantity. Equal or smaller quantities add nothing.
                        If .InnQty < .OrderQty Then

                            QueryStr = " SELECT MAX (itn_slno) + 1 "
                            QueryStr = QueryStr & "  FROM INDENTDETL "
                            QueryStr = QueryStr & " WHERE INC_SLNO = ? "
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.CommandText = QueryStr
                            _OleDbCommand.Parameters.AddWithValue("", .INC_SLNO & "")
                            Dim Slno As Object
                            Slno = _OleDbCommand.ExecuteScalar()
                            QueryStr = " INSERT INTO INDENTDETL (INC_SLNO, "
                            QueryStr = QueryStr & "                        IT_CODE, "
                            QueryStr = QueryStr & "                        INN_QTY, "
                            QueryStr = QueryStr & "                        IND_DATE, "
                            QueryStr = QueryStr & "                        ST_CODE, "
                            QueryStr = QueryStr & "                        INC_MARK, "
                            QueryStr = QueryStr & "                        INN_ordqty, "
                            QueryStr = QueryStr & "                        itn_slno, "
                            QueryStr = QueryStr & "                        inc_mhcode, "
                            QueryStr = QueryStr & "                        INC_MARK_LV2) "
                            QueryStr = QueryStr & "     VALUES ( "
                            QueryStr = QueryStr & " ?,"
                            QueryStr = QueryStr & " ?,"
                            ' The new line keeps InnQty as INN_QTY, and INN_ordqty holds the
                            ' difference. For example, InnQty 4 and OrderQty 10 give INN_QTY 4 and
                            ' INN_ordqty 6. INC_MARK is fixed to 'Y'. ORC_MHCODE is stored as
                            ' inc_mhcode.
                            QueryStr = QueryStr & " '" & .InnQty & "',"
                            QueryStr = QueryStr & " to_date('" & .IndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                            QueryStr = QueryStr & " ?,"
                            QueryStr = QueryStr & " 'Y',"
                            QueryStr = QueryStr & " '" & .OrderQty - .InnQty & "',"
                            QueryStr = QueryStr & " '" & Slno & "',"
                            QueryStr = QueryStr & " ?,"
                            QueryStr = QueryStr & " '" & PoAuthMarkLV2 & "')"
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.CommandText = QueryStr
                            _OleDbCommand.Parameters.AddWithValue("", .INC_SLNO & "")
                            _OleDbCommand.Parameters.AddWithValue("", .IT_CODE.Trim)
                            _OleDbCommand.Parameters.AddWithValue("", .StCode.Trim)
                            _OleDbCommand.Parameters.AddWithValue("", .ORC_MHCODE & "")
                            _OleDbCommand.ExecuteNonQuery()
                        End If

                    End If


                End With
            Next

            ' Nothing is permanent until this commit, so a failure on any item leaves all indent
            ' and ORDERPREP tables as they were before the call.
            Trns.Commit()

            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trns IsNot Nothing Then Trns.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records one stock adjustment row in STKADJPST and then calls PST_PROCESSDATE for the store,
    ''' all in one transaction. It does any work only when Mode is "S". It returns True after
    ''' commit, or False after rollback and logging. The result is typed Object but always holds a
    ''' Boolean.
    ''' </summary>
    Public Function SaveStockAdjustment(StockAdjustmentDto As StoreStockAdjustmentDto, Optional Mode As String = "") As Object
        Dim _AppSetting As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim Trns As OleDbTransaction
        Dim RetValue As Integer = 0
        Dim QueryStr As String = ""
        Dim BtchReqd As String = "N"
        Try
            _sqlCon.ConnectionString = _AppSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Trns = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = Trns
            ' The first test adds nothing, so the condition reduces to Mode = "S". With the
            ' default empty Mode, the empty transaction is committed and True is returned without
            ' writing anything.
            If Not Mode = "" And Mode = "S" Then
                With StockAdjustmentDto
                    ' The current calendar year and the DTO's MhCode are passed to GEN_PST_STKADJ.
                    ' Its scalar result is stored on the DTO as StockSlNo, which is later bound to
                    ' ST_SLNO.
                    QueryStr = " SELECT GEN_PST_STKADJ (" & Date.Now.Year & ",?) FROM DUAL "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = QueryStr
                    _OleDbCommand.Parameters.AddWithValue("", .MhCode & "")
                    .StockSlNo = _OleDbCommand.ExecuteScalar

                    QueryStr = "SELECT NVL(ITC_MULTIUSE,'N') ITC_MULTIUSE FROM MEDDESC WHERE IT_CODE=?"
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = QueryStr
                    _OleDbCommand.Parameters.AddWithValue("", .ItemCode & "")
                    ' Appending "" turns a missing MEDDESC row into "", which leaves BtchReqd at
                    ' "N".
                    Dim Multiuse As String = _OleDbCommand.ExecuteScalar & ""
                    If Not IsNothing(Multiuse) AndAlso Multiuse.ToString = "Y" Then
                        BtchReqd = "Y"
                    End If

                    ' For type "E" items flagged multi-use, the purchase rate is moved to ACTPRATE
                    ' and zeroed. For example, PurRate 12.5 stores ITN_PRATE 0 and STN_ACTPRATE
                    ' 12.5. Any other item stores 12.5 in both columns.
                    If .ItemType = "E" AndAlso BtchReqd = "Y" Then
                        .ACTPRATE = .PurRate
                        .PurRate = 0
                    Else
                        .ACTPRATE = .PurRate
                    End If


                    QueryStr = " INSERT INTO STKADJPST (IT_CODE, "
                    QueryStr = QueryStr & "                       ITC_TYPE, "
                    QueryStr = QueryStr & "                       ITC_BATCHNO, "
                    QueryStr = QueryStr & "                       ITD_EXPDATE, "
                    QueryStr = QueryStr & "                       SU_CODE, "
                    QueryStr = QueryStr & "                       ITN_QTY, "
                    QueryStr = QueryStr & "                       STC_DESC, "
                    QueryStr = QueryStr & "                       ITC_PURTYPE, "
                    QueryStr = QueryStr & "                       ITN_PRATE, "
                    QueryStr = QueryStr & "                       ITC_MRPTYPE, "
                    QueryStr = QueryStr & "                       ITN_MRP, ITN_ORIGINALMRP, "
                    QueryStr = QueryStr & "                       TX_CODE, "
                    QueryStr = QueryStr & "                       STK_STCODE, "
                    QueryStr = QueryStr & "                       ITC_DOCNO, "
                    QueryStr = QueryStr & "                       ITD_DOCDT, "
                    QueryStr = QueryStr & "                       ITN_STRIP, "
                    QueryStr = QueryStr & "                       ITN_PACK, "
                    QueryStr = QueryStr & "                       US_CODE, "
                    QueryStr = QueryStr & "                       ST_SLNO, "
                    QueryStr = QueryStr & "                       STD_DATE, "
                    QueryStr = QueryStr & "                       ITC_NEW, "
                    QueryStr = QueryStr & "                       STC_CANCEL, "
                    QueryStr = QueryStr & "                       ITC_DOCTYPE, "
                    QueryStr = QueryStr & "                       ITC_SLNO, "
                    QueryStr = QueryStr & "                       ST_CODE, "
                    QueryStr = QueryStr & "                       STC_MHCODE, "
                    QueryStr = QueryStr & "                       STN_PHYSICAL_STOCK,STN_ACTPRATE) "
                    QueryStr = QueryStr & "     VALUES (?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    ' The expiry date, quantity, rates, MRPs and ACTPRATE are written into the
                    ' text, not bound, so the parameter list below has no entries for them. The
                    ' other markers bind in the order of the parameter calls from IT_CODE to
                    ' STN_PHYSICAL_STOCK.
                    QueryStr = QueryStr & "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ItemExpDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             " & .Qty & ", "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             " & .PurRate & ", "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             " & .Mrp & ", "
                    QueryStr = QueryStr & "             " & .OrgMrp & ", "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    ' The document date is written only when set. Otherwise the column gets NULL,
                    ' and in both cases the marker count is unchanged.
                    If Not IsNothing(.ItemDocDate) Then
                        QueryStr = QueryStr & "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ItemDocDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    Else
                        QueryStr = QueryStr & "            NULL, "
                    End If

                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             SYSDATE, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?, "
                    QueryStr = QueryStr & "             ?," & .ACTPRATE & ") "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = QueryStr
                    _OleDbCommand.Parameters.AddWithValue("", .ItemCode & "")
                    _OleDbCommand.Parameters.AddWithValue("", .ItemType & "")
                    _OleDbCommand.Parameters.AddWithValue("", .ItemBatchNo & "")
                    _OleDbCommand.Parameters.AddWithValue("", .SupplierCode & "")
                    ' STC_DESC is bound with an explicit VarChar type instead of a type inferred
                    ' from the value. Its value is passed as it is, without appending "".
                    Dim prmStcDesc As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarChar)
                    prmStcDesc.Value = .StcDesc
                    _OleDbCommand.Parameters.Add(prmStcDesc)
                    _OleDbCommand.Parameters.AddWithValue("", .PurType & "")
                    _OleDbCommand.Parameters.AddWithValue("", .MrpType & "")
                    _OleDbCommand.Parameters.AddWithValue("", .TaxCode & "")
                    _OleDbCommand.Parameters.AddWithValue("", .StkStoreCode & "")
                    _OleDbCommand.Parameters.AddWithValue("", .ItemDocNo & "")
                    _OleDbCommand.Parameters.AddWithValue("", .Strip & "")
                    _OleDbCommand.Parameters.AddWithValue("", .Pack & "")
                    _OleDbCommand.Parameters.AddWithValue("", .UserCode & "")
                    _OleDbCommand.Parameters.AddWithValue("", .StockSlNo & "")
                    _OleDbCommand.Parameters.AddWithValue("", .ItcNew & "")
                    _OleDbCommand.Parameters.AddWithValue("", .StcCancel & "")
                    _OleDbCommand.Parameters.AddWithValue("", .ItemDocType & "")
                    _OleDbCommand.Parameters.AddWithValue("", .ItemSlNo & "")
                    _OleDbCommand.Parameters.AddWithValue("", .StCode & "")
                    _OleDbCommand.Parameters.AddWithValue("", .MhCode & "")
                    _OleDbCommand.Parameters.AddWithValue("", .PhysicalStock & "")
                    _OleDbCommand.ExecuteNonQuery()

                    ' The procedure runs in the same transaction, after the insert. So the insert
                    ' is kept only if the procedure also succeeds. RetValue is not used in the
                    ' result.
                    QueryStr = "BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = QueryStr
                    _OleDbCommand.Parameters.AddWithValue("", .StCode & "")
                    RetValue = _OleDbCommand.ExecuteNonQuery()
                End With
            End If

            ' The connection is closed here on success, and Finally disposes it on every path.
            Trns.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            If Trns IsNot Nothing Then Trns.Rollback()
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads MHC_STOCKADJ_PHYSICALQTY from MULTIHOSPITAL for the session's "HoCode". NVL turns a
    ''' NULL column into "N". When no row matches, ExecuteScalar gives Nothing and that is returned.
    ''' On an exception it logs and returns Nothing too, so callers must handle Nothing as well as
    ''' "Y" and "N".
    ''' </summary>
    Public Function GetStockAdjustmentParams() As String
        Dim OTable As New DataTable
        Dim _AppSetting As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim RetValue As String
        Dim QueryStr As String = ""
        Try
            _sqlCon.ConnectionString = _AppSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            QueryStr = " SELECT NVL(MHC_STOCKADJ_PHYSICALQTY,'N')MHC_STOCKADJ_PHYSICALQTY  FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = ? "
            _OleDbCommand.CommandText = QueryStr
            _OleDbCommand.Parameters.AddWithValue("", HttpContext.Current.Session("HoCode") & "")
            RetValue = _OleDbCommand.ExecuteScalar()

            Return RetValue
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns STKADJPST rows for one store within a date range, optionally for one item, with item
    ''' description, batch flag, user name and a verified flag. The inner joins to MEDDESC, USERS
    ''' and MEDCATEGORY drop any adjustment without matching rows there. On an exception it logs and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetStockAdjustmentHistory(StoreCode As String, FromDate As String, ToDate As String, Optional ItemCode As String = "") As DataTable
        Dim OTable As New DataTable
        Dim _AppSetting As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim QueryStr As String = ""
        Try
            _sqlCon.ConnectionString = _AppSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            QueryStr = "  SELECT STKADJPST.ST_SLNO, STKADJPST.STD_DATE,STKADJPST.IT_CODE,STKADJPST.ITC_DOCNO,STKADJPST.ITC_DOCTYPE,STKADJPST.ITC_NEW, STKADJPST.ITC_SLNO, "
            QueryStr = QueryStr & "         STKADJPST.ITC_TYPE, "
            QueryStr = QueryStr & "         MEDDESC.ITC_DESC, "
            QueryStr = QueryStr & "         STKADJPST.ITC_BATCHNO, "
            QueryStr = QueryStr & "         STKADJPST.ITD_EXPDATE, "
            QueryStr = QueryStr & "         STKADJPST.ITN_QTY, "
            QueryStr = QueryStr & "         STKADJPST.ITN_PRATE, "
            QueryStr = QueryStr & "         STKADJPST.US_CODE, "
            QueryStr = QueryStr & "         STKADJPST.STC_DESC, MEDCATEGORY.MCC_BATCHRQD, "
            QueryStr = QueryStr & "         USERS.USC_NAME, "
            ' verified is 'Y' when at least one STOCKVERIFICATIONST row shares the adjustment's
            ' st_slno, and 'N' otherwise. COUNT never returns NULL, so the NVL always passes the
            ' count through.
            QueryStr = QueryStr & "   NVL(STKADJPST.STC_CANCEL,'N') STC_CANCEL,(select decode(nvl(count(*),0),0,'N','Y') from STOCKVERIFICATIONST where st_slno=STKADJPST.st_slno ) verified "
            QueryStr = QueryStr & "    FROM MEDDESC, STKADJPST, USERS,MEDCATEGORY "
            QueryStr = QueryStr & "   WHERE (MEDDESC.IT_CODE = STKADJPST.IT_CODE) "
            QueryStr = QueryStr & "         AND STKADJPST.US_CODE = USERS.US_CODE "
            QueryStr = QueryStr & "         AND MEDCATEGORY.MC_CODE       = MEDDESC.MC_CODE"
            ' FromDate and ToDate must be dd/MM/yyyy strings. Appending 00:00:00 and 23:59:59
            ' makes both days inclusive, so the same day passed twice returns that whole day.
            QueryStr = QueryStr & " AND STKADJPST.STD_DATE >= TO_DATE(? || ' 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            QueryStr = QueryStr & " AND STKADJPST.STD_DATE <= TO_DATE(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            _OleDbCommand.Parameters.AddWithValue("", FromDate & "")
            _OleDbCommand.Parameters.AddWithValue("", ToDate & "")
            ' The item clause and its parameter are added together, and both come before the store
            ' clause. This keeps the positional order FromDate, ToDate, optional ItemCode,
            ' StoreCode the same as the marker order.
            If Not IsNothing(ItemCode) And ItemCode <> "" Then
                QueryStr = QueryStr & "         AND STKADJPST.IT_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("", ItemCode)
            End If
            QueryStr = QueryStr & "         AND STKADJPST.ST_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("", StoreCode & "")
            ' Newest first: by date descending, then by serial descending among rows with the same
            ' timestamp.
            QueryStr = QueryStr & "ORDER BY STKADJPST.STD_DATE DESC, STKADJPST.ST_SLNO DESC "

            _OleDbCommand.CommandText = QueryStr
            ' The reader is fully read into the table and closed before the connection is disposed
            ' in Finally, so the returned table does not need the connection.
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()

                OTable.Load(_OleDbDataReader)
            End Using


            Return OTable
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
