' Reads and cancels supplier return statements (credit-note header and line rows), reads one saved
' purchase's header and line rows, and totals authorised order-preparation lines per supplier, all
' in Oracle SQL over OLE DB. Each method sets the connection string from _appSetting, opens the
' shared _sqlCon, binds the shared _OleDbCommand to it, clears its parameters, builds the SQL text
' by concatenation and loads the reader into a DataTable. Because OLE DB placeholders are
' positional, each parameter is added in the order its ? appears in the text. On any exception the
' method logs through _appSetting.SaveTextToFile and returns Nothing or False, and Finally
' disposes both shared objects, so each call opens a fresh connection and calls on one instance
' must not overlap.
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core.PharmacyManagement
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Lists credit-note headers for the store held in the session, optionally narrowed by a date
    ''' range, a partial document number and an exact serial number, ordered by date then number. It
    ''' returns an empty table when nothing matches and Nothing when anything throws.
    ''' </summary>
    Public Function GetReturnStatementList(ByVal _dateFrom As Date, ByVal _dateTo As Date, ByVal DocNo As String, ByVal cr_slno As String) As DataTable
        Dim sqlStmt As String = ""
        Dim dtCSIndents As New DataTable
        Dim ogenfun As New ClassDbFunctions

        Try
            ' The connection string is set again on every call because the Finally block of each
            ' method disposes _sqlCon.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            ' The command object is shared by every method here, so parameters left from an
            ' earlier call must be cleared or they would shift the positional bindings.
            _OleDbCommand.Parameters.Clear()
            sqlStmt = " SELECT crnotemast.cRD_DATE, "
            sqlStmt = sqlStmt & "         crnotemast.cR_NO, "
            sqlStmt = sqlStmt & "         crnotemast.SU_CODE, "
            sqlStmt = sqlStmt & "         crnotemast.CRC_BILLNO, "
            sqlStmt = sqlStmt & "         crnotemast.CRD_BILLDT, "
            sqlStmt = sqlStmt & "         crnotemast.CRN_CRAMT, "
            sqlStmt = sqlStmt & "         crnotemast.CRN_REPAMT, "
            sqlStmt = sqlStmt & "         crnotemast.CRN_REJAMT, "
            ' CRNOTEOTHR is outer-joined, so a header with no other-charge row gets 0 here, while
            ' CRN_OTHERMOUNT further on reads the same column without NVL and stays null. A header
            ' with several CRNOTEOTHR rows appears once per row.
            sqlStmt = sqlStmt & "         crnotemast.CRN_OTHAMT,NVL(CRNOTEOTHR.CRN_Amount,0) CRN_Amount, "
            ' A null cancel flag counts as 'N'; status reads Cancelled only for 'Y' and is blank
            ' otherwise.
            sqlStmt = sqlStmt & "         decode(nvl(crnotemast.CRC_CANCEL,'N'),'Y','Cancelled','') status,nvl(crnotemast.CRC_CANCEL,'N') CRC_CANCEL, "
            sqlStmt = sqlStmt & "         crnotemast.cr_slno,CRC_REMARKS,CRNOTEMAST.SU_CODE, "
            sqlStmt = sqlStmt & "         (select SUPPLIER.SUC_NAME from supplier where SUPPLIER.SU_CODE=CRNOTEMAST.SU_CODE) SUC_NAME,Crnoteothr.Chc_Type,CRNOTEOTHR.CRN_AMOUNT CRN_OTHERMOUNT "
            sqlStmt = sqlStmt & "    FROM crnotemast,CRNOTEOTHR "
            sqlStmt = sqlStmt & "   WHERE "
            sqlStmt = sqlStmt & "          crnotemast.st_code = ? "
            ' The store code comes from the session key StoreCounter rather than an argument, so
            ' this method, like the logging in every Catch block, needs HttpContext.Current and
            ' works only inside a web request.
            _OleDbCommand.Parameters.AddWithValue("st_code", Convert.ToString(HttpContext.Current.Session("StoreCounter")))
            sqlStmt = sqlStmt & "  AND CRNOTEMAST.CR_SLNO=CRNOTEOTHR.CR_SLNO(+) "

            ' Both dates must differ from the default Date for the range to apply; if either is
            ' Nothing, no date filter is added. The dates are written into the text rather than
            ' bound, so they add no ? and the parameter order stays st_code, cr_no, cr_slno.
            If _dateFrom <> Nothing And _dateTo <> Nothing Then
                ' The start date is pinned to 00:00:00 and the end date to 23:59:59, so the whole
                ' last day is included: from 1 March to 3 March covers everything dated on 3 March
                ' up to its last second.
                sqlStmt = sqlStmt & "  and  crnotemast.CRD_DATE between to_date('" & ogenfun.GetDateString(_dateFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & ogenfun.GetDateString(_dateTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Callers pass an empty string to skip this filter. The match is a substring match on
            ' the trimmed value, so 12 matches both CR120 and A12.
            If DocNo.Trim().Length > 0 Then
                sqlStmt = sqlStmt & " and    crnotemast.cR_NO like ('%' || ? || '%') "
                _OleDbCommand.Parameters.AddWithValue("cr_no", DocNo.Trim)
            End If

            If cr_slno.Trim.Length > 0 Then
                sqlStmt = sqlStmt & "  and crnotemast.cr_slno = ? "
                _OleDbCommand.Parameters.AddWithValue("cr_slno", cr_slno.Trim)
            End If
            sqlStmt = sqlStmt & "ORDER BY crnotemast.cRD_DATE, crnotemast.cR_NO "

            _OleDbCommand.CommandText = sqlStmt
            ' Using closes the reader as soon as the table is loaded, before Finally disposes the
            ' command and connection.
            Using drCSIndents As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtCSIndents.Load(drCSIndents)
            End Using
            Return dtCSIndents
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, which here means a failure, while an empty table
            ' means no matching rows.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one credit note that are not cancelled, with columns renamed to the
    ''' aliases callers read. It also adds constant columns, empty strings and 0 for PendingQty, so
    ''' the table carries those column names with placeholder values.
    ''' </summary>
    Public Function GetSavedReturnStatement(ByVal CrSlno As String) As DataTable
        Dim sqlStmt As String = ""
        Dim dtindents As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlStmt = " SELECT CRN_QTY CrnQty, "
            sqlStmt = sqlStmt & "       RPN_QTY RpnQty, "
            sqlStmt = sqlStmt & "       RJN_QTY RjnQty, "
            sqlStmt = sqlStmt & "       CR_SLNO, "
            sqlStmt = sqlStmt & "       CRC_DOCSLNO DocSlno, "
            sqlStmt = sqlStmt & "       CRC_TYPE TypeChar, "
            sqlStmt = sqlStmt & "       CRC_DOCNO DocNo, "
            sqlStmt = sqlStmt & "       CRC_DOCTYPE ItDocType, "
            sqlStmt = sqlStmt & "       CRC_ITCSLNO CrItSlno, "
            sqlStmt = sqlStmt & "       CRC_ITCDOCNO ItDocNo, "
            sqlStmt = sqlStmt & "       IT_CODE ItCode, "
            sqlStmt = sqlStmt & "       ITN_STRIP ItnStrip, "
            sqlStmt = sqlStmt & "       ITN_PACK ItnPack, "
            sqlStmt = sqlStmt & "       ITC_BATCHNO BatchNo, "
            sqlStmt = sqlStmt & "       ITC_SLNO ItSlno, "
            sqlStmt = sqlStmt & "      to_char(ITD_EXPDATE,'dd/MM/yyyy') PcdExpDate, "
            sqlStmt = sqlStmt & "       PDN_QTY Qty, "
            sqlStmt = sqlStmt & "       PDN_FREE, "
            sqlStmt = sqlStmt & "       PDN_RATE PdnRate, "
            sqlStmt = sqlStmt & "       PDN_TAXPER TaxPurPercent, "
            sqlStmt = sqlStmt & "       PDN_TAXAMT TaxAmount, "
            sqlStmt = sqlStmt & "       TX_CODE TaxCode, "
            sqlStmt = sqlStmt & "       ITN_MRP ItnMrp, "
            sqlStmt = sqlStmt & "       ITC_MRPTYPE MrpType, "
            sqlStmt = sqlStmt & "       ITC_PURTYPE PurchType, "
            sqlStmt = sqlStmt & "       CRC_CANCEL, "
            sqlStmt = sqlStmt & "       SU_CODE, "
            sqlStmt = sqlStmt & "       CRD_DATE, "
            sqlStmt = sqlStmt & "       ST_CODE, "
            sqlStmt = sqlStmt & "       PDN_BARCODE PdnBarCode, "
            sqlStmt = sqlStmt & "       ITN_ORIGINALMRP ItnOriginalMrp, "
            sqlStmt = sqlStmt & "       PRC_RETTYPE prc_rettype, "
            sqlStmt = sqlStmt & "       CRC_MHCODE, "
            ' TaxDesc and ItName are looked up per row by scalar subquery. RowNum numbers the rows
            ' from 1 in the order the database returns them, since there is no ORDER BY.
            sqlStmt = sqlStmt & "       (select TAX.TXC_DESC from tax where TAX.TX_CODE=CRNOTEDETL.TX_CODE) TaxDesc,''Type, RowNum "
            sqlStmt = sqlStmt & "         ,''DocNo "
            sqlStmt = sqlStmt & "        ,''DocSlno "
            sqlStmt = sqlStmt & "        ,''ItCode "
            sqlStmt = sqlStmt & "        ,    (select MEDDESC.ITC_DESC from MEDDESC where MEDDESC.It_code=CRNOTEDETL.IT_CODE) ItName "
            sqlStmt = sqlStmt & "         ,''PrPcAmount "
            sqlStmt = sqlStmt & "       ,''PdcCancel "
            sqlStmt = sqlStmt & ",''PdnAmount "
            sqlStmt = sqlStmt & "        ,''ItnRate "
            sqlStmt = sqlStmt & "        ,''McStockable "
            sqlStmt = sqlStmt & "        ,''BatchRequired "
            sqlStmt = sqlStmt & "    ,''Qoh "
            sqlStmt = sqlStmt & "        ,''SuCode "
            sqlStmt = sqlStmt & "   ,''ItnPrate "
            ' TypeString is Purchase Return only when CRC_TYPE is 'R'; every other value, null
            ' included, gets the other label.
            sqlStmt = sqlStmt & "        ,decode(CRC_TYPE,'R','Purchase Return','Purchase Claime' ) TypeString "
            sqlStmt = sqlStmt & "       ,0 PendingQty "
            sqlStmt = sqlStmt & "        ,''RpAmount "
            sqlStmt = sqlStmt & "        ,''TaxPercent "
            sqlStmt = sqlStmt & "  FROM CRNOTEDETL "
            ' A null cancel flag counts as not cancelled. Once DeleteReturnStatement has run for a
            ' serial, this query returns an empty table for it.
            sqlStmt = sqlStmt & " WHERE CR_SLNO = ?" & " AND NVL (CRC_CANCEL, 'N') <> 'Y' "
            _OleDbCommand.Parameters.AddWithValue("cr_slno", CrSlno.Trim)

            _OleDbCommand.CommandText = sqlStmt
            Using drindents As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtindents.Load(drindents)
            End Using
            Return dtindents
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels a return statement by setting CRC_CANCEL to 'Y' on its header and on all its lines;
    ''' no rows are removed. Both updates run in one transaction and True is returned after the
    ''' commit. Row counts are not checked, so a serial matching no rows still returns True.
    ''' </summary>
    Public Function DeleteReturnStatement(ByVal CrSlno As String) As Boolean
        Dim sqlStmt As String = ""
        Dim sqlTran As OleDbTransaction = Nothing
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            ' The transaction must be attached to the command as well as begun on the connection,
            ' or OLE DB rejects the command while a transaction is pending.
            sqlTran = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = sqlTran

            sqlStmt = " update CRNOTEMAST set CRC_CANCEL='Y' where CR_SLNO=?"
            _OleDbCommand.CommandText = sqlStmt
            ' Parameters are cleared and added again for each statement, so each update binds just
            ' its own single ? for the serial.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("cr_slno", CrSlno.Trim)
            _OleDbCommand.ExecuteNonQuery()

            sqlStmt = " update CRNOTEDETL set CRC_CANCEL='Y' where CR_SLNO=?"
            _OleDbCommand.CommandText = sqlStmt
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("cr_slno", CrSlno.Trim)
            _OleDbCommand.ExecuteNonQuery()

            ' The commit runs only after both updates succeed, so header and lines change
            ' together; if the second update throws, the rollback below undoes the first.
            sqlTran.Commit()
            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' sqlTran is still Nothing when the failure happens before BeginTransaction, for
            ' example when the connection fails to open, and then there is nothing to roll back.
            If sqlTran IsNot Nothing Then
                If sqlTran IsNot Nothing Then sqlTran.Rollback()
            End If
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the header of one saved purchase by its PUC_SLNO, with supplier name, manufacturer
    ''' description, creator's names and approver's name, plus derived totals and constant
    ''' placeholder columns.
    ''' </summary>
    Public Function GetSavedGRNmasterInfo(ByVal pucslno As String) As DataTable
        Dim sqlStmt As String = ""
        Dim dtgrnmaster As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlStmt = " SELECT  PURMAST.PU_NO ,  "
            sqlStmt = sqlStmt & "PURMAST.PUD_DATE ,    "
            sqlStmt = sqlStmt & "PURMAST.SU_CODE ,       "
            sqlStmt = sqlStmt & "(SELECT SUPPLIER.SUC_NAME FROM SUPPLIER WHERE SUPPLIER.SU_CODE =  PURMAST.SU_CODE) SUC_NAME,  "
            sqlStmt = sqlStmt & "PURMAST.PUC_TYPE ,        "
            sqlStmt = sqlStmt & "PURMAST.PUC_BILLNO ,       "
            sqlStmt = sqlStmt & "PURMAST.PUD_BILLDATE, "
            sqlStmt = sqlStmt & "PURMAST.PUD_RECDATE, "
            ' TMPAMT is amount plus tax plus other charges plus cess minus cash discount, with the
            ' last three read as 0 when null. For 1000, 120, 30, no cess and 50 discount it is
            ' 1100. PUN_AMOUNT and PUN_TAX have no NVL, so a null in either makes TMPAMT null.
            sqlStmt = sqlStmt & "PURMAST.pun_amount+PURMAST.pun_tax + nvl(PURMAST.PUN_OTHRAMT,0) + nvl(purmast.PUN_CESS,0) -nvl(pun_cashdiscount,0)  TMPAMT,    "
            sqlStmt = sqlStmt & "PURMAST.PUN_AMOUNT,    "
            sqlStmt = sqlStmt & "PURMAST.PUN_TAX ,        "
            sqlStmt = sqlStmt & "nvl(PURMAST.PUN_OTHRAMT,0) PUN_OTHRAMT ,        "
            ' Other charges are split into the part kept in stock value and the part that is not:
            ' with PUN_OTHRAMT 30 and PUN_OTHRAMTNOTINSTOCK 10, PUN_OTHRAMTEXCTCS is 20 and
            ' PUN_TCSCHARGE is 10.
            sqlStmt = sqlStmt & "nvl(PURMAST.PUN_OTHRAMT,0)-nvl(PURMAST.PUN_OTHRAMTNOTINSTOCK,0) PUN_OTHRAMTEXCTCS ,        "
            sqlStmt = sqlStmt & "nvl(PURMAST.PUN_OTHRAMTNOTINSTOCK,0) PUN_TCSCHARGE ,        "
            sqlStmt = sqlStmt & "PURMAST.PUC_SLNO ,         "
            sqlStmt = sqlStmt & "PURMAST.PUC_CANCEL ,        "
            sqlStmt = sqlStmt & "PURMAST.US_CODE, "
            sqlStmt = sqlStmt & "purmast.puc_finyear, "
            sqlStmt = sqlStmt & "PURMAST.PUC_DESC , "
            sqlStmt = sqlStmt & "PURMAST.ST_CODE, "
            sqlStmt = sqlStmt & "PURMAST.PUN_CESS, NVL(PURMAST.PDC_IGSTBILL,'N') PDC_IGSTBILL, PUN_SGSTAMT, PUN_CGSTAMT, PUN_IGSTAMT, NVL(PURMAST.PUC_GSTSUPPLIER,'N') PUC_GSTSUPPLIER, "
            sqlStmt = sqlStmt & "PURMAST.PUC_MFCODE PUC_MFCODE, "
            sqlStmt = sqlStmt & "(SELECT medmanuf.MFC_DESC FROM medmanuf WHERE medmanuf.MF_CODE = PURMAST.PUC_MFCODE) MFC_DESC,  "
            sqlStmt = sqlStmt & "' ' cess , 0.00 disamt, 0.00 disper,puc_approval,puc_appuscode,puc_appdate, "
            sqlStmt = sqlStmt & "purmast.puc_mhcode, 0 psn_grn_netround, nvl(pun_round,0) pun_round, "
            sqlStmt = sqlStmt & "nvl(pun_cashdiscount,0) pun_cashdiscount,nvl(pun_cashdisper,0) pun_cashdisper,nvl(pun_itothramt,0) pun_itothramt, "
            ' USERS is outer-joined on the creator, so the header row is returned even without a
            ' matching user. APPUSERNAME uses the approver's real name and falls back to the login
            ' name when it is null.
            sqlStmt = sqlStmt & " USERS.USC_NAME ,USERS.USC_REALNAME,(SELECT NVL(USC_REALNAME,USC_NAME) APPUSERNAME FROM USERS WHERE US_CODE (+)=PURMAST.PUC_APPUSCODE)APPUSERNAME, "
            sqlStmt = sqlStmt & " PURMAST.PUD_PAYDUEDATE FROM PURMAST,USERS "
            sqlStmt = sqlStmt & " WHERE ( PURMAST.PUC_SLNO = ? )    "
            _OleDbCommand.Parameters.AddWithValue("puc_slno", Trim(pucslno))
            sqlStmt = sqlStmt & " AND PURMAST.US_CODE=USERS.US_CODE(+) "

            _OleDbCommand.CommandText = sqlStmt
            Using drgrnmaster As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtgrnmaster.Load(drgrnmaster)
            End Using
            Return dtgrnmaster


        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one saved purchase with item, unit, tax and batch stock columns, plus
    ''' linked order and receipt numbers. The inner joins to MEDDESC and TAX drop any line whose
    ''' item or tax code has no match there; the stock table is outer-joined.
    ''' </summary>
    Public Function GetSavedGRNdetailInfo(ByVal pucslno As String) As DataTable
        Dim sqlStmt As String = ""
        Dim dtgrndetail As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' medstockqty comes from the outer-joined PSTMEDSTOCK and is null for a line with no
            ' matching stock row.
            sqlStmt = " SELECT  PURDETL.ITC_BATCHNO ,PSTMEDSTOCK.ITN_QTY medstockqty,  "
            sqlStmt = sqlStmt & "PURDETL.ITD_EXPDATE , MEDDESC.ITC_PURTYPE PURTYPE,   "
            sqlStmt = sqlStmt & "PURDETL.ITC_PURTYPE , MEDDESC.ITC_MRPTYPE MRPTYPE,     "
            sqlStmt = sqlStmt & "nvl(PURDETL.PDN_QTY,0) PDN_QTY ,            "
            sqlStmt = sqlStmt & "PURDETL.ITC_FRETYPE ,         "
            sqlStmt = sqlStmt & "nvl(PURDETL.PDN_FREE,0) PDN_FREE , "
            sqlStmt = sqlStmt & "nvl(PURDETL.PDN_RATE,0) PDN_RATE , "
            sqlStmt = sqlStmt & "nvl(PURDETL.PDN_TAXAMT,0) PDN_TAXAMT ,    "
            sqlStmt = sqlStmt & "nvl(purdetl.pdn_disper,0) pdn_disper, "
            sqlStmt = sqlStmt & "nvl(purdetl.pdn_disamt,0) pdn_disamt, "
            sqlStmt = sqlStmt & "PURDETL.ITC_MRPTYPE ,    "
            sqlStmt = sqlStmt & "nvl(PURDETL.ITN_MRP,0) ITN_MRP ,      "
            sqlStmt = sqlStmt & "nvl(PURDETL.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, PDN_IGSTAMT,  PDN_IGSTPER, PDN_CGSTAMT, PDN_SGSTAMT, PDN_CGSTPER, PDN_SGSTPER, "
            sqlStmt = sqlStmt & "PURDETL.TX_CODE ,           "
            sqlStmt = sqlStmt & "nvl(TAX.TXN_PURPER,0)  TXN_PURPER, TAX.TXN_SALPER ,    TXC_FREEQTYTAX, TAX.TXC_DESC, TXC_ALIAS, "
            ' TXN_MRPPER is 0 unless the tax row's TXC_purtaxcalforMRP flag is set and not 'N'; a
            ' null flag counts as 'N'.
            sqlStmt = sqlStmt & "decode(nvl(TAX.TXC_purtaxcalforMRP,'N'),'N',0,nvl(TAX.txn_mrpper,0)) TXN_MRPPER, "
            sqlStmt = sqlStmt & " MEDDESC.UN_CODE,  (SELECT UNC_ALIAS FROM UOM WHERE MEDDESC.UN_CODE = UOM.UN_CODE )  UNC_ALIAS,  "
            sqlStmt = sqlStmt & " MEDDESC.ITC_DESC, MEDDESC.ITC_ALIAS, MEDDESC.ITC_HSNCODE HSNCode,  "
            sqlStmt = sqlStmt & "PURDETL.PU_NO ,        "
            sqlStmt = sqlStmt & "PURDETL.ITN_STRIP ,   "
            sqlStmt = sqlStmt & "PURDETL.IT_CODE ,  "
            sqlStmt = sqlStmt & "PURDETL.ITN_PACK ,   "
            sqlStmt = sqlStmt & "PURDETL.PDC_DOCNO ,    "
            sqlStmt = sqlStmt & "PURDETL.PDD_DOCDT ,      "
            sqlStmt = sqlStmt & "PURDETL.PDN_TAXPER ,     "
            sqlStmt = sqlStmt & "PURDETL.PDC_CANCEL ,       "
            sqlStmt = sqlStmt & "PURDETL.PUD_DATE ,        "
            sqlStmt = sqlStmt & "PURDETL.PDC_TYPE ,         "
            ' PO_NO depends on the line type: for 'P' it is the order whose serial is the line's
            ' PDC_DOCNO, for 'G' it is the order reached through the GRN line with that serial,
            ' and for any other type it is null. MAX returns one number when several rows match.
            sqlStmt = sqlStmt & "Case Pdc_Type When 'P' Then (Select  Max(Pordmast.Po_No) From Pordmast Where Poc_Slno = Purdetl.Pdc_Docno)"
            sqlStmt = sqlStmt & "When 'G' Then  (Select Max(Pordmast.Po_No) From Pordmast , Grndetl Where Pdc_Doctype=   'P'"
            sqlStmt = sqlStmt & "And  Grndetl.Grc_Docno  = Pordmast.Poc_Slno And Purdetl.Pdc_Docno= Grndetl.Grc_Slno ) "
            sqlStmt = sqlStmt & "Else Null  End PO_NO, "
            ' GR_NO and GR_DATE are filled only for 'G' lines from the receipt whose serial is
            ' PDC_DOCNO, and are empty for every other type.
            sqlStmt = sqlStmt & "CASE WHEN PURDETL.PDC_TYPE='G' THEN (SELECT GR_NO FROM grnmast WHERE grnmast.GRC_SLNO=PURDETL.PDC_DOCNO) ELSE '' END GR_NO, "
            sqlStmt = sqlStmt & "CASE WHEN PURDETL.PDC_TYPE='G' THEN (SELECT to_char(GRD_DATE,'dd/MM/yyyy') FROM grnmast WHERE grnmast.GRC_SLNO=PURDETL.PDC_DOCNO) ELSE '' END GR_DATE, "
            sqlStmt = sqlStmt & "PURDETL.PUC_SLNO ,        "
            sqlStmt = sqlStmt & "PURDETL.ITC_SLNO ,          "
            sqlStmt = sqlStmt & "PURDETL.ITC_FLAG ,          "
            sqlStmt = sqlStmt & "PURDETL.ITC_TMP ,        "
            sqlStmt = sqlStmt & "PURDETL.MCC_BATCHRQD ,      "
            sqlStmt = sqlStmt & "PURDETL.SU_CODE  , "
            sqlStmt = sqlStmt & "purdetl.pdc_doctype   , "
            sqlStmt = sqlStmt & "purdetl.pdc_docslno, "
            sqlStmt = sqlStmt & "purdetl.pdn_stval, 0.000 grnqty, 0.000 grnfree,  "
            sqlStmt = sqlStmt & "purdetl.pdn_order, "
            sqlStmt = sqlStmt & "purdetl.st_code,0.00 val,purdetl.PDN_BARCODE,purdetl.pun_cess    , 'Y' grn_flag,'Y' prateflag, "
            sqlStmt = sqlStmt & "nvl(itn_margin,0) itn_margin, "
            sqlStmt = sqlStmt & "ITC_MRPLESS_STOCKVAL,  ITC_MARGINREQUIRED ,purdetl.puc_mhcode,purdetl.puc_taxonmrp, 0 minexpdays, "
            sqlStmt = sqlStmt & "PURDETL.PDN_OTHRAMT, PURDETL.PDN_ITOTHRAMT, '' oth_chg_slno    , nvl(PURDETL.PDC_STOCKABLE,'Y') PDC_STOCKABLE,NVL(PURDETL.PDC_OFFERITEM,'N') PDC_OFFERITEM,     "
            sqlStmt = sqlStmt & " (SELECT PO_NO FROM pordmast WHERE pordmast.POC_SLNO=PURDETL.PDC_DOCNO) PONumber ,"
            sqlStmt = sqlStmt & " (SELECT to_char(POD_date,'dd/MM/yyyy') FROM pordmast WHERE pordmast.POC_SLNO=PURDETL.PDC_DOCNO) PO_Date,(select nvl(MCN_CESSPER,0) from medcategory where medcategory.mc_code=meddesc.mc_code) MCN_CESSPER  "
            sqlStmt = sqlStmt & " FROM PURDETL, MEDDESC, TAX,PSTMEDSTOCK     "
            sqlStmt = sqlStmt & " WHERE  "
            sqlStmt = sqlStmt & "( PURDETL.IT_CODE  = MEDDESC.IT_CODE) AND TAX.TX_CODE=PURDETL.TX_CODE AND "
            sqlStmt = sqlStmt & "( PURDETL.PUC_SLNO = ? ) AND "
            _OleDbCommand.Parameters.AddWithValue("puc_slno", Trim(pucslno))
            sqlStmt = sqlStmt & "(  PURDETL.IT_CODE = PSTMEDSTOCK.IT_CODE(+) ) AND  "
            ' The stock row is matched by document: a 'G' line looks for stock under its PDC_DOCNO
            ' with document type 'G', and any other line looks under the purchase's own PUC_SLNO
            ' with type 'P'. Item, batch serial and store code must match too.
            sqlStmt = sqlStmt & "(  PSTMEDSTOCK.ITC_DOCNO(+)=  DECODE(PURDETL.PDC_TYPE,'G',PURDETL.PDC_DOCNO ,PURDETL.PUC_SLNO )) AND  "
            sqlStmt = sqlStmt & "(  PURDETL.ITC_SLNO = PSTMEDSTOCK.ITC_SLNO(+) ) AND "
            sqlStmt = sqlStmt & "(  PURDETL.ST_CODE = PSTMEDSTOCK.ST_CODE(+) ) AND "
            sqlStmt = sqlStmt & " ( PSTMEDSTOCK.itC_DOCTYPE(+) = DECODE(PURDETL.PDC_TYPE,'G','G','P' ))"
            ' Rows come back in entry order, pdn_order first, then batch serial, type, document
            ' date, document number and item code.
            sqlStmt = sqlStmt & "ORDER BY purdetl.pdn_order ASC, PURDETL.ITC_SLNO ASC, PURDETL.PDC_TYPE          ASC, "
            sqlStmt = sqlStmt & "PURDETL.PDD_DOCDT          ASC, "
            sqlStmt = sqlStmt & "PURDETL.PDC_DOCNO          ASC,            "
            sqlStmt = sqlStmt & "PURDETL.IT_CODE          ASC   "


            _OleDbCommand.CommandText = sqlStmt
            Using drgrndetail As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtgrndetail.Load(drgrndetail)
            End Using
            Return dtgrndetail
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Totals, per supplier, the authorised order-preparation lines of one store, valued at their
    ''' quoted discount and purchase tax. Each row starts with MARK 'N' and carries the supplier's
    ''' delivery text, with blank remark, dispatch and payment columns.
    ''' </summary>
    Public Function GetINDENTStoConvert(ByVal STCODE As String) As DataTable
        Dim sqlStmt As String = ""
        Dim DtIndent As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            sqlStmt = " SELECT 'N' MARK,   "
            sqlStmt = sqlStmt & "SUPPLIER.SUC_NAME, "
            sqlStmt = sqlStmt & "ORDERPREP.SU_CODE,ORDERPREP.ST_CODE , "
            ' Each line is valued at manual quantity times rate, less the quotation discount
            ' percent, plus purchase tax on the discounted value, then summed per group. For
            ' quantity 10 at rate 5 with 10 percent discount and 12 percent tax: 50, less 5 gives
            ' 45, plus 5.4 gives 50.4. A null quantity, rate, discount or tax counts as 0.
            sqlStmt = sqlStmt & "SUM(((NVL(ORDERPREP.ORN_MANUAL,0) * NVL(ORDERPREP.PDN_RATE,0)) - ((NVL(ORDERPREP.ORN_MANUAL,0) * NVL(ORDERPREP.PDN_RATE,0)) * NVL(QUOTATIONDETL.QUN_DISPER,0)*0.01))+(((NVL(ORDERPREP.ORN_MANUAL,0) * NVL(ORDERPREP.PDN_RATE,0)) - ((NVL(ORDERPREP.ORN_MANUAL,0) * NVL(ORDERPREP.PDN_RATE,0)) * NVL(QUOTATIONDETL.QUN_DISPER,0)*0.01)) * NVL(TAX.TXN_PURPER,0)*0.01)) AMT, "
            sqlStmt = sqlStmt & "NVL(POC_DESCRIPTION, 'IMMEDIATE') POC_DELIVERY, ' ' POC_REMARK,    ' 'POC_DISPATCH,''POC_PAYMENT "
            sqlStmt = sqlStmt & "FROM ORDERPREP, SUPPLIER ,MEDDESC,TAX,QUOTATIONDETL,PODELIVERYHEAD "
            sqlStmt = sqlStmt & "WHERE ORDERPREP.SU_CODE = SUPPLIER.SU_CODE  "
            ' The delivery heading is outer-joined, so a supplier with no heading still appears
            ' and POC_DELIVERY reads IMMEDIATE.
            sqlStmt = sqlStmt & "AND PODELIVERYHEAD.POC_CODE(+) = SUPPLIER.SUC_POC_CODE "
            sqlStmt = sqlStmt & "AND MEDDESC.IT_CODE=ORDERPREP.IT_CODE  "
            ' Joining on both item and quotation number means an order line with no matching
            ' quotation line is left out of the total.
            sqlStmt = sqlStmt & "AND QUOTATIONDETL.IT_CODE = ORDERPREP.IT_CODE "
            sqlStmt = sqlStmt & "AND QUOTATIONDETL.QU_NO = ORDERPREP.QU_NO "
            ' The quotation line's tax code is used when present; when it is null, the item's own
            ' tax code is used.
            sqlStmt = sqlStmt & "AND DECODE(QUOTATIONDETL.TX_CODE,NULL,MEDDESC.TX_CODE ,QUOTATIONDETL.TX_CODE) = TAX.TX_CODE AND "
            sqlStmt = sqlStmt & "ORDERPREP.ST_CODE = ? AND "
            _OleDbCommand.Parameters.AddWithValue("st_code", Trim(STCODE))
            ' Only lines whose INC_POAUTHMARK is 'Y' are counted.
            sqlStmt = sqlStmt & "ORDERPREP.INC_POAUTHMARK = 'Y' "
            ' Grouping includes the delivery description, so each supplier and store pair yields
            ' one row for each delivery text; the constant 'N' in the group does not split rows.
            sqlStmt = sqlStmt & "GROUP BY 'N',   "
            sqlStmt = sqlStmt & "SUPPLIER.SUC_NAME, ORDERPREP.SU_CODE,ORDERPREP.ST_CODE,PODELIVERYHEAD.POC_DESCRIPTION "
            sqlStmt = sqlStmt & "ORDER BY SUPPLIER.SUC_NAME "


            _OleDbCommand.CommandText = sqlStmt
            Using drView As OleDbDataReader = _OleDbCommand.ExecuteReader
                DtIndent.Load(drView)
            End Using
            Return DtIndent
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
