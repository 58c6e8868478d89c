' Reads and writes pharmacy stock-verification data over OLE DB against an Oracle-style schema
' that uses SYSDATE, DUAL, ADD_MONTHS and NVL. One query lists an item's recent batches in a store
' that no longer have a stock row. A save routine writes each verified line inside one
' transaction, adding a stock-adjustment row when the adjustment quantity is non-zero. The other
' methods look up item pricing, cancel reasons and verification history. Every method logs any
' exception and returns Nothing or False rather than throwing; some use connection and command
' fields shared by the class and dispose them in Finally, while others create their own.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb


Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns the distinct batches of one item in one store that appear in any of three sources
    ''' but have no matching row in pstmedstock. The sources are sismeddetl rows from the last 12
    ''' months, all pstmedstop rows, and STKADJPST rows from the last 12 months. A batch matches
    ''' pstmedstock only when item, store, batch number, expiry date and supplier code all agree, so
    ''' a batch still stocked under a different supplier is still returned. Every row carries the
    ''' constant s_flag 'N'. On failure the error is logged and Nothing is returned, so callers must
    ''' check for Nothing before using the table.
    ''' </summary>
    Public Function GetNilQtyBatchesByItemCode(ByVal StoreCode As String, ByVal ItemCode As String) As DataTable
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            ' Works through the class-level connection and command rather than local ones, and the
            ' Finally block disposes both when the method ends.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' The outer SELECT takes its column names from the first branch of the UNION ALL, so
            ' the PSC_STCODE alias in the second branch does not rename ST_CODE in the result.
            ' DISTINCT removes the duplicates that arise when the same batch appears in more than
            ' one source.
            sSql = " SELECT DISTINCT  SUC_NAME,    it_code,        itc_docno,        itc_doctype,        itd_docdt, "
            sSql += "        itc_slno,        itc_batchno,        itd_expdate,        ST_CODE, "
            sSql += "        SU_CODE,        ITC_PURTYPE,        ITN_PRATE,        ITC_MRPTYPE, "
            sSql += "        ITN_MRP,        ITN_STRIP,        ITN_PACK,        TX_CODE, "
            sSql += "        ITN_ORIGINALMRP,        'N' s_flag "
            ' Each branch joins to SUPPLIER to get SUC_NAME, so a source row whose SU_CODE has no
            ' supplier record is dropped before the stock check.
            sSql += "  FROM (SELECT  SUPPLIER.SUC_NAME, it_code,       itc_docno,       itc_doctype,       itd_docdt, "
            sSql += "       itc_slno,       itc_batchno,       ITD_EXPDATE,       ST_CODE, "
            sSql += "        sismeddetl. SU_CODE,       ITC_PURTYPE,       ITN_PRATE,       ITC_MRPTYPE, "
            sSql += "       ITN_MRP,       ITN_STRIP,       ITN_PACK,       TX_CODE,       ITN_ORIGINALMRP "
            sSql += "  FROM sismeddetl,SUPPLIER "

            sSql += " WHERE     it_code = ?" & _
                    "       AND st_code = ?  and SUPPLIER.SU_CODE=sismeddetl.SU_CODE   "

            ' The 12-month window is measured back from the database server's current time, not
            ' the web server's clock. It applies to this branch and to the STKADJPST branch only.
            sSql += "       AND sid_date >= ADD_MONTHS (SYSDATE, -12) "
            sSql += "        UNION ALL "
            sSql += "        SELECT SUPPLIER.SUC_NAME, it_code,       itc_docno,       itc_doctype,       itd_docdt, "
            sSql += "       itc_slno,       itc_batchno,       ITD_EXPDATE,       ST_CODE      PSC_STCODE, "
            sSql += "        pstmedstop.SU_CODE,       ITC_PURTYPE,       ITN_PRATE,       ITC_MRPTYPE, "
            ' Literal 0 fills ITN_ORIGINALMRP for the pstmedstop and STKADJPST branches, so only
            ' sismeddetl rows carry a real original MRP.
            sSql += "       ITN_MRP,       ITN_STRIP,       ITN_PACK,       TX_CODE,       0 "
            sSql += "  FROM pstmedstop,SUPPLIER "

            sSql += " WHERE it_code = ?" & _
                    " AND st_code = ?   and SUPPLIER.SU_CODE=pstmedstop.SU_CODE "
            sSql += "        UNION ALL "
            sSql += "        SELECT  SUPPLIER.SUC_NAME, it_code,       itc_docno,       itc_doctype,       itd_docdt, "
            sSql += "       itc_slno,       itc_batchno,       ITD_EXPDATE,       ST_CODE, "
            sSql += "       STKADJPST.SU_CODE,       ITC_PURTYPE,       ITN_PRATE,       ITC_MRPTYPE, "
            sSql += "       ITN_MRP,       ITN_STRIP,       ITN_PACK,       TX_CODE,   0 ITN_ORIGINALMRP   "
            sSql += "        FROM STKADJPST ,SUPPLIER"


            sSql += " WHERE    it_code = ?" & _
                    " AND st_code = ?  and SUPPLIER.SU_CODE=STKADJPST.SU_CODE"

            sSql += "       AND std_date >= ADD_MONTHS (SYSDATE, -12) "
            sSql += "     ) a "
            ' The anti-join compares itd_expdate by equality, so a batch whose stored expiry
            ' differs in its time portion from the pstmedstock row would count as missing.
            sSql += " WHERE NOT EXISTS "
            sSql += " (SELECT    SUC_NAME,  it_code, itc_docno,  itc_doctype,  itd_docdt,  itc_slno,  itc_batchno, itd_expdate, ST_CODE, SU_CODE,"
            sSql += " ITC_PURTYPE, ITN_PRATE,   ITC_MRPTYPE, ITN_MRP, ITN_STRIP,  ITN_PACK,TX_CODE, ITN_ORIGINALMRP FROM pstmedstock b        WHERE     a.it_code = b.it_code  "
            sSql += "      AND a.ST_CODE = B.ST_CODE      AND a.itc_batchno = b.itc_batchno "
            sSql += "      AND a.itd_expdate = b.itd_expdate and a.SU_CODE=b.SU_CODE) "

            _OleDbCommand.CommandText = sSql
            ' Clears parameters because the shared command may still hold parameters from an
            ' earlier statement. OLE DB binds the six positional placeholders in order, which is
            ' why the item/store pair is added three times, once for each UNION branch. A null
            ' code becomes an empty string.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("", If(ItemCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(StoreCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(ItemCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(StoreCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(ItemCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(StoreCode, ""))
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            ' Logs the method name, the message and the current request URL, then returns Nothing
            ' so the failure surfaces to the caller as a missing table.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves a list of verification lines in one transaction, processing each line in the same
    ''' order of steps. It draws a verification serial number and, for a line whose ItcNew is "N", a
    ''' document number. If AdjQty is non-zero, it draws an adjustment serial number and inserts a
    ''' STKADJPST row. It then inserts the STOCKVERIFICATIONST row and runs PST_PROCESSDATE for the
    ''' line's store. Generated numbers and adjusted rates are written back into the caller's DTOs.
    ''' An empty list commits an empty transaction and returns True; any failure rolls back every
    ''' line and returns False.
    ''' </summary>
    Public Function SaveStockVerification(ByVal _lstStockVerificationDto As List(Of StockVerificationDto)) As Boolean
        Dim sSql As String = ""
        Dim _AppSettings As New AppSettings
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim oDTPharmacySetup As New DataTable
        Dim oDTMaxStcSlNo As New DataTable
        Dim oDTMaxStSlNo As New DataTable
        Dim oDTMaxPdnSlNo As New DataTable
        Dim sIsMultisoruce As Object
        Dim sMultisourceResult As String = "N"
        Try
            ' Uses its own connection and command, unlike the lookup methods, so the transaction
            ' is confined to objects created here.
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbTransaction = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTransaction
            For Each _StockVerificationDto As StockVerificationDto In _lstStockVerificationDto
                With _StockVerificationDto
                    ' A verification serial number is generated per line, not per batch, so two
                    ' lines saved together receive separate STC_SLNO values. Single quotes in
                    ' MhCode are doubled so the value stays inside the SQL literal.
                    sSql = "SELECT FN_STOCKVERIFICATIONST ('" & Now.Year & "', '" & Replace(.MhCode, "'", "''") & "') FROM DUAL"
                    _OleDbCommand.CommandText = sSql
                    .StcSlNo = CStr(_OleDbCommand.ExecuteScalar())

                    ' The document-number command is prepared for every line but executed only for
                    ' lines whose ItcNew is "N". Other lines keep whatever ItcDocNo the caller
                    ' supplied.
                    sSql = "SELECT GEN_PST_STKADJ ('" & Now.Year & "', '" & Replace(.MhCode, "'", "''") & "') FROM DUAL"
                    _OleDbCommand.CommandText = sSql
                    If (.ItcNew = "N") Then
                        .ItcDocNo = CStr(_OleDbCommand.ExecuteScalar())
                    End If

                    ' A zero adjustment skips the STKADJPST insert and blanks StAdjSlNo, so the
                    ' verification row records an empty ST_SLNO. A non-numeric AdjQty makes CDbl
                    ' throw, which rolls back the whole batch.
                    If CDbl(.AdjQty) <> 0 Then


                        ' Calls GEN_PST_STKADJ again, so a line with ItcNew "N" and a non-zero
                        ' adjustment gets its document number and its adjustment serial number
                        ' from two separate calls.
                        sSql = "SELECT GEN_PST_STKADJ ('" & Now.Year & "', '" & Replace(.MhCode, "'", "''") & "') FROM DUAL"
                        _OleDbCommand.CommandText = sSql
                        .StAdjSlNo = CStr(_OleDbCommand.ExecuteScalar())

                        sSql = "SELECT NVL(ITC_MULTIUSE,'N') ITC_MULTIUSE FROM MEDDESC WHERE IT_CODE='" & Replace(.ItemCode, "'", "''") & "'"
                        _OleDbCommand.CommandText = sSql
                        ' Appending "" turns a missing MEDDESC row into an empty string, and NVL
                        ' in the query turns a null flag into 'N'. Either way, only an explicit
                        ' 'Y' marks the item as multi-use.
                        sIsMultisoruce = _OleDbCommand.ExecuteScalar & ""

                        sMultisourceResult = "N"
                        If Not IsNothing(sIsMultisoruce) Then
                            If sIsMultisoruce.ToString() = "Y" Then
                                sMultisourceResult = "Y"
                            End If
                        End If
                        ' For type "E" items flagged multi-use, the purchase rate is moved into
                        ' ACTPRATE and ItnPRate is zeroed. For example, a rate of 12.5 gives
                        ' STN_ACTPRATE 12.5 and ITN_PRATE 0. Because the DTO itself is changed,
                        ' the later STOCKVERIFICATIONST insert for the same line also stores
                        ' ITN_PRATE 0. In every other case ACTPRATE simply copies ItnPRate.
                        If .ItcType = "E" AndAlso sMultisourceResult = "Y" Then
                            .ACTPRATE = CDbl(.ItnPRate)
                            .ItnPRate = 0D
                        Else
                            .ACTPRATE = CDbl(.ItnPRate)
                        End If

                        sSql = " INSERT INTO STKADJPST (IT_CODE, "
                        sSql += "                       ITC_TYPE, "
                        sSql += "                       ITC_BATCHNO, "
                        sSql += "                       ITD_EXPDATE, "
                        sSql += "                       SU_CODE, "
                        sSql += "                       ITN_QTY, "
                        sSql += "                       STC_DESC, "
                        sSql += "                       ITC_PURTYPE, "
                        sSql += "                       ITN_PRATE, "
                        sSql += "                       ITC_MRPTYPE, "
                        sSql += "                       ITN_MRP, "
                        sSql += "                       TX_CODE, "
                        sSql += "                       STK_STCODE, "
                        sSql += "                       ITC_DOCNO, "
                        sSql += "                       ITD_DOCDT, "
                        sSql += "                       ITN_STRIP, "
                        sSql += "                       ITN_PACK, "
                        sSql += "                       US_CODE, "
                        sSql += "                       ST_SLNO, "
                        sSql += "                       STD_DATE, "
                        sSql += "                       ITC_NEW, "
                        sSql += "                       STC_CANCEL, "
                        sSql += "                       ITC_DOCTYPE, "
                        sSql += "                       ITC_SLNO, "
                        sSql += "                       ST_CODE, "
                        sSql += "                       STC_MHCODE, "
                        sSql += "                       STN_PHYSICAL_STOCK,STN_ACTPRATE,ITN_ORIGINALMRP) "
                        sSql += "     VALUES ('" & Replace(.ItemCode, "'", "''") & "', "
                        sSql += "             '" & Replace(.ItcType, "'", "''") & "', "
                        sSql += "             '" & Replace(.ItcBatchNo, "'", "''") & "', "
                        ' Dates are formatted as dd/MM/yyyy and parsed with the same TO_DATE mask,
                        ' so the database session's date format does not affect how they are read.
                        sSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ItdExpDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        sSql += "             '" & Replace(.SupplierCode, "'", "''") & "', "
                        sSql += "             " & .ItnQty & ", "
                        ' STC_DESC is the only bound placeholder in this insert, and it is filled
                        ' from stcDesc just before execution. The remaining values are embedded as
                        ' text, with quotes doubled in the string fields.
                        sSql += "             ?, "
                        sSql += "             '" & Replace(.ItcPurType, "'", "''") & "', "
                        sSql += "             " & .ItnPRate & ", "
                        sSql += "             '" & Replace(.ItcMrpType, "'", "''") & "', "
                        sSql += "             " & .ItnMrp & ", "
                        sSql += "             '" & Replace(.TaxCode, "'", "''") & "', "
                        sSql += "             '" & Replace(.StkStoreCode, "'", "''") & "', "
                        sSql += "             '" & Replace(.ItcDocNo, "'", "''") & "', "
                        sSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ItdDocDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        sSql += "             " & .ItnStrip & ", "
                        sSql += "             " & .ItnPack & ", "
                        sSql += "             '" & Replace(.UserCode, "'", "''") & "', "
                        sSql += "             '" & Replace(.StAdjSlNo, "'", "''") & "', "
                        sSql += "             SYSDATE, "
                        sSql += "             '" & Replace(.ItcNew, "'", "''") & "', "
                        sSql += "             '', "
                        sSql += "             '" & Replace(.ItcDocType, "'", "''") & "', "
                        sSql += "             '" & Replace(.ItcSlNo, "'", "''") & "', "
                        sSql += "             '" & Replace(.StoreCode, "'", "''") & "', "
                        sSql += "             '" & Replace(.MhCode, "'", "''") & "', "
                        sSql += "             " & .PhysicalStock & "," & .ACTPRATE & "," & .ItnOriginalMrp & ") "

                        ' Parameters are cleared before each insert because the command object is
                        ' reused for every statement and every line. A leftover parameter would
                        ' not match this statement's single placeholder.
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.CommandText = sSql
                        Dim _OleDbParamstkdesc As New OleDb.OleDbParameter("", OleDbType.VarChar)
                        _OleDbParamstkdesc.Value = .stcDesc
                        _OleDbCommand.Parameters.Add(_OleDbParamstkdesc)
                        _OleDbCommand.ExecuteNonQuery()

                    Else
                        .StAdjSlNo = ""
                    End If

                    ' Runs for every line whether or not an adjustment was written. It stores the
                    ' serial numbers drawn above, plus ITN_QTY and PhysicalStock exactly as
                    ' supplied.
                    sSql = "  INSERT INTO  STOCKVERIFICATIONST  ( "
                    sSql += "             STC_SLNO   , "
                    sSql += "             ST_SLNO    , "
                    sSql += "             STD_DATE   , "
                    sSql += "             ST_CODE    , "
                    sSql += "             SU_CODE    , "
                    sSql += "             IT_CODE    , "
                    sSql += "             ITC_TYPE   , "
                    sSql += "             ITC_DOCNO  , "
                    sSql += "             ITC_DOCTYPE, "
                    sSql += "             ITC_SLNO   , "
                    sSql += "             ITD_DOCDT  , "
                    sSql += "             ITC_BATCHNO, "
                    sSql += "             ITD_EXPDATE, "
                    sSql += "             ITC_NEW    , "
                    sSql += "             ITN_QTY    , "
                    sSql += "             ITC_PURTYPE, "
                    sSql += "             ITN_PRATE  , "
                    sSql += "             ITC_MRPTYPE, "
                    sSql += "             ITN_MRP    , "
                    sSql += "             ITN_ORIGINALMRP   , "
                    sSql += "             ITN_STRIP         , "
                    sSql += "             ITN_PACK          , "
                    sSql += "             TX_CODE           , "
                    sSql += "             US_CODE           , "
                    sSql += "             STC_DESC          , "
                    sSql += "             PDN_BARCODE       , "
                    sSql += "             STC_MHCODE        , "
                    sSql += "             STN_PHYSICAL_STOCK )"
                    sSql += "     VALUES ('" & Replace(.StcSlNo, "'", "''") & "', "
                    sSql += "             '" & Replace(.StAdjSlNo, "'", "''") & "', "
                    sSql += "      SYSDATE, "
                    sSql += "             '" & Replace(.StoreCode, "'", "''") & "', "
                    sSql += "             '" & Replace(.SupplierCode, "'", "''") & "', "
                    sSql += "             '" & Replace(.ItemCode, "'", "''") & "', "
                    sSql += "             '" & Replace(.ItcType, "'", "''") & "', "
                    sSql += "             '" & Replace(.ItcDocNo, "'", "''") & "', "
                    sSql += "             '" & Replace(.ItcDocType, "'", "''") & "', "
                    sSql += "             '" & Replace(.ItcSlNo, "'", "''") & "', "
                    sSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ItdDocDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    sSql += "             '" & Replace(.ItcBatchNo, "'", "''") & "', "
                    sSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(.ItdExpDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    sSql += "             '" & Replace(.ItcNew, "'", "''") & "', "
                    sSql += "             " & .ItnQty & ", "
                    sSql += "             '" & Replace(.ItcPurType, "'", "''") & "', "
                    sSql += "             " & .ItnPRate & ", "
                    sSql += "             '" & Replace(.ItcMrpType, "'", "''") & "', "
                    sSql += "             " & .ItnMrp & ", "
                    sSql += "             " & .ItnOriginalMrp & ", "
                    sSql += "             " & .ItnStrip & ", "
                    sSql += "             " & .ItnPack & ", "
                    sSql += "             '" & Replace(.TaxCode, "'", "''") & "', "
                    sSql += "             '" & Replace(.UserCode, "'", "''") & "', "
                    ' The two placeholders are bound by position, description first and barcode
                    ' second, so the Add calls below must keep that order.
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             '" & Replace(.MhCode, "'", "''") & "', "
                    sSql += "             " & .PhysicalStock & ") "

                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = sSql
                    Dim _OleDbParamstcdesc As New OleDb.OleDbParameter("", OleDbType.VarChar)
                    _OleDbParamstcdesc.Value = .stcDesc
                    _OleDbCommand.Parameters.Add(_OleDbParamstcdesc)
                    Dim _OleDbParamBarCode As New OleDb.OleDbParameter("", OleDbType.VarChar)
                    ' Appending "" turns a null barcode into an empty string before it is bound.
                    _OleDbParamBarCode.Value = .PdnBarCode & ""
                    _OleDbCommand.Parameters.Add(_OleDbParamBarCode)
                    _OleDbCommand.ExecuteNonQuery()

                    ' Runs the PST_PROCESSDATE procedure for the line's store inside the same
                    ' transaction, so a rollback also undoes its effects. It runs once per line,
                    ' which means a store can be processed several times in one save.
                    sSql = "BEGIN PST_PROCESSDATE(SYSDATE,'" & Replace(.StoreCode, "'", "''") & "'); END; "
                    _OleDbCommand.CommandText = sSql
                    Dim iRes As Integer = _OleDbCommand.ExecuteNonQuery()
                End With

            Next

            ' The commit happens only after every line has succeeded, so a failure on any line
            ' leaves none of the list saved.
            _OleDbTransaction.Commit()

            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Rolls back every statement issued so far in this call, including serial-number calls
            ' and PST_PROCESSDATE, before logging and returning False.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the last purchase rate, purchase type, MRP, MRP type and tax code for one item from
    ''' MEDDESC. The result is an empty table when no row matches, or Nothing after a logged error.
    ''' It uses the class-level connection and command and disposes them in Finally.
    ''' </summary>
    Function GetItemDetailsByItCode(ByVal Itcode As String) As DataTable
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sSql = " SELECT ITN_LPRATE, "
            sSql += "       ITC_PURTYPE, "
            sSql += "       ITN_MRP, "
            sSql += "       ITC_MRPTYPE, "
            sSql += "       TX_CODE "
            sSql += "  FROM MEDDESC "
            sSql += " WHERE IT_CODE = ? "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            ' A null item code is bound as an empty string instead of a null parameter.
            _OleDbCommand.Parameters.AddWithValue("", If(Itcode, ""))
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of cancel reasons of one type, with "S" used when no type
    ''' is given. The Char is converted to a one-character string for the positional parameter. It
    ''' uses its own connection and returns Nothing after logging on failure.
    ''' </summary>
    Public Function GetCancelReasonMaster(Optional ByVal Type As Char = "S"c) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _sqlConn As New OleDbConnection
        Dim _sqlComm As New OleDbCommand
        Dim _dTable As New DataTable
        Dim StrQuery As String = ""
        Dim retStr As String = ""
        Try
            _sqlConn.ConnectionString = _AppSettings.GetConnectionString()
            _sqlConn.Open()
            _sqlComm.Connection = _sqlConn
            StrQuery = "SELECT RS_CODE,RSC_DESC FROM CANCELREASON WHERE RSC_TYPE=?"
            _sqlComm.CommandText = StrQuery
            _sqlComm.Parameters.AddWithValue("", CStr(Type))
            Using reader As OleDbDataReader = _sqlComm.ExecuteReader()
                _dTable.Load(reader)
            End Using
            _sqlConn.Close()
            Return _dTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlComm.Dispose()
            _sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the verification records for one item in one store between two dates, newest first,
    ''' with ties broken by descending serial number. Each record is joined to MEDDESC for the item
    ''' description. The inner join omits any verification row whose item has no MEDDESC entry.
    ''' </summary>
    Public Function GetStockVerifiedHistory(ByVal StCode As String, ByVal sFromDate As String, ByVal sToDate As String, ByVal sItCode As String) As DataTable
        Dim _oDataTable As New DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim sSql As String = ""
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sSql = "   SELECT STOCKVERIFICATIONST.STC_SLNO, "
            sSql += "         STOCKVERIFICATIONST.STD_DATE, "
            sSql += "         STOCKVERIFICATIONST.IT_CODE, "
            sSql += "         STOCKVERIFICATIONST.ITC_DOCNO, "
            sSql += "         STOCKVERIFICATIONST.ITC_DOCTYPE, "
            sSql += "         STOCKVERIFICATIONST.ITC_NEW, "
            sSql += "         STOCKVERIFICATIONST.ITC_SLNO, "
            sSql += "         STOCKVERIFICATIONST.ITC_TYPE, "
            sSql += "         MEDDESC.ITC_DESC, "
            sSql += "         STOCKVERIFICATIONST.ITC_BATCHNO, "
            sSql += "         STOCKVERIFICATIONST.ITD_EXPDATE, "
            sSql += "         STOCKVERIFICATIONST.ITN_QTY, "
            sSql += "         STOCKVERIFICATIONST.ITN_PRATE, "
            sSql += "         STOCKVERIFICATIONST.US_CODE, "
            sSql += "         STOCKVERIFICATIONST.STC_DESC "
            sSql += "    FROM MEDDESC, STOCKVERIFICATIONST "
            sSql += "   WHERE (MEDDESC.IT_CODE = STOCKVERIFICATIONST.IT_CODE) "
            sSql += "         AND STOCKVERIFICATIONST.STD_DATE >= "
            ' The dates are expected as dd/MM/yyyy text. Appending 00:00:00 to the from-date and
            ' 23:59:59 to the to-date makes both days inclusive, so a single day passed as both
            ' bounds covers that whole day.
            sSql += "                TO_DATE (?, 'dd/MM/yyyy hh24:mi:ss') "
            sSql += "         AND STOCKVERIFICATIONST.STD_DATE <= "
            sSql += "                TO_DATE (?, 'dd/MM/yyyy hh24:mi:ss') "
            sSql += "         AND STOCKVERIFICATIONST.IT_CODE = ? "
            sSql += "         AND STOCKVERIFICATIONST.ST_CODE = ? "
            sSql += "ORDER BY STOCKVERIFICATIONST.STD_DATE DESC, STOCKVERIFICATIONST.STC_SLNO DESC "

            _OleDbCommand.CommandText = sSql
            ' Parameters must be added in placeholder order: from-date, to-date, item code, then
            ' store code. Null item and store codes are bound as empty strings.
            _OleDbCommand.Parameters.AddWithValue("", sFromDate & " 00:00:00")
            _OleDbCommand.Parameters.AddWithValue("", sToDate & " 23:59:59")
            _OleDbCommand.Parameters.AddWithValue("", If(sItCode, ""))
            _OleDbCommand.Parameters.AddWithValue("", If(StCode, ""))
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _oDataTable.Load(reader)
            End Using
            Return _oDataTable
        Catch ex As Exception
            ' Logs the failure with the request URL and returns Nothing. Callers cannot tell a
            ' failed query from one that was never run, but they can tell it from an empty result,
            ' which comes back as an empty table.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
