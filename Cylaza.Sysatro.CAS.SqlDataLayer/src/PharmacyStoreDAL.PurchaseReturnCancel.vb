' Handles purchase returns in the pharmacy store: reading a return's master row with its supplier
' name, cancelling a return inside one database transaction, listing a supplier's expired stock as
' return lines with rate, tax and totals worked out, and reading item and batch stock rows for a
' store counter. The reader methods share the class-level _sqlCon connection and _OleDbCommand.
' Each sets them up on entry and disposes them in Finally, so calls on one instance must run one
' at a time; CancelPurchaseReturn opens its own connection and command instead. All SQL uses
' positional ? markers filled through AddQueryParameter, so values must be added in the exact
' order their markers appear in the final text. On error each method writes a log entry and
' returns Nothing, or False for the cancel, so callers must test the result. Store, head-office
' and user codes come from the ASP.NET session of the current request.
Imports System.Data.OleDb
Imports System.Data
Partial Public Class PharmacyStoreDAL

#Region "Purchase Return"

    ''' <summary>
    ''' Returns the master row of one purchase return keyed by PRC_SLNO, inner-joined to SUPPLIER
    ''' for SUC_NAME, so a supplier code with no SUPPLIER row gives an empty table.
    ''' CancelPurchaseReturn reads the return type, amount, date and supplier name from this row for
    ''' its log entry.
    ''' </summary>
    Public Function GetPurchaseReturnMaster(ByVal PurSlNo As String) As DataTable

        Dim aSql As String = ""
        Dim aData As New DataTable
        Try

            ' The connection string is set on every call because the Finally block of each reader
            ' method disposes the shared connection.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Clearing first drops parameters left on the shared command by an earlier query,
            ' which would otherwise shift the positional ? values.
            _OleDbCommand.Parameters.Clear()
            aSql = " SELECT PURETMAST.SU_CODE, "
            aSql += "       PURETMAST.PRC_TYPE, "
            aSql += "       PURETMAST.PRC_BILLNO, "
            aSql += "       prc_narr, "

            aSql += "       PURETMAST.PRC_SLNO, "
            aSql += "       PURETMAST.PR_NO, "
            aSql += "       PURETMAST.PRD_DATE, "
            aSql += "       PURETMAST.PRN_AMOUNT, "
            aSql += "       PURETMAST.PRN_TAX, "
            aSql += "       PURETMAST.PRC_CANCEL, "
            aSql += "       PURETMAST.US_CODE, "
            aSql += "       PURETMAST.PRC_FINYEAR, "
            aSql += "       PURETMAST.ST_CODE, NVL(PRC_IGSTBILL,'N') PRC_IGSTBILL, NVL(PRC_GSTSUPPLIER,'N') PRC_GSTSUPPLIER, "
            ' IGST and CGST share the PRN_CGSTAMT column: a non-zero IGST amount is reported
            ' there, otherwise CGST; e.g. IGST 18 with CGST 9 gives 18, while IGST null with CGST
            ' 9 gives 9. Missing SGST and the two GST flags default to 0 and 'N'.
            aSql += "       PURETMAST.prc_mhCODE, DECODE(NVL(PRN_IGSTAMT,0),0,NVL(PRN_CGSTAMT,0), PRN_IGSTAMT) PRN_CGSTAMT, NVL(PRN_SGSTAMT,0) PRN_SGSTAMT, "
            aSql += "       SUPPLIER.SUC_NAME, "
            aSql += "       PURETMAST.PUD_BILLDATE "
            aSql += "  FROM PURETMAST, SUPPLIER "
            aSql += " WHERE PURETMAST.SU_CODE = SUPPLIER.SU_CODE "
            aSql += "       AND PURETMAST.PRC_SLNO = ? "
            AddQueryParameter(_OleDbCommand, PurSlNo)

            _OleDbCommand.CommandText = aSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                aData.Load(dr)
            End Using

            Return aData

        Catch ex As Exception
            ' The log entry names this class, this method and the requested URL, so
            ' HttpContext.Current must exist; these methods run only within a web request.
            _appSetting.SaveTextToFile("Method : " & _
                                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                      ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On any error callers get Nothing, not an empty table, so they must test for Nothing
            ' before reading Rows.
            Return Nothing
        Finally
            ' This runs on both the success and the error path. Because the shared command and
            ' connection are disposed here, the next call on this instance must rebuild both, as
            ' each method's opening lines do.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Cancels a purchase return in one transaction after two guards. The Object returned is the
    ''' refusal message String when a guard fails, True after commit, or False after any exception.
    ''' StCode selects the store whose stock is reprocessed; PRNo is used only as the document
    ''' number in the APPLOG entry.
    ''' </summary>
    Public Function CancelPurchaseReturn(ByVal PurSlno As String, _
                                      ByVal StCode As String, _
                                      ByVal PRNo As String, _
                                      Optional ByVal sReason As String = "") As Object
        ' This is a new local AppSettings instance, separate from the shared _appSetting used by
        ' the reader methods.
        Dim _appSettings As New AppSettings
        Dim _Ora_Connection As New OleDbConnection
        Dim _Ora_Command As New OleDbCommand
        Dim OleDbTrans As OleDbTransaction
        Dim aChar As Char
        Dim PrDate As Date, FaDate As Date
        Dim PRTType As Decimal
        Dim aPrtCnt As Integer = 0
        Dim aSQL As String = ""
        aChar = ""
        PRTType = 0

        Try

            Dim aTable As DataTable, aDetTable As DataTable
            Dim i As Integer
            With _Ora_Connection
                .ConnectionString = _appSettings.GetConnectionString()
                .Open()
            End With

            With _Ora_Command
                .Connection = _Ora_Connection
            End With

            ' Every read and write below runs on this transaction, so the cancel flags, stock
            ' processing and log entry are committed together by the single Commit call.
            OleDbTrans = _Ora_Connection.BeginTransaction()
            _Ora_Command.Transaction = OleDbTrans

            aSQL = " SELECT PRD_DATE"
            aSQL += " FROM PURETMAST WHERE PRC_SLNO=? "
            _Ora_Command.Parameters.Clear()
            AddQueryParameter(_Ora_Command, PurSlno)

            _Ora_Command.CommandText = aSQL

            ' ExecuteScalar returns Object, and late binding converts it to Date; a missing return
            ' row yields Nothing, which converts to Date.MinValue.
            PrDate = _Ora_Command.ExecuteScalar()

            aSQL = " SELECT pod_date "
            ' The date is read from POST rows flagged PUP for the session's head office. With no
            ' such row, FaDate becomes Date.MinValue and the check below passes unless the return
            ' date is also missing.
            aSQL += " FROM POST WHERE poc_flag = " & "'" & "PUP" & "' and MH_CODE=? "
            _Ora_Command.Parameters.Clear()
            AddQueryParameter(_Ora_Command, System.Web.HttpContext.Current.Session("HoCode"))

            _Ora_Command.CommandText = aSQL

            FaDate = _Ora_Command.ExecuteScalar()

            aSQL = " SELECT NVL (PAC_BLKPOSTEDDATA, 'N') FROM faparam WHERE FAPARAM.MH_CODE=? "
            _Ora_Command.Parameters.Clear()
            AddQueryParameter(_Ora_Command, System.Web.HttpContext.Current.Session("HoCode"))
            _Ora_Command.CommandText = aSQL
            aChar = _Ora_Command.ExecuteScalar()

            ' A return dated on or before the posted date is refused. E.g. with the return on 10
            ' March and posting through 15 March, the message is returned; with posting through 9
            ' March the cancel goes on. No update has run yet at this point.
            If PrDate <= FaDate Then
                Return "Cannot cancel Return Already Posted into FA"
            End If

            ' A Nothing result from this lookup makes Rows throw, which ends in the Catch and a
            ' False result.
            aDetTable = GetPurchaseReturnDetails(PurSlno)
            If (aDetTable.Rows.Count > 0) Then
                ' The loop counts from 1, so each row is read at index i - 1.
                For i = 1 To aDetTable.Rows.Count
                    aSQL = " SELECT PRN_SETTQTY FROM PURETDETL WHERE PURETDETL.PRC_SLNO=? AND IT_CODE=? AND ITC_DOCNO=? AND ITC_DOCTYPE=? AND ITC_SLNO=? "
                    _Ora_Command.Parameters.Clear()
                    AddQueryParameter(_Ora_Command, PurSlno)
                    ' The line of this pass, by the item and stock-line keys a return statement settles it by.
                    AddQueryParameter(_Ora_Command, aDetTable.Rows(i - 1)("IT_CODE"))
                    AddQueryParameter(_Ora_Command, aDetTable.Rows(i - 1)("ITC_DOCNO"))
                    AddQueryParameter(_Ora_Command, aDetTable.Rows(i - 1)("ITC_DOCTYPE"))
                    AddQueryParameter(_Ora_Command, aDetTable.Rows(i - 1)("ITC_SLNO"))
                    _Ora_Command.CommandText = aSQL
                    ' A settled quantity on any one line blocks the whole cancel before any update
                    ' runs. The scalar is converted to Decimal, so a line whose PRN_SETTQTY is
                    ' null ends in the Catch.
                    PRTType = _Ora_Command.ExecuteScalar()
                    If PRTType > 0 Then
                        Return "Return Statement Entered..cannot delete"
                    End If
                Next
            End If

            '*Purchase Return Master*
            aSQL = "UPDATE PURETMAST SET PRC_CANCEL='Y' WHERE PRC_SLNO=?"
            ' Both the master row and every detail line of the return are flagged PRC_CANCEL='Y';
            ' the rows are kept, not deleted.
            _Ora_Command.Parameters.Clear()
            AddQueryParameter(_Ora_Command, PurSlno)
            _Ora_Command.CommandText = aSQL
            _Ora_Command.ExecuteNonQuery()

            aSQL = "UPDATE PURETDETL SET PRC_CANCEL='Y'  WHERE PRC_SLNO=?"
            _Ora_Command.Parameters.Clear()
            AddQueryParameter(_Ora_Command, PurSlno)
            _Ora_Command.CommandText = aSQL
            _Ora_Command.ExecuteNonQuery()
            Dim _dbfunc As New ClassDbFunctions
            '*Process Stock*
            aSQL = " BEGIN  PST_PROCESSDATE(Sysdate,?); END; "
            _Ora_Command.Parameters.Clear()
            ' PST_PROCESSDATE is called with the database's Sysdate and this store code, on the
            ' open transaction, after the cancel flags are set.
            AddQueryParameter(_Ora_Command, StCode)

            _Ora_Command.CommandText = aSQL
            _Ora_Command.ExecuteNonQuery()

            ' This call goes through the shared _sqlCon, not the transaction's connection, and its
            ' Finally disposes the shared command and connection. A Nothing result makes Rows
            ' throw, which leads to rollback and False.
            aTable = GetPurchaseReturnMaster(PurSlno)
            If (aTable.Rows.Count > 0) Then

                Dim [ctype] As String = ""
                ' Any prc_type other than "C" is logged as CREDIT.
                If (aTable.Rows(0)("prc_type") = "C") Then
                    [ctype] = "CASH"
                Else
                    [ctype] = "CREDIT"
                End If
                ' The remarks read as type, supplier in brackets, amount, then counter name in
                ' brackets, e.g. CASH (<supplier>) 1250 (<counter>). The same text fills both
                ' APC_BEFORE and APC_AFTER.
                Dim remarks As Object = [ctype] & " " & "(" & aTable.Rows(0)("SUC_NAME") & ")" & " " & aTable.Rows(0)("PRN_AMOUNT") & " " & "(" & System.Web.HttpContext.Current.Session("CounterName") & ")"

                _Ora_Command.Parameters.Clear()
                ' The insert has sixteen columns: four are literals and twelve are ? markers. Each
                ' marker line is followed at once by its AddQueryParameter call, so moving a line
                ' of text without its parameter misaligns every later value.
                aSQL = " INSERT INTO APPLOG (APC_MODULE, "
                aSQL += "                    APD_DATE, "
                aSQL += "                    APC_DOCNO, "
                aSQL += "                    APD_DOCDATE, "
                aSQL += "                    APC_TYPE, "
                aSQL += "                    APC_BEFORE, "
                aSQL += "                    APC_ACTION, "
                aSQL += "                    APC_AFTER, "
                aSQL += "                    PT_NO, "
                aSQL += "                    US_CODE, "
                aSQL += "                    APC_REASON, "
                aSQL += "                    CREATED_US_CODE, "
                aSQL += "                    apc_mhcode, "
                aSQL += "                    apc_machine, "
                aSQL += "                    apc_osuser, "
                aSQL += "                    apc_modulefrom) "
                aSQL += "     VALUES ('PS', "
                aSQL += "             SYSDATE, "
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, PRNo)

                aSQL += "             TO_DATE(?,'dd/MM/yyyy'), "
                ' The return date is sent as dd/MM/yyyy text to match the TO_DATE mask, since
                ' AddQueryParameter would otherwise turn it into a culture-formatted string.
                AddQueryParameter(_Ora_Command, (New ClassDbFunctions()).GetDateString(aTable.Rows(0)("PRD_DATE"), "dd/MM/yyyy"))
                aSQL += "             'PURCHASE RETURN', "
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, remarks)
                aSQL += "             'C', "
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, remarks)
                aSQL += "             ?, "
                ' PRNo fills PT_NO as well as APC_DOCNO.
                AddQueryParameter(_Ora_Command, PRNo)

                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, System.Web.HttpContext.Current.Session("UserCode"))
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, sReason)
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, System.Web.HttpContext.Current.Session("UserCode"))
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, System.Web.HttpContext.Current.Session("HoCode"))
                aSQL += "             ?, "
                ' apc_machine gets the client address from the app settings, while apc_osuser gets
                ' the account the server process runs under, not the web user.
                AddQueryParameter(_Ora_Command, _appSettings.GetClientIPAddress())
                aSQL += "             ?, "
                AddQueryParameter(_Ora_Command, System.Environment.UserName)
                aSQL += "               ?"
                AddQueryParameter(_Ora_Command, "Store Ver. " & _appSettings.GetVersionNumber().ToString)
                aSQL += "               )"

                _Ora_Command.CommandText = aSQL
                _Ora_Command.ExecuteNonQuery()

                ' Commit happens only on this path, after the log insert, so True is returned only
                ' when the master row was found.
                OleDbTrans.Commit()
                _Ora_Connection.Close()
                Return True
            End If

        Catch ex As Exception
            ' The transaction is Nothing when the failure came before BeginTransaction, e.g. in
            ' Open, which is why the rollback is guarded.
            If OleDbTrans IsNot Nothing Then OleDbTrans.Rollback()
            _appSettings.SaveTextToFile("Method : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                        ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Only this call's own command and connection are disposed here.
            _Ora_Command.Dispose()
            _Ora_Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists stock batches of one supplier in one store that expire on or before expDate and still
    ''' have quantity, shaped as lines for an expiry return. It then adds computed rate, tax and
    ''' total columns. The zero-valued columns such as ITN_FQTY, SAVED and REMOVED, and the fixed
    ''' 'E' return type, give every row the layout of a return line.
    ''' </summary>
    Public Function GetPurchaseReturnExpiryDetails(ByVal suppcode As String, ByVal expDate As Date, ByVal st_code As String) As DataTable

        Dim aSql As String = ""
        Dim aData As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            aSql = "  SELECT  MEDDESC.ITC_DESC, "
            aSql += "         PSTMEDSTOCK.IT_CODE,    "
            aSql += "         PSTMEDSTOCK.SU_CODE,    "
            aSql += "         PSTMEDSTOCK.ITC_DOCNO,    "
            aSql += "         PSTMEDSTOCK.ITD_DOCDT AS ITD_DOCDATE,    "
            aSql += "         PSTMEDSTOCK.ITC_DOCTYPE,    "
            aSql += "         PSTMEDSTOCK.ITC_SLNO,    "
            aSql += "         PSTMEDSTOCK.ITC_BATCHNO AS ITC_BATCH,    "
            aSql += "         PSTMEDSTOCK.ITD_EXPDATE AS ITD_EXPDT,    "
            aSql += "         NVL(PSTMEDSTOCK.ITN_QTY,0)ITN_QTY,    "
            aSql += "         0  AS  ITN_FQTY, "
            aSql += "         0 AS ITN_QOH,"
            aSql += "         0 AS MCC_STOCKABLE,"
            aSql += "         NVL(MEDCATEGORY.MCC_BATCHRQD,'Y')MCC_BATCHRQD,"
            aSql += "         0 AS SAVED,"
            aSql += "         0 AS REMOVED,"
            aSql += "         PSTMEDSTOCK.ITC_PURTYPE AS ITN_PURTYPE,"
            aSql += "         NVL(PSTMEDSTOCK.ITN_PRATE,0) AS ITN_PRATE,"
            aSql += "         NVL(PSTMEDSTOCK.ITN_QTY,0) ITNBATCH_QTY,"
            aSql += "         PSTMEDSTOCK.ITC_PURTYPE AS ITC_UNIT, "
            aSql += "         NVL(PSTMEDSTOCK.ITN_MRP,0) AS ITN_MRPRATE,    "
            aSql += "         PSTMEDSTOCK.ITC_MRPTYPE AS ITN_MRPTYPE,    "
            aSql += "         PSTMEDSTOCK.ITN_STRIP,    "
            aSql += "         PSTMEDSTOCK.ITN_PACK,    "
            aSql += "         PSTMEDSTOCK.TX_CODE  ,  "
            aSql += "         NVL(tax.txn_purper,0) AS ITN_TAXPER, "
            aSql += "         NVL(tax.TXN_SALPER,0)TXN_SALPER, "
            aSql += "         NVL(PSTMEDSTOCK.ITN_ORIGINALMRP,0)ITN_ORIGINALMRP, "
            aSql += "         PSTMEDSTOCK. PDN_BARCODE, "
            aSql += "           'E' PRC_RETTYPE, NVL(PSTMEDSTOCK.ITN_PRATE,0) ITN_PRNSTVAL,  "
            aSql += "         NVL(MEDDESC.ITN_CGSTPER,0) CGSTratio ,NVL(MEDDESC.ITN_SGSTPER,0) SGSTratio      "

            ' MEDCATEGORY is joined through MEDDESC only to read MCC_BATCHRQD, which defaults to
            ' 'Y'.
            aSql += "    FROM PSTMEDSTOCK  , tax,MEDDESC,MEDCATEGORY "
            aSql += "    WHERE pstmedstock.tx_code = tax.tx_code and  "
            ' The markers come in SQL order: expiry date, supplier, then store. Each
            ' AddQueryParameter follows the text that holds its ?.
            aSql += "            ( PSTMEDSTOCK.ITD_EXPDATE <= to_date(?,'dd/MM/yyyy') ) AND "
            AddQueryParameter(_OleDbCommand, CStr(expDate))
            aSql += "         ( PSTMEDSTOCK.SU_CODE = ? )    and "
            AddQueryParameter(_OleDbCommand, suppcode)
            aSql += "             MEDDESC.IT_CODE  =  PSTMEDSTOCK.IT_CODE AND "
            aSql += "             pstmedstock.itn_qty > 0  and "
            aSql += "            pstmedstock.st_code = ?  "
            AddQueryParameter(_OleDbCommand, st_code)
            aSql += "           and medcategory.mc_code=meddesc.mc_code "
            aSql += " order by MEDDESC.ITC_DESC asc    "

            _OleDbCommand.CommandText = aSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                aData.Load(dr)
            End Using
            Dim strtax As String = ""
            ' The MHC_GST flag of the session's head office decides whether tax is charged on
            ' these lines. If no row is found, ToString on the Nothing result throws and ends in
            ' the Catch.
            aSql = " SELECT NVL(MHC_GST,'N')MHC_GST FROM MULTIHOSPITAL WHERE MH_CODE=?"
            _OleDbCommand.Parameters.Clear()
            AddQueryParameter(_OleDbCommand, System.Web.HttpContext.Current.Session("HoCode"))
            _OleDbCommand.CommandText = aSql
            strtax = _OleDbCommand.ExecuteScalar().ToString
            ' The result is already loaded into aData, so the connection is closed before the
            ' per-row computation.
            _sqlCon.Close()


            If IsNothing(aData) = False Then
                If (aData.Rows.Count > 0) Then
                    ' Columns added by name only are of type String. The values assigned below are
                    ' therefore stored as text, and the arithmetic on them relies on late-bound
                    ' conversion.
                    aData.Columns.Add("ITN_RATE")
                    aData.Columns.Add("ITN_TAXAMT")
                    aData.Columns.Add("ITN_TOTAMNT")
                    Dim rate As Double = 0
                    For Each dr As DataRow In aData.Rows

                        ' Lines of document type P or G take their rate from GetItemPrate, looked
                        ' up by document number, type, item and line number; any other type uses
                        ' the batch's own ITN_PRATE.
                        Select Case dr("ITC_DOCTYPE")
                            Case "P"
                                rate = GetItemPrate(dr("ITC_DOCNO"), dr("ITC_DOCTYPE"), dr("IT_CODE"), dr("ITC_SLNO"))
                            Case "G"
                                rate = GetItemPrate(dr("ITC_DOCNO"), dr("ITC_DOCTYPE"), dr("IT_CODE"), dr("ITC_SLNO"))
                            Case Else
                                rate = dr("ITN_PRATE")
                        End Select
                        dr("ITN_RATE") = rate
                        ' Tax is ITN_TAXPER percent of rate times quantity, or zero when the GST
                        ' flag is not Y. E.g. rate 10, quantity 5 and 12 percent give tax 6 and
                        ' total 56; with the flag off, tax is 0 and total 50.
                        dr("ITN_TAXAMT") = IIf(strtax = "Y", dr("ITN_TAXPER"), 0) * dr("ITN_RATE") * dr("ITN_QTY") / 100
                        dr("ITN_TOTAMNT") = (dr("ITN_RATE") * dr("ITN_QTY")) + dr("ITN_TAXAMT")
                    Next dr
                End If

            End If

            ' When no rows match, the table is still returned, but without the three computed
            ' columns.
            Return aData

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                                     System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                     ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Reads one active, stockable item for the session's store counter, with its tax, category,
    ''' unit and margin settings and its quantity on hand.
    ''' </summary>
    Public Function GetItemDetailsFroTempgrn(ByVal ItNo As String) As DataTable
        Dim aSql As String = ""
        Dim aData As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            aSql = " SELECT MEDDESC.ITC_DESC,nvl(MEDDESC.ITC_MRPLESS_STOCKVAL,'N')ITC_MRPLESS_STOCKVAL,"
            aSql += "         MEDDESC.IT_CODE,    "
            aSql += "         MEDDESC.ITC_ALIAS,    "
            aSql += "         MEDDESC.ITN_LPRATE,    "
            aSql += "         MEDDESC.TX_CODE,    "
            aSql += "         nvl(MEDDESC.ITN_STRIP,1) ITN_STRIP,    "
            aSql += "         nvl(MEDDESC.ITN_PACK,1) ITN_PACK,    "
            aSql += "         MEDDESC.ITC_SALTAX,    "
            aSql += "         MEDDESC.ITN_MRPACK,    "
            aSql += "         MEDDESC.ITN_MRP,    "
            aSql += "         TAX.TXC_DESC,    "
            aSql += "         TAX.TXN_PURPER,    "
            aSql += "         TAX.TXN_SALPER, "
            aSql += "         MEDCATEGORY.MCC_STOCKABLE,    "
            aSql += "         MEDCATEGORY.MCC_BATCHRQD,    "
            aSql += "         MEDCATEGORY.MCC_BATCHRQD,NVL(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER,    "
            aSql += "         MEDDESC.ITC_MRPTYPE,    "
            aSql += "         MEDDESC.ITC_PURTYPE,    "
            aSql += "         MEDDESC.ITC_FRETYPE,    "
            aSql += "         MEDCATEGORY.MCC_ALIAS,    "
            aSql += "         PSTMEDDETL.ITN_QOH,    "
            aSql += "         MEDDESC.MC_CODE  , MEDDESC.un_CODE,"
            aSql += "         UOM.UNC_ALIAS,MEDDESC.ITN_ORIGINALMRP ,ITC_LPTAX, "
            aSql += "           nvl(itn_margin ,0) itn_margin, "
            aSql += "            ITC_MRPLESS_STOCKVAL,  ITC_MARGINREQUIRED, nvl(itn_purchase_minexpday,0) itn_purchase_minexpday, "
            aSql += "            decode(nvl(TXC_purtaxcalforMRP,'N'),'N',0,nvl(txn_mrpper,0))txn_mrpper, nvl(txc_freeqtytax,'Y') txc_freeqtytax,nvl(ITN_MARGIN,0) ITN_MARGIN, "
            aSql += "    nvl(ITC_MARGINREQUIRED,'N') ITC_MARGINREQUIRED,"
            ' The margin subquery sits in the select list, so its store ? comes before those in
            ' the WHERE clause and its parameter is added first. It picks the range whose lower
            ' bound is inclusive and upper bound exclusive: with ranges 0–100 and 100–500, a last
            ' purchase rate of 100 takes the second, and no matching range gives 0.
            aSql += "  NVL((SELECT PRATEWISEITEMMARGIN.ITN_MARGINPERCENTAGE  "
            aSql += " FROM PRATEWISEITEMMARGIN WHERE PRATEWISEITEMMARGIN.ST_CODE=? "
            AddQueryParameter(_OleDbCommand, System.Web.HttpContext.Current.Session("StoreCounter"))
            aSql += "  AND PRATEWISEITEMMARGIN.ITN_PRATEFROM<=MEDDESC.ITN_LPRATE  "
            aSql += "  AND  PRATEWISEITEMMARGIN.ITN_PRATETO>MEDDESC.ITN_LPRATE),0) RANGEMARGIN,nvl(PSTMEDDETL.itn_mrpminrate,0) itn_mrpminrate,nvl(PSTMEDDETL.itn_mrpmaxrate,0) itn_mrpmaxrate  "

            aSql += "    FROM MEDDESC  , "
            aSql += "           PSTMEDDETL,    "
            aSql += "         TAX,    "
            aSql += "         MEDCATEGORY  ,UOM "
            aSql += "   WHERE ( TAX.TX_CODE = MEDDESC.TX_CODE ) and   "
            aSql += "         ( meddesc.un_code = uom.un_code) and "
            aSql += "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
            aSql += "            ( MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+)) and "
            aSql += "         ( ( MEDDESC.ITC_STATUS = 'Y' ) AND   "
            ' The item code is trimmed before binding. The PSTMEDDETL store filter keeps only
            ' items that have a detail row for that store.
            aSql += "         ( MEDCATEGORY.MCC_STOCKABLE = 'Y' ) ) and   MEDDESC.IT_CODE =?   and PSTMEDDETL.ST_CODE=?"
            AddQueryParameter(_OleDbCommand, ItNo.Trim)
            AddQueryParameter(_OleDbCommand, System.Web.HttpContext.Current.Session("StoreCounter"))
            aSql += "ORDER BY MEDDESC.ITC_DESC ASC  "

            _OleDbCommand.CommandText = aSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                aData.Load(dr)
            End Using

            Return aData

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                      ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the batches of one item in the session's store counter that have positive quantity,
    ''' with expiry truncated to the day. When expDate has text, only batches expiring strictly
    ''' after that DD/MM/YYYY date are returned; a blank or spaces-only value skips that filter.
    ''' </summary>
    Public Function GetItemStockDetails(ByVal itemCode As String, Optional ByVal expDate As String = "") As DataTable

        Dim aSql As String = ""
        Dim aData As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            aSql = "  SELECT PSTMEDSTOCK.IT_CODE,    "
            aSql += "         PSTMEDSTOCK.SU_CODE,    "
            aSql += "         PSTMEDSTOCK.ITC_BATCHNO,    "
            aSql += "         trunc(PSTMEDSTOCK.ITD_EXPDATE) ITD_EXPDATE,    "
            aSql += "         PSTMEDSTOCK.ITN_QTY   "
            aSql += "    FROM PSTMEDSTOCK   "
            aSql += "   WHERE PSTMEDSTOCK.IT_CODE =? and  "
            AddQueryParameter(_OleDbCommand, itemCode.Trim)
            aSql += "            PSTMEDSTOCK.ST_CODE = ?  "
            AddQueryParameter(_OleDbCommand, System.Web.HttpContext.Current.Session("StoreCounter"))
            ' The clause and its parameter are added together, so the marker count matches the
            ' parameter count either way.
            If Len(Trim(expDate)) > 0 Then
                aSql += " and  PSTMEDSTOCK.ITD_EXPDATE > to_date(?,'DD/MM/YYYY') "
                AddQueryParameter(_OleDbCommand, expDate)
            End If

            aSql += "     and   PSTMEDSTOCK.ITN_QTY  > 0  "
            _OleDbCommand.CommandText = aSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                aData.Load(dr)
            End Using

            Return aData

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                      ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    Private Shared Sub AddQueryParameter(ByVal command As OleDbCommand, ByVal value As Object)
        command.Parameters.AddWithValue("@p" & command.Parameters.Count.ToString(), Convert.ToString(value))
    End Sub
#End Region
End Class
