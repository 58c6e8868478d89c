' Reads item, category, purchase-order and charge data from an Oracle database through OLE DB and
' returns each result as a DataTable. Every method works the same way on the class's shared
' connection and command fields: it sets the connection string from the app settings, opens the
' connection, builds the SQL text, binds any positional '?' parameters, loads a reader into a new
' table, and disposes the command and connection in Finally. The header, detail and charge methods
' all take the same purchase-order serial number (POC_SLNO), so their results describe one order.
' On any exception the error is logged through SaveTextToFile with the current request URL and
' Nothing is returned instead of a table, so callers must test for Nothing.
Imports System.Data.OleDb
Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Lists each item that has a PSTMEDstock row and a MEDSTORE row for the store code held in the
    ''' session key StoreCounter, sorted by description. The comma joins produce one row for each
    ''' stock and store pairing of an item, and the GROUP BY on all three selected columns folds
    ''' them back to one row per item.
    ''' </summary>
    Public Function GetAllItems() As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            ' The connection string is assigned before each Open rather than once, so each method
            ' sets up the shared connection field itself.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _strQuery = "SELECT MEDDESC.IT_CODE, "
            _strQuery += "  MEDDESC.ITC_DESC, "
            _strQuery += "  MEDDESC.MC_CODE "
            _strQuery += "FROM MEDDESC, "
            _strQuery += "  PSTMEDstock, "
            _strQuery += "  MEDSTORE "
            _strQuery += "WHERE (PSTMEDstock.IT_CODE = MEDDESC.IT_CODE) "
            _strQuery += "AND MEDDESC.IT_CODE        =MEDSTORE.IT_CODE "
            _strQuery += "AND MEDSTORE.ST_CODE       =? "
            _strQuery += "GROUP BY MEDDESC.IT_CODE, "
            _strQuery += "  MEDDESC.ITC_DESC, "
            _strQuery += "  MEDDESC.MC_CODE "
            _strQuery += "ORDER BY MEDDESC.ITC_DESC ASC"
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.Clear()
            ' OLE DB matches '?' placeholders by position, not by the name given here.
            ' Convert.ToString turns a missing session value into an empty string rather than
            ' throwing, but reading Session needs a current HTTP request with session state.
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("StoreCounter")))
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using
            Return _dt
        Catch ex As Exception
            ' The log entry names the declaring class and method through reflection and adds the
            ' raw request URL, so this handler also depends on HttpContext.Current; the Nothing
            ' returned below is the only failure signal the caller gets.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The command is a class field shared with the other methods, so the parameters added
            ' here are removed from it before it is disposed.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most 50 active categories (MCC_STATUS 'Y') with their stockable and
    ''' batch-required flags, optionally narrowed to descriptions that contain the filter text.
    ''' </summary>
    Public Function GetCategory(Optional ByVal _filter As String = "") As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Parameters are cleared before the query is built because a parameter is added only
            ' when a filter is given.
            _OleDbCommand.Parameters.Clear()
            _strQuery = " SELECT MEDCATEGORY.MCC_DESC, "
            _strQuery += "MEDCATEGORY.MC_CODE, "
            _strQuery += "MEDCATEGORY.MCC_STOCKABLE, "
            _strQuery += "MEDCATEGORY.MCC_BATCHRQD "
            _strQuery += "FROM MEDCATEGORY "
            _strQuery += "WHERE (MEDCATEGORY.MCC_STATUS = 'Y') "
            ' A blank or whitespace-only filter adds neither the LIKE clause nor a parameter, so
            ' the command then has no placeholder to bind.
            If Len(Trim(_filter)) > 0 Then
                ' Oracle's || concatenation wraps the bound value in wildcards, so the filter
                ' stays a parameter instead of being pasted into the SQL. The filter is trimmed
                ' and upper-cased first: for example, ' tab ' is bound as 'TAB' and matches a
                ' description such as 'TABLETS' anywhere in the text.
                _strQuery = _strQuery + "  and  MEDCATEGORY.MCC_DESC like '%' || ? || '%'"
                _OleDbCommand.Parameters.AddWithValue("?", UCase(Trim(_filter)))
            End If
            _strQuery += "ORDER BY MEDCATEGORY.MCC_DESC ASC "
            ' Oracle assigns ROWNUM as rows leave the inner query, so wrapping the sorted query
            ' and filtering outside keeps the first 50 descriptions in alphabetical order.
            ' Filtering ROWNUM in the inner WHERE would keep 50 rows taken before sorting.
            _strQuery = "SELECT * FROM (" & _strQuery & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = _strQuery
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the header row of one purchase order by its serial number. Lookups fill in the
    ''' supplier's currency, rate, name and notation, the manufacturer description, the creator and
    ''' approver names, the creator's signature, the dispatch location and the order this one was
    ''' amended from.
    ''' </summary>
    Public Function GetPurchaseOrderMasterData(ByVal PoSlno As String) As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _strQuery = "  SELECT B.POD_DATE, "
            _strQuery += "         B.SU_CODE, "
            ' Each supplier or currency value is its own scalar subquery keyed on B.SU_CODE. A
            ' missing supplier or currency match gives NULL in that column and still returns the
            ' order, but more than one matching row makes Oracle raise an error.
            _strQuery += "         (SELECT SUC_CURRENCY "
            _strQuery += "            FROM SUPPLIER "
            _strQuery += "           WHERE SU_CODE = B.SU_CODE) "
            _strQuery += "            SUC_CURRENCY, "
            _strQuery += "         (SELECT CURRANCYMAST.cr_rate "
            _strQuery += "  FROM SUPPLIER, currancymast "
            _strQuery += " WHERE SUPPLIER.SUC_CURRENCY = CURRANCYMAST.CR_CODE AND SUPPLIER.SU_CODE = B.SU_CODE)cr_rate, "
            _strQuery += " (SELECT CURRANCYMAST.CR_NAME "
            _strQuery += "  FROM SUPPLIER, currancymast "
            _strQuery += " WHERE SUPPLIER.SUC_CURRENCY = CURRANCYMAST.CR_CODE AND SUPPLIER.SU_CODE = B.SU_CODE) CR_NAME, "
            _strQuery += " (SELECT CURRANCYMAST.CR_COINNOTATION "
            _strQuery += "  FROM SUPPLIER, currancymast "
            _strQuery += " WHERE SUPPLIER.SUC_CURRENCY = CURRANCYMAST.CR_CODE AND SUPPLIER.SU_CODE = B.SU_CODE) CR_NOTN, "
            _strQuery += "         (SELECT SUC_NAME "
            _strQuery += "            FROM SUPPLIER "
            _strQuery += "           WHERE SU_CODE = B.SU_CODE) "
            _strQuery += "            SUC_NAME, "
            _strQuery += "         B.POC_TYPE, "
            _strQuery += "         B.POC_REPNAME, "
            _strQuery += "         B.POC_CANCEL, "
            _strQuery += "         B.PON_AMOUNT, "
            _strQuery += "         B.POC_CLOSE, "
            _strQuery += "         B.POC_SLNO, "
            _strQuery += "         B.PO_NO, "
            _strQuery += "         B.US_CODE, "
            _strQuery += "         B.POC_FINYEAR, "
            _strQuery += "         B.ST_CODE, "
            _strQuery += "         B.POC_DELIVERY, "
            _strQuery += "         B.POC_PAYMENT, "
            _strQuery += "         B.POC_REMARK, "
            _strQuery += "         B.POC_DISPATCH, "
            _strQuery += "         B.POC_BUDGET, "
            _strQuery += "         B.POC_AMEND, "
            _strQuery += "         B.PO_APPR_USR, "
            _strQuery += "         B.POC_REJECTED, "
            _strQuery += "         B.POC_AMTOSLNO, "
            _strQuery += "         B.POC_AMFROMSLNO, "
            _strQuery += "         B.PUR_PATH, "
            _strQuery += "         B.MF_CODE, "
            _strQuery += "         (SELECT MEDMANUF.MFC_DESC "
            _strQuery += "            FROM MEDMANUF "
            _strQuery += "           WHERE MEDMANUF.MF_CODE = B.MF_CODE) "
            _strQuery += "            MFC_DESC, "
            _strQuery += "         POC_REFNO, "
            _strQuery += "         POC_QUOTNO, "
            _strQuery += "         POC_ENQUIRYNO, "
            _strQuery += "         POD_QUOT_DATE, "
            _strQuery += "         POD_ENQUIRY_DATE, "
            ' Several columns from here on are constants (a blank SUC_CURRENCY and CESS, and zero
            ' PON_EXAMOUNT, DISAMT, DISPER and TMP_PONAMT) rather than stored fields; they only
            ' give the returned table those columns. POC_TYPE is also returned a second time under
            ' another name.
            _strQuery += "         B.POC_TYPE POC_TYPE_PORT, "
            _strQuery += "         '' SUC_CURRENCY, "
            _strQuery += "         B.PDN_EXRATE, "
            _strQuery += "         0 PON_EXAMOUNT, "
            _strQuery += "         0.00 DISAMT, "
            _strQuery += "         0.00 DISPER, "
            _strQuery += "         0.00 TMP_PONAMT, "
            _strQuery += "         B.PON_CESS, "
            _strQuery += "         ' ' CESS, "
            _strQuery += "         B.PON_TAXAMT, "
            _strQuery += "         B.POC_MHCODE, "
            ' NVL returns 'N' for the GST-supplier and IGST-bill flags when they are NULL, so
            ' callers see 'N' rather than DBNull.
            _strQuery += "         POD_VALIDUPTO, nvl(POC_GSTSUPPLIER,'N') POC_GSTSUPPLIER, PON_IGSTAMT, PON_CGSTAMT, PON_SGSTAMT, nvl(POC_IGSTBILL,'N') POC_IGSTBILL, "
            _strQuery += "         POD_EDD, "
            ' POC_PRIORTYPE falls back to 'SM' when it is NULL.
            _strQuery += "         POC_AMFROMSLNO,  nvl(POC_PRIORTYPE,'SM') POC_PRIORTYPE,nvl(B.POC_REQHOCODE,'') POC_REQHOCODE,"
            ' Finds the order named by POC_AMFROMSLNO and formats it as its order number followed
            ' by its date in dd/MM/yyyy inside parentheses. The value is NULL when the field is
            ' empty or matches no order.
            _strQuery += "         (SELECT PO_NO || ' (' || TO_CHAR (POD_DATE, 'dd/MM/yyyy') || ')' "
            _strQuery += "            FROM PORDMAST "
            _strQuery += "           WHERE PORDMAST.POC_SLNO = B.POC_AMFROMSLNO) "
            _strQuery += "            FRMDETAIL ,nvl(B.PON_ITOTHRAMT,0) PON_ITOTHRAMT,nvl(PON_OTHRAMT,0) PON_OTHRAMT, users.usc_name,"
            _strQuery += "         SIGNATURE.SIG,USERS.USC_REALNAME,Poc_Repname,(Select Mhc_Desc From Multihospital Where Mh_Code = B.Poc_Dispatch) DispatchLocation, "
            _strQuery += "         App.Usc_Name Appr_Uscname,App.Usc_Realname Appr_Realname,Poc_Appremark ,nvl(B.POC_INFORMSUPPLIER,'N') POC_INFORMSUPPLIER,nvl(B.POC_SPECIALAPPROVALREQ,'N') POC_SPECIALAPPROVALREQ  "
            ' USERS appears twice: once for the creator (joined on US_CODE) and once, aliased App,
            ' for the approver (joined on PO_APPR_USR).
            _strQuery += "           FROM PORDMAST B, users ,SIGNATURE,Users App "
            ' (+) is Oracle's outer-join marker on the optional side, so an order with no creator,
            ' approver or signature row is still returned, with those columns NULL.
            _strQuery += "          WHERE (B.POC_SLNO = ?) and b.us_code=users.us_code(+) "
            _strQuery += "          And App.Us_Code(+) =  B.Po_Appr_Usr "
            _strQuery += "         AND USERS.US_CODE=SIGNATURE.DO_CODE(+)"
            _strQuery += "         ORDER BY B.POC_SLNO ASC  "
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.Clear()
            ' The serial number is trimmed before binding. A Nothing PoSlno throws here, and the
            ' Catch turns that into a Nothing result.
            _OleDbCommand.Parameters.AddWithValue("?", PoSlno.Trim)
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the charge codes and aliases found on the non-cancelled item-charge rows of the given
    ''' order, ordered by code. It returns which charges the order uses, without amounts.
    ''' </summary>
    Public Function GetPurchaseOrderOtherCharges(ByVal PoSlno As String) As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' DISTINCT applies to the whole selected row, not only CH_CODE, despite the
            ' parentheses, so the result has one row for each code and alias pair.
            _strQuery = "  SELECT DISTINCT(POITEMCHARGES.CH_CODE), "
            _strQuery += " CHARGES.CHC_ALIAS charges "
            _strQuery += "FROM POITEMCHARGES, "
            _strQuery += "  CHARGES "
            _strQuery += " WHERE POITEMCHARGES.POC_SLNO=? "
            _strQuery += " AND POITEMCHARGES.CH_CODE   =CHARGES.CH_CODE "
            _strQuery += "AND POITEMCHARGES.POC_CANCEL='N' "
            _strQuery += "ORDER BY POITEMCHARGES.CH_CODE ASC  "
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", PoSlno.Trim)
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active charges (CHC_STATUS 'Y') that have an item type set, in the sequence held
    ''' in CHN_ORDER. It takes no input and binds no parameters, unlike the per-order charge
    ''' methods.
    ''' </summary>
    Public Function GetpoOtherCharges() As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _strQuery = "  SELECT CHARGES.CH_CODE, "
            _strQuery += " CHARGES.CHC_ALIAS charges "
            _strQuery += "FROM  "
            _strQuery += "  CHARGES "
            _strQuery += " WHERE CHARGES.CHC_ITEMTYPE  IS NOT NULL "
            _strQuery += " AND CHARGES.CHC_STATUS='Y' ORDER BY CHN_ORDER ASC"

            _OleDbCommand.CommandText = _strQuery
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every non-cancelled item-charge row of the order, one for each item and charge, with
    ''' its amount and percentage. The rows share CH_CODE with GetPurchaseOrderOtherCharges and
    ''' IT_CODE with GetPurchaseOrderDetailData.
    ''' </summary>
    Public Function GetPOCharges(ByVal PoSlno As String) As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _strQuery = "  SELECT POITEMCHARGES.CH_CODE, "
            _strQuery += " CHARGES.CHC_ALIAS charges,POITEMCHARGES.IT_CODE,POITEMCHARGES.PON_AMOUNT,POITEMCHARGES.PON_PER "
            _strQuery += "FROM POITEMCHARGES, "
            _strQuery += "  CHARGES "
            _strQuery += " WHERE POITEMCHARGES.POC_SLNO=? "
            _strQuery += " AND POITEMCHARGES.CH_CODE   =CHARGES.CH_CODE "
            _strQuery += "AND POITEMCHARGES.POC_CANCEL='N' "
            _strQuery += "ORDER BY POITEMCHARGES.POC_SLNO ASC  "
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", PoSlno.Trim)
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the non-cancelled lines of one order, numbered by ROWNUM, with item, tax, category,
    ''' unit and quotation details filled in and most numeric fields defaulted to zero. When
    ''' _frmPOScreen is left False it also drops lines whose ordered quantity has been fully
    ''' supplied; when True it returns every non-cancelled line.
    ''' </summary>
    Public Function GetPurchaseOrderDetailData(ByVal PoSlno As String, Optional _frmPOScreen As Boolean = False) As DataTable
        Dim _strQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Oracle assigns ROWNUM to rows as they pass the WHERE clause, so sl is a running
            ' serial that starts at 1, and the final ORDER BY ROWNUM keeps that numbering
            ' ascending.
            _strQuery = " SELECT ROWNUM sl, "
            _strQuery += "         PORDDETL.IT_CODE, "
            ' The purchase-order description ITC_PODESC is preferred; the general description is
            ' used only when it is NULL.
            _strQuery += "         nvl(MEDDESC.ITC_PODESC,MEDDESC.ITC_DESC) ITC_DESC, nvl(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, nvl(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER, "
            _strQuery += "         MEDDESC.ITC_ALIAS, MEDDESC.ITC_HSNCODE HSNCode, "
            ' Quantity on hand comes from the stock row for the same item and store as the line.
            ' An item with no such row still gives NULL, because the NVL inside the subquery has
            ' no row to act on.
            _strQuery += "         (SELECT NVL(PSTMEDDETL.ITN_QOH,0)ITN_QOH "
            _strQuery += "            FROM pstmeddetl "
            _strQuery += "           WHERE PSTMEDDETL.IT_CODE = PORDDETL.IT_CODE "
            _strQuery += "                 AND PSTMEDDETL.ST_CODE = PORDDETL.ST_CODE) "
            _strQuery += "            ITN_QOH, "
            _strQuery += "         PORDDETL.ITC_PURTYPE, "
            ' Maps the purchase-unit codes N, P and B to No, Pack and Box; any other code, or
            ' NULL, gives NULL. The free-quantity unit below is decoded the same way.
            _strQuery += "         DECODE (PORDDETL.ITC_PURTYPE,  'N', 'No',  'P', 'Pack',  'B', 'Box') "
            _strQuery += "            qtyType, "
            _strQuery += "         NVL(PORDDETL.PDN_QTY,0)PDN_QTY, "
            _strQuery += "         PORDDETL.ITC_FRETYPE, "
            _strQuery += "         DECODE (PORDDETL.ITC_FRETYPE,  'N', 'No',  'P', 'Pack',  'B', 'Box') "
            _strQuery += "            FreeType, "
            _strQuery += "         NVL(PORDDETL.PDN_FREE,0)PDN_FREE, "
            _strQuery += "         NVL(PORDDETL.PDN_RATE,0)PDN_RATE, "
            _strQuery += "         PORDDETL.TX_CODE, "
            ' Four separate scalar subqueries read the description, free-quantity tax, MRP percent
            ' and purchase percent from the same TAX row for the line's TX_CODE.
            _strQuery += "         (SELECT TAX.TXC_DESC "
            _strQuery += "            FROM tax "
            _strQuery += "           WHERE TAX.TX_CODE = PORDDETL.TX_CODE) "
            _strQuery += "            TXC_DESC, "
            _strQuery += "         (SELECT TAX.TXC_FREEQTYTAX "
            _strQuery += "            FROM tax "
            _strQuery += "           WHERE TAX.TX_CODE = PORDDETL.TX_CODE) "
            _strQuery += "            TXC_FREEQTYTAX, "
            _strQuery += "         (SELECT nvl(TAX.txn_mrpper,0) "
            _strQuery += "            FROM tax "
            _strQuery += "           WHERE TAX.TX_CODE = PORDDETL.TX_CODE) "
            _strQuery += "            txn_mrpper, "
            _strQuery += "         (SELECT nvl(TAX.txn_purper,0) "
            _strQuery += "            FROM tax "
            _strQuery += "           WHERE TAX.TX_CODE = PORDDETL.TX_CODE) "
            _strQuery += "            txn_purper, "
            _strQuery += "         NVL(PORDDETL.PDN_DISPER,0)PDN_DISPER, "
            _strQuery += "         NVL(PORDDETL.PDN_DISAMT,0)PDN_DISAMT, "
            _strQuery += "         nvl(PDN_ORIGINALMRP,0) PDN_ORIGINALMRP, "
            _strQuery += "         PORDDETL.T_DLYDATE, "
            _strQuery += "         nvl(PORDDETL.PDN_VALUE,0)PDN_VALUE, "
            _strQuery += "         PORDDETL.POC_SLNO, "
            _strQuery += "         NVL(PORDDETL.PDN_SUPQTY,0)PDN_SUPQTY, "
            _strQuery += "         PORDDETL.POD_DATE, "
            _strQuery += "         PORDDETL.PO_NO, "
            _strQuery += "         NVL(PORDDETL.PDN_SUPFRQTY,0)PDN_SUPFRQTY, "
            _strQuery += "         PORDDETL.POC_CANCEL, "
            _strQuery += "         nvl(PORDDETL.ITN_STRIP,0) ITN_STRIP, "
            _strQuery += "         NVL(PORDDETL.PDN_TAXAMT,0)PDN_TAXAMT, nvl(PDN_IGSTAMT,0) PDN_IGSTAMT, nvl(PDN_IGSTPER,0) PDN_IGSTPER, nvl(PDN_CGSTAMT,0) PDN_CGSTAMT, "
            _strQuery += "         nvl(PDN_SGSTAMT,0) PDN_SGSTAMT, nvl(PDN_CGSTPER,0) PDN_CGSTPER, nvl(PDN_SGSTPER,0) PDN_SGSTPER, "
            ' qoh, quotbal, PDN_EXVALUE, pdn_taxper, Saved and Removed are constant zero columns,
            ' not stored data. The stored tax rate comes back as pon_taxper, while pdn_taxper is
            ' always 0.00.
            _strQuery += "         0 qoh, "
            _strQuery += "         meddesc.mc_code, "
            _strQuery += "         (SELECT MEDCATEGORY.MCC_ALIAS "
            _strQuery += "            FROM MEDCATEGORY "
            _strQuery += "           WHERE MEDCATEGORY.MC_CODE = meddesc.mc_code) "
            _strQuery += "            MCC_ALIAS, "
            _strQuery += "         porddetl.in_no, "
            _strQuery += "         porddetl.qu_no, "
            _strQuery += "         porddetl.st_code, "
            _strQuery += "         meddesc.un_code, "
            _strQuery += "         (SELECT UOM.UNC_ALIAS "
            _strQuery += "            FROM uom "
            _strQuery += "           WHERE UOM.UN_CODE = meddesc.un_code) "
            _strQuery += "            UNC_ALIAS, "
            _strQuery += "         (SELECT UOM.UNC_DESC "
            _strQuery += "            FROM uom "
            _strQuery += "           WHERE UOM.UN_CODE = meddesc.un_code) "
            _strQuery += "            UNC_DESC, "
            _strQuery += "         porddetl.PDC_QUOTDOCNO, "
            _strQuery += "         PDN_MRP, "
            _strQuery += "         0 quotbal, "
            _strQuery += "         PDN_ORDER, "
            _strQuery += "         0 PDN_EXVALUE, "
            _strQuery += "         pdn_specification, "
            _strQuery += "         0.00 pdn_taxper, "
            _strQuery += "         NVL(porddetl.pon_cess,0)pon_cess, "
            _strQuery += "         porddetl.poC_MHCODE, "
            _strQuery += "         NVL(porddetl.pon_pack,0)pon_pack, "
            _strQuery += "         NVL(pon_taxper,0)pon_taxper, "
            _strQuery += "         poc_taxonmrp ,0 Saved,0 Removed,PORDDETL.PDN_SPECIFICATION,PORDDETL.POC_REMARK,IN_NO,nvl(PON_OTHRAMT,0) PON_OTHRAMT,"
            ' The quotation date is NULL when the line has no matching quotation, because
            ' Quotationmast is outer-joined below.
            _strQuery += "         nvl(PON_ITOTHRAMT,0)PON_ITOTHRAMT, to_char(Quotationmast.qud_date,'dd/mm/yyyy') qud_date, "
            ' Itn_Mrp repeats the line's own PDN_MRP under an item-style name; it is not read from
            ' the item master.
            _strQuery += "        nvl(PORDDETL.POC_AMEND,'N') Amended,(select nvl(MCN_CESSPER,0) from medcategory where medcategory.mc_code=meddesc.mc_code) MCN_CESSPER,Meddesc.Itn_Margin,Porddetl.Pdn_Mrp Itn_Mrp  "
            _strQuery += " FROM PORDDETL, meddesc,Quotationmast "
            _strQuery += " WHERE (PORDDETL.POC_SLNO = ?) "
            _strQuery += " AND porddetl.it_code = meddesc.it_code   "
            _strQuery += " AND porddetl.PDC_QUOTDOCNO = Quotationmast.QUC_SLNO(+) "
            ' Cancelled lines are excluded, and a NULL cancel flag counts as not cancelled.
            _strQuery += "  And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            If _frmPOScreen = False Then ''Added for not displaying the items alredy raised against the requsition number while editing the requisition.
                ' Pending quantity is the ordered quantity minus the supplied quantity converted
                ' to the purchase unit. N uses the supplied quantity as is, B divides it by pack
                ' and then strip, and P divides it by strip; a zero or NULL pack or strip counts
                ' as 1. Example: B, PDN_QTY 2, pack 10, strip 10 and supplied 200 give 2 -
                ' 200/10/10 = 0, so the line is dropped; supplied 150 leaves 0.5 and the line
                ' stays. A NULL PDN_QTY, or a unit code other than N, B or P, makes the difference
                ' NULL, which also drops the line.
                _strQuery += " AND  (PORDDETL.PDN_QTY   - DECODE ( "
                _strQuery += "      NVL (PORDDETL.ITC_PURTYPE, 'N'),'N', NVL (PORDDETL.PDN_SUPQTY, 0),"
                _strQuery += "   'B', NVL (PORDDETL.PDN_SUPQTY, 0) / DECODE (NVL (PORDDETL.PON_PACK, 0), 0, 1, PORDDETL.PON_PACK) / DECODE (NVL (PORDDETL.ITN_STRIP, 0), 0, 1, PORDDETL.ITN_STRIP), "
                _strQuery += "    'P', NVL (PORDDETL.PDN_SUPQTY, 0) / DECODE (NVL (PORDDETL.ITN_STRIP, 0), 0, 1, PORDDETL.ITN_STRIP))) <> 0 "
            End If
            _strQuery += "ORDER BY ROWNUM ASC "
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.Clear()
            ' This is the only placeholder whether or not the supplied-quantity filter was added,
            ' because that filter compares column values only.
            _OleDbCommand.Parameters.AddWithValue("?", PoSlno.Trim)

            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(objReader)
            End Using

            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


End Class
