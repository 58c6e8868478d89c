' Saves a batch of stock adjustment rows for the outlet held in the web session, all inside one
' database transaction, and offers two helpers. SaveStockAdj takes each adjustment item in turn
' and reads its current stock. For an existing batch it turns the counted quantity into a
' difference split into whole packs and loose units. It then fetches a serial number from a
' database function and writes an adjustment row and an audit row. Every item shares one
' connection, command and transaction, so either all items are committed or the whole batch is
' rolled back. GetBreakQty reads an item's breakable flag and pack size, and ToSqlText turns
' parameter values into text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IndentDAL

    ''' <summary>
    ''' Returns True once every item is inserted and committed, and False after logging any failure.
    ''' callfrom is only read, to choose the audit module label: "PB" gives Pharmacy Billing and
    ''' anything else gives Internal Indent. Items in _StockDj.stockAdj are changed in place:
    ''' PhyQty, RemLooseQty, ItcType, Slno and the stock figures, plus Docno for new items.
    ''' </summary>
    Public Function SaveStockAdj(ByVal _StockDj As StockAdjustmentDto, Optional ByRef callfrom As String = "IT") As Boolean

        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Dim objAppSettings As New AppSettings
        ' One table is reused for every item's lookup, so its rows are cleared at the top of each
        ' loop pass.
        Dim dt As New DataTable
        Dim rowIdx As Integer = 0
        Dim popup As Boolean
        Dim ChkHosp As Boolean
        Try
            ' Declared before the connection opens, so the catch block can test it for Nothing if
            ' Open or BeginTransaction fails before it is assigned.
            Dim transaction As OleDbTransaction

            Dim Qty As Double = 0
            Dim LQty As Double = 0
            Dim NewStockQty, NewStockLQty, QOH_Qty, QOH_LooseQty, Physcial_Stock As Double
            Physcial_Stock = 0
            QOH_LooseQty = 0

            Dim strsql As String
            Dim Strslno As String
            Dim LocalAdjust As Double
            Dim LocalLAdjust As Double
            Dim Balance, EstQty, IntegrQty, RemQty As Double

            Try
                con.ConnectionString = objAppSettings.GetConnectionString
                con.Open()
                cmd.Connection = con

                transaction = con.BeginTransaction
                ' The command is bound to the transaction once. Every later statement runs in it,
                ' the serial number call included, so nothing is kept until Commit.
                cmd.Transaction = transaction

                Dim ComName As String = Environment.UserName

                ' The outlet description is looked up once, before the loop, and only goes into
                ' the audit text. The first row of the result is taken, so an empty result raises
                ' here and the call returns False.
                Dim outletname As Object = Me.GetOutlets(HttpContext.Current.Session("IndentOutletCode"))(0)("OUC_DESC")

                For Each drow As StockAdjItemList In _StockDj.stockAdj
                    With drow

                        ' Clearing the rows keeps row 0 as this item's lookup rather than a
                        ' previous item's.
                        dt.Clear()

                        ' Any ItcNew value other than "N" is treated as an existing batch,
                        ' identified by item, batch, document number, document type and serial
                        ' number. "N" items are checked against item-wide totals only.
                        If drow.ItcNew <> "N" Then
                            ' DECODE turns a null or zero break quantity into 1, so the divisions
                            ' below get a nonzero divisor from this query.
                            strsql = " SELECT  NVL(PHAMEDSTOCK.ITN_QTY,0) ITN_QTY,NVL(PHAMEDSTOCK.ITN_LOOSE,0) ITN_LOOSE,NVL(PHAMEDDETL.ITN_QOH,0) ITN_QOH,NVL(PHAMEDDETL.ITN_LOSSE,0) ITN_LOSSE,NVL(PHAMEDSTOCK.ITN_ORIGINALMRP,0)  ITN_ORIGINALMRP, "
                            strsql = strsql & "  MEDDESC.ITC_DESC,NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ITN_BREAKQTY "
                            strsql = strsql & "  FROM  PHAMEDSTOCK,PHAMEDDETL,MEDDESC WHERE  PHAMEDSTOCK.IT_CODE = ?   "
                            strsql = strsql & "  AND PHAMEDSTOCK.ITC_BATCHNO = ?   AND PHAMEDSTOCK.ITC_DOCNO = ?      "
                            strsql = strsql & "  AND PHAMEDSTOCK.ITC_DOCTYPE = ? AND PHAMEDSTOCK.ITC_SLNO  = ?   "
                            strsql = strsql & "  AND PHAMEDSTOCK.OU_CODE= ?  "
                            strsql = strsql & "  AND PHAMEDSTOCK.IT_CODE =PHAMEDDETL.IT_CODE "
                            strsql = strsql & "  AND PHAMEDSTOCK.OU_CODE =PHAMEDDETL.OU_CODE "
                            strsql = strsql & "  AND MEDDESC.IT_CODE=PHAMEDSTOCK.IT_CODE "
                            cmd.CommandText = strsql
                            ' OleDb binds "?" placeholders by position and ignores the parameter
                            ' names, so parameters must be added in placeholder order.
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@ItemCode", ToSqlText(drow.ItemCode))
                            cmd.Parameters.AddWithValue("@Batch", ToSqlText(drow.Batch))
                            cmd.Parameters.AddWithValue("@Docno", ToSqlText(drow.Docno))
                            cmd.Parameters.AddWithValue("@Doctype", ToSqlText(drow.Doctype))
                            cmd.Parameters.AddWithValue("@ItcSlno", ToSqlText(drow.ItcSlno))
                            cmd.Parameters.AddWithValue("@OutletCode", ToSqlText(HttpContext.Current.Session("IndentOutletCode")))
                            Using dr As OleDbDataReader = cmd.ExecuteReader
                                dt.Load(dr)
                            End Using

                            ' QOH_Qty and QOH_LooseQty take the batch's packs and loose units,
                            ' which feed the difference and the before text of the audit row.
                            ' ITNQOH and ITNLQOH take the item-wide totals stored on the
                            ' adjustment row.
                            If dt.Rows.Count > 0 Then
                                QOH_Qty = If(IsDBNull(dt.Rows(0).Item("ITN_QTY")) = True, 0, Val(dt.Rows(0).Item("ITN_QTY")))
                                QOH_LooseQty = If(IsDBNull(dt.Rows(0).Item("ITN_LOOSE")) = True, 0, Val(dt.Rows(0).Item("ITN_LOOSE")))

                                .ITNQOH = If(IsDBNull(dt.Rows(0).Item("ITN_QOH")) = True, 0, Val(dt.Rows(0).Item("ITN_QOH")))
                                .ITNLQOH = If(IsDBNull(dt.Rows(0).Item("ITN_LOSSE")) = True, 0, Val(dt.Rows(0).Item("ITN_LOSSE")))

                                .Breakable = If(IsDBNull(dt.Rows(0).Item("ITC_BREAKABLE")) = True, "N", dt.Rows(0).Item("ITC_BREAKABLE"))
                                .BreakQty = If(IsDBNull(dt.Rows(0).Item("ITN_BREAKQTY")) = True, 0, Val(dt.Rows(0).Item("ITN_BREAKQTY")))

                                QOH_Qty = If(IsDBNull(dt.Rows(0).Item("ITN_QTY")) = True, 0, Val(dt.Rows(0).Item("ITN_QTY")))
                                QOH_LooseQty = If(IsDBNull(dt.Rows(0).Item("ITN_LOOSE")) = True, 0, Val(dt.Rows(0).Item("ITN_LOOSE")))
                            Else
                                ' Throwing here rolls back every item already inserted in this
                                ' call, because the catch rolls back the shared transaction.
                                Throw New Exception("Stock Not Found ")
                            End If

                            ' Recorded stock is converted to loose units as packs times break
                            ' quantity plus loose.
                            Physcial_Stock = Val(QOH_Qty) * Val(.BreakQty) + QOH_LooseQty

                            ' Counted stock is converted the same way. Example: break quantity 10,
                            ' recorded 5 packs and 3 loose gives 53; counted 4 packs and 8 loose
                            ' gives 48, so the difference is 5.
                            LocalLAdjust = Val(.PhyQty) * Val(.BreakQty) + .RemLooseQty
                            NewStockLQty = Physcial_Stock - LocalLAdjust

                            ' A negative difference means more was counted than recorded, and the
                            ' row is typed "E". A zero or positive difference is typed "S".
                            If NewStockLQty < 0 Then
                                drow.ItcType = "E"
                            Else
                                drow.ItcType = "S"
                            End If

                            ' The absolute difference is split back into packs and loose units.
                            ' Example: 5 / 10 = 0.5, so 0 whole packs and Round(0.5 * 10) = 5
                            ' loose. A difference of -7 gives "E", 0 packs and 7 loose.
                            EstQty = (Math.Abs(NewStockLQty) / .BreakQty)
                            IntegrQty = Math.Floor(EstQty)
                            RemQty = EstQty - IntegrQty
                            LocalLAdjust = Math.Round((RemQty * .BreakQty), 0)

                            ' PhyQty and RemLooseQty now hold the size of the difference, not the
                            ' counted stock. Its direction survives only in ItcType.
                            drow.PhyQty = Val(IntegrQty)
                            drow.RemLooseQty = Val(LocalLAdjust)

                        Else
                            ' New items have no batch row yet, so only the item-wide totals and
                            ' the pack settings are read.
                            strsql = " SELECT  NVL(PHAMEDDETL.ITN_QOH,0) ITN_QOH,NVL(PHAMEDDETL.ITN_LOSSE,0) ITN_LOSSE, "
                            strsql = strsql & "  MEDDESC.ITC_DESC,NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ITN_BREAKQTY "
                            strsql = strsql & "  FROM  PHAMEDDETL,MEDDESC WHERE  PHAMEDDETL.IT_CODE = ?   "
                            strsql = strsql & "  AND PHAMEDDETL.OU_CODE= ?  "
                            strsql = strsql & "  AND MEDDESC.IT_CODE=PHAMEDDETL.IT_CODE "
                            cmd.CommandText = strsql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@ItemCode", ToSqlText(drow.ItemCode))
                            cmd.Parameters.AddWithValue("@OutletCode", ToSqlText(HttpContext.Current.Session("IndentOutletCode")))
                            Using dr As OleDbDataReader = cmd.ExecuteReader
                                dt.Load(dr)
                            End Using
                            If dt.Rows.Count > 0 Then
                                .ITNQOH = If(IsDBNull(dt.Rows(0).Item("ITN_QOH")) = True, 0, Val(dt.Rows(0).Item("ITN_QOH")))
                                .ITNLQOH = If(IsDBNull(dt.Rows(0).Item("ITN_LOSSE")) = True, 0, Val(dt.Rows(0).Item("ITN_LOSSE")))

                                .Breakable = If(IsDBNull(dt.Rows(0).Item("ITC_BREAKABLE")) = True, "N", dt.Rows(0).Item("ITC_BREAKABLE"))
                                .BreakQty = If(IsDBNull(dt.Rows(0).Item("ITN_BREAKQTY")) = True, 0, Val(dt.Rows(0).Item("ITN_BREAKQTY")))

                                ' For new items the before text of the audit row shows the
                                ' item-wide totals.
                                QOH_Qty = If(IsDBNull(dt.Rows(0).Item("ITN_QOH")) = True, 0, Val(dt.Rows(0).Item("ITN_QOH")))
                                QOH_LooseQty = If(IsDBNull(dt.Rows(0).Item("ITN_LOSSE")) = True, 0, Val(dt.Rows(0).Item("ITN_LOSSE")))

                            Else
                                Throw New Exception(" Stock Not Found ")
                            End If

                            ' New items are always typed "E", and their PhyQty and RemLooseQty are
                            ' saved as supplied, with no difference calculation.
                            .ItcType = "E"

                        End If

                        ' The setting is read for each item. When CentralHospital is true, the
                        ' serial number function also receives the session head office code, and
                        ' the insert gains a STC_MHCODE column.
                        popup = Me.GetHospitalSettings().CentralHospital
                        cmd.Parameters.Clear()
                        If popup = True Then
                            strsql = "select   gen_pham_stkadj (?, ?) slno from dual "
                            cmd.Parameters.AddWithValue("@Year", ToSqlText(DateTime.Now.Year))
                            cmd.Parameters.AddWithValue("@HoCode", ToSqlText(HttpContext.Current.Session("Hocode")))
                        Else
                            strsql = "select   gen_pham_stkadj (?) slno from dual "
                            cmd.Parameters.AddWithValue("@Year", ToSqlText(DateTime.Now.Year))
                        End If


                        cmd.CommandText = strsql
                        ' This one serial number keys both the adjustment row and its audit row.
                        .Slno = cmd.ExecuteScalar

                        If drow.ItcNew = "N" Then
                            ' A new item has no source document, so its own serial number is used
                            ' as its document number.
                            .Docno = .Slno
                        End If

                        cmd.Parameters.Clear()
                        strsql = "  INSERT INTO STKADJPH (ST_SLNO,STD_DATE, OU_CODE, "
                        strsql = strsql & "  SU_CODE,IT_CODE,ITC_TYPE,ITC_DOCNO, "
                        strsql = strsql & "  ITC_DOCTYPE, ITC_SLNO,ITC_BATCHNO,  "
                        strsql = strsql & "  ITD_DOCDT, "
                        strsql = strsql & "  ITD_EXPDATE, "
                        strsql = strsql & "  ITC_NEW, ITN_QTY,ITN_LOOSE, "
                        strsql = strsql & "  ITC_PURTYPE,ITN_PRATE,ITC_MRPTYPE,ITN_MRP,ITN_STRIP,ITN_PACK,TX_CODE,US_CODE, "
                        strsql = strsql & "  STC_DESC,STC_CANCEL,PDN_BARCODE,ITN_QOH,ITN_LQOH, "
                        strsql = strsql & "  ITN_BCQOH,ITN_BCLQOH,STD_CANDATE,ITN_ORIGINALMRP,STC_ITC_BREAKABLE,STN_ITN_BREAKQTY, "
                        ' The column list and the value placeholders are built in step. STC_MHCODE
                        ' and its placeholder further down must both be added or both be skipped,
                        ' or every later value shifts into the wrong column.
                        If popup = True Then
                            strsql = strsql & "  STC_MHCODE,"
                        End If
                        strsql = strsql & "  STK_STCODE,STN_PHYSICAL_STOCK,STN_PHYSICAL_LSTOCK) "
                        strsql = strsql & "  values "

                        ' STD_DATE takes the database's sysdate, not the web server's clock.
                        strsql = strsql & " (?  , sysdate ,  ? ,  "
                        cmd.Parameters.AddWithValue("@Slno", ToSqlText(.Slno))
                        cmd.Parameters.AddWithValue("@OutletCode", ToSqlText(HttpContext.Current.Session("IndentOutletCode")))
                        strsql = strsql & "  ? ,  ? ,  ?  ,  ?  ,  "
                        cmd.Parameters.AddWithValue("@SuppCode", ToSqlText(.SuppCode))
                        cmd.Parameters.AddWithValue("@ItemCode", ToSqlText(.ItemCode))
                        cmd.Parameters.AddWithValue("@ItcType", ToSqlText(.ItcType))
                        cmd.Parameters.AddWithValue("@Docno", ToSqlText(.Docno))
                        strsql = strsql & "  ? , ? ,?, "
                        cmd.Parameters.AddWithValue("@Doctype", ToSqlText(.Doctype))
                        cmd.Parameters.AddWithValue("@ItcSlno", ToSqlText(.ItcSlno))
                        cmd.Parameters.AddWithValue("@Batch", ToSqlText(.Batch))
                        ' Dates are formatted as dd/MM/yyyy text and parsed back by to_date with
                        ' the same mask, so changing one format means changing the other.
                        strsql = strsql & "to_date(?,'dd/MM/yyyy'),"
                        cmd.Parameters.AddWithValue("@Docdt", ToSqlText((New ClassDbFunctions).GetDateString(.Docdt, "dd/MM/yyyy")))
                        strsql = strsql & "to_date(?,'dd/MM/yyyy'),"
                        cmd.Parameters.AddWithValue("@ExpiryDate", ToSqlText((New ClassDbFunctions).GetDateString(.ExpiryDate, "dd/MM/yyyy")))
                        strsql = strsql & " ?,?,?,"
                        cmd.Parameters.AddWithValue("@ItcNew", ToSqlText(.ItcNew))
                        ' Quantities, rates and stock figures are passed as typed values rather
                        ' than through ToSqlText.
                        cmd.Parameters.AddWithValue("@PhyQty", .PhyQty)
                        cmd.Parameters.AddWithValue("@RemLooseQty", .RemLooseQty)
                        strsql = strsql & " ?,?,?,?,?,"
                        cmd.Parameters.AddWithValue("@Purtype", ToSqlText(.Purtype))
                        cmd.Parameters.AddWithValue("@PurRate", .PurRate)
                        cmd.Parameters.AddWithValue("@MrpType", ToSqlText(.MrpType))
                        cmd.Parameters.AddWithValue("@ItemMrp", .ItemMrp)
                        cmd.Parameters.AddWithValue("@ItnStrip", ToSqlText(.ItnStrip))
                        strsql = strsql & " ? , ? ,?, "
                        cmd.Parameters.AddWithValue("@ItnPack", ToSqlText(.ItnPack))
                        cmd.Parameters.AddWithValue("@TxCode", ToSqlText(.TxCode))
                        cmd.Parameters.AddWithValue("@UserCode", ToSqlText(HttpContext.Current.Session("UserCode")))
                        ' The two literal Nulls fill STC_CANCEL and PDN_BARCODE, so a new row is
                        ' not marked cancelled.
                        strsql = strsql & " ?,Null,Null,?,?,"
                        cmd.Parameters.AddWithValue("@StcDesc", ToSqlText(.StcDesc))
                        cmd.Parameters.AddWithValue("@ItnQoh", ToSqlText(.ITNQOH))
                        cmd.Parameters.AddWithValue("@ItnLQoh", ToSqlText(.ITNLQOH))
                        ' ITN_BCQOH, ITN_BCLQOH and STD_CANDATE are written as Null.
                        strsql = strsql & " Null,Null,Null,?,?,? ,  "
                        cmd.Parameters.AddWithValue("@OrgMRP", .OrgMRP)
                        cmd.Parameters.AddWithValue("@Breakable", ToSqlText(.Breakable))
                        cmd.Parameters.AddWithValue("@BreakQty", .BreakQty)
                        If popup = True Then
                            strsql = strsql & "?,"
                            cmd.Parameters.AddWithValue("@HoCode", ToSqlText(HttpContext.Current.Session("HoCode")))
                        End If
                        strsql = strsql & "?  , ?  , ?)"
                        cmd.Parameters.AddWithValue("@StoreCode", ToSqlText(.StoreCode))
                        ' PhyStock and LooseStock come from the caller unchanged. They fill the
                        ' physical stock columns and the after text of the audit row, and are not
                        ' recalculated here.
                        cmd.Parameters.AddWithValue("@PhyStock", .PhyStock)
                        cmd.Parameters.AddWithValue("@LooseStock", .LooseStock)
                        cmd.CommandText = strsql
                        cmd.ExecuteNonQuery()

                        cmd.Parameters.Clear()
                        ' The audit row is written in the same transaction, so it is rolled back
                        ' together with its adjustment row on any failure.
                        strsql = " INSERT INTO APPLOG (APC_MODULE, "
                        strsql &= "                    APD_DATE, "
                        strsql &= "                    APC_DOCNO, "
                        strsql &= "                    APC_TYPE, "
                        strsql &= "                    APC_BEFORE, "
                        strsql &= "                    APC_ACTION, "
                        strsql &= "                    APC_AFTER, "
                        strsql &= "                    PT_NO, "
                        strsql &= "                    US_CODE, "
                        strsql &= "                    APC_REASON, "
                        strsql &= "                    apc_mhcode, "
                        strsql &= "                    apc_machine, "
                        strsql &= "                    apc_osuser, "
                        strsql &= "                    apc_modulefrom) "
                        strsql &= "     VALUES ('IT', "
                        strsql &= "             SYSDATE, "
                        strsql &= "             ?, "
                        cmd.Parameters.AddWithValue("@Slno", ToSqlText(.Slno))
                        strsql &= "             'STOCK ADJUSTMENT', "
                        strsql &= "             ? , "
                        ' The before text uses the stock just read from the database, and the
                        ' after text uses the caller's PhyStock and LooseStock.
                        cmd.Parameters.AddWithValue("@Before", ToSqlText("itemcode:" & .ItemCode & " Qty " & QOH_Qty & " Loose Qty " & QOH_LooseQty & " Outlet " & outletname))
                        strsql &= "             'M', "
                        strsql &= "             ?, "
                        cmd.Parameters.AddWithValue("@After", ToSqlText("itemcode:" & .ItemCode & " Qty " & .PhyStock & " Loose Qty " & .LooseStock & " Outlet " & outletname))
                        strsql &= "             '', "
                        strsql &= "             ?, "
                        cmd.Parameters.AddWithValue("@UserCode", ToSqlText(HttpContext.Current.Session("UserCode")))
                        strsql &= "             '', "
                        strsql &= "             ?, "
                        cmd.Parameters.AddWithValue("@HoCode", ToSqlText(HttpContext.Current.Session("HoCode")))
                        strsql &= "             ?, "
                        ' The machine is the web server's host name and the OS user is the account
                        ' running the process, captured before the loop. The application user
                        ' comes from the session.
                        cmd.Parameters.AddWithValue("@Machine", ToSqlText(System.Net.Dns.GetHostName()))
                        strsql &= "             ?, "
                        cmd.Parameters.AddWithValue("@OsUser", ToSqlText(ComName.Trim))

                        If callfrom = "PB" Then
                            strsql &= "             'Pharmacy Billing'  "
                        Else
                            strsql &= "             'Internal Indent'  "
                        End If
                        strsql &= "        )  "

                        cmd.CommandText = strsql

                        cmd.ExecuteNonQuery()

                    End With
                Next
                ' Commit runs once, after the loop. An empty stockAdj list commits nothing and
                ' still returns True.
                transaction.Commit()
                Return True
            Catch ex As Exception
                ' Building this message reads Request.RawUrl, so it depends on a current
                ' HttpContext.
                Dim exMessage = "Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                objAppSettings.SaveTextToFile(exMessage, ex, "", "")
                ' Rollback discards every row this call inserted, for all items.
                If transaction IsNot Nothing Then transaction.Rollback()
                Return False
            End Try

        Finally
            ' Finally runs after either Return, so the command and connection are disposed on
            ' success and on failure.
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection, with no transaction. Unlike the query in SaveStockAdj, a missing
    ''' break quantity comes back here as 0, not 1, so callers must not divide by it unchecked.
    ''' Returns an empty table for an unknown item, and Nothing after a logged failure.
    ''' </summary>
    Public Function GetBreakQty(ByVal ItemCode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strsql As String = ""
        Try


            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con

            strsql = " select  NVL(MEDDESC.ITC_BREAKABLE,'N')  ITC_BREAKABLE, NVL(MEDDESC.ITN_BREAKQTY,0) ITN_BREAKQTY from  meddesc  where meddesc.it_code = ? "
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("@ItemCode", ToSqlText(ItemCode))

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)

            End Using

            Return dt

        Catch ex As Exception
            Dim exMessage = "Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            objAppSettings.SaveTextToFile(exMessage, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Nothing and DBNull become an empty string, and every other value is converted with CStr.
    ''' Numbers such as the year and the QOH totals therefore reach the database as text.
    ''' </summary>
    Private Shared Function ToSqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return CStr(value)
    End Function

End Class
