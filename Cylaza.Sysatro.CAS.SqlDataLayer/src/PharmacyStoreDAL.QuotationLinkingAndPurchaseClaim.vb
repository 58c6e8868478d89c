' Reads pharmacy store data for linking indent lines to supplier quotations and for purchase
' claims, and cancels purchase claims. Every read method follows the same path: set the shared
' _sqlCon connection string, open it, attach it to the shared _OleDbCommand, bind values to the
' positional ? markers, load a DataTable or a scalar, and dispose both objects in Finally.
' Failures are logged through _appSetting.SaveTextToFile with the class, the method and the
' request URL, and the caller receives Nothing instead of an exception. CancelPurchaseClaim uses
' its own connection and transaction, and calls GetPurchaseClaimMaster partway through to build
' its audit-log entry. Several methods read the current web request's session or URL, so they
' expect to run inside a request.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Returns the indent lines of one store, dated within the range, that have no quotation number
    ''' yet, are marked 'Y', belong to an indent that is not cancelled and still have an open
    ''' quantity. Each line carries the store's stock levels for the item and the pharmacy's total
    ''' quantity on hand. The store code is the only bound parameter; the two dates are written into
    ''' the SQL text.
    ''' </summary>
    Public Function GetQutationLinkingData(ByVal Fdate As DateTime, ByVal Todate As DateTime, ByVal stCode As String) As DataTable
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' orderno follows the final INC_SLNO, ITC_DESC order, while Oracle assigns rownum
            ' (slno) before ORDER BY is applied, so slno need not match that order.
            ErrStr = "   SELECT ROW_NUMBER() OVER( ORDER BY INDENTDETL.INC_SLNO,MEDDESC.ITC_DESC ASC ) orderno,INDENTDETL.INC_SLNO, "
            ErrStr += "         INDENTMAST.IN_NO, "
            ErrStr += "         INDENTMAST.ST_CODE, "
            ErrStr += "         INDENTDETL.IT_CODE, "
            ErrStr += "         (SELECT MEDDESC.ITC_DESC "
            ErrStr += "            FROM MEDDESC "
            ErrStr += "           WHERE MEDDESC.IT_CODE = INDENTDETL.IT_CODE) "
            ErrStr += "            ITC_DESC, "
            ErrStr += "         INDENTDETL.INN_QTY, "
            ErrStr += "         INDENTDETL.QU_NO, "
            ErrStr += "         INDENTDETL.SU_CODE, "
            ErrStr += "         (SELECT SUPPLIER.SUC_NAME "
            ErrStr += "            FROM SUPPLIER "
            ErrStr += "           WHERE SUPPLIER.SU_CODE = INDENTDETL.SU_CODE) "
            ErrStr += "            SUC_NAME, "
            ErrStr += "         INDENTDETL.INC_MFCODE, "
            ErrStr += "         INDENTDETL.INN_RATE, "
            ErrStr += "         IND_FINYEAR, "
            ErrStr += "         inn_ordqty, "
            ErrStr += "         itn_slno, "
            ErrStr += "         INDENTMAST.ind_date, "
            ErrStr += "         INC_MARK_LV2, "
            ErrStr += "        '' quc_slno,rownum slno, "

            ' NVL turns missing level and reorder values into 0, so callers always get numbers for
            ' these columns.
            ErrStr += "  NVL(PSTMEDDETL.ITN_REMINLVL,0) ITN_REMINLVL, NVL(PSTMEDDETL.ITN_REMEDLVL,0) ITN_REMEDLVL, NVL(PSTMEDDETL.ITN_REMAXLVL,0) ITN_REMAXLVL, NVL(PSTMEDDETL.ITN_REORDERQTY,0) ITN_REORDERQTY, NVL(PSTMEDDETL.ITN_QOH ,0) ITN_QOH, "

            ' Sums ITN_QOH over every PHAMEDDETL row for the item, regardless of store; an item
            ' with no such rows gives 0 rather than NULL.
            ErrStr += " (SELECT NVL(SUM(ITN_QOH),0) PHA_STOCK "
            ErrStr += "FROM PHAMEDDETL "
            ErrStr += "WHERE IT_CODE=MEDDESC.IT_CODE "
            ErrStr += " ) PHA_STOCK   "

            ' PSTMEDDETL is an inner join on item and store, so an indent line whose item has no
            ' PSTMEDDETL row for that store is left out of the result.
            ErrStr += "    FROM INDENTMAST, INDENTDETL, MEDDESC,PSTMEDDETL "
            ErrStr += "   WHERE     (INDENTMAST.INC_SLNO = INDENTDETL.INC_SLNO) "
            ErrStr += "         AND (INDENTDETL.IT_CODE = MEDDESC.IT_CODE) "

            ' Fdate is formatted with the invariant culture as dd/MM/yyyy plus 00:00:00, and
            ' Todate plus 23:59:59, so both end days are covered in full whatever time of day
            ' IND_DATE holds.
            ErrStr += "         AND (INDENTMAST.IND_DATE >=to_date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            ErrStr += "              AND INDENTMAST.IND_DATE <= to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            ' A NULL QU_NO is what marks a line as not yet linked to a quotation.
            ErrStr += "         AND (INDENTDETL.QU_NO IS NULL) "
            ErrStr += "         AND (INDENTDETL.inc_mark = 'Y') "
            ErrStr += "         AND (INDENTMAST.ST_CODE = ?) "
            ErrStr += "         AND (NVL (indentmast.inc_cancel, 'N') <> 'Y') "
            ErrStr += " and INDENTDETL.IT_CODE=PSTMEDDETL.IT_CODE"
            ' The open quantity treats NULLs as 0: ordered 10 and cancelled 4 gives 6, so the line
            ' is kept; ordered 10 and cancelled 10 gives 0, so it is dropped.
            ErrStr += "  and INDENTDETL.ST_CODE=PSTMEDDETL.ST_CODE and (nvl(INDENTDETL.INN_ORDQTY,0)-nvl(INDENTDETL.INN_CANQTY,0))>0 "
            ErrStr += "   ORDER BY INDENTDETL.INC_SLNO, MEDDESC.ITC_DESC ASC "

            _OleDbCommand.CommandText = ErrStr
            _OleDbCommand.Parameters.Clear()
            ' Trim runs before binding; a Nothing store code throws inside Try, so the call is
            ' logged and returns Nothing.
            _OleDbCommand.Parameters.AddWithValue("?", stCode.Trim)
            Using dataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                DT.Load(dataReader)
            End Using
            Return DT
        Catch Ex As Exception
            ' The log text holds the declaring class and method names, the exception message and
            ' the raw URL of the current request; returning Nothing means callers must test for
            ' Nothing before using the table.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' Both shared objects are disposed on every path, including after the Return inside
            ' Try.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the quotation lines for one item from quotations that are not cancelled, are active,
    ''' have a supplier and belong to the session's HoCode, keeping only those of type 'P' or those
    ''' whose expiry is on or after Fdate. The rows come newest quotation first, with the supplier
    ''' name and discount columns defaulted to 0.
    ''' </summary>
    Public Function GetQutationsAgainstItem(ByVal ItemCode As String, ByVal Fdate As DateTime) As DataTable
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ErrStr = "      SELECT QUOTATIONMAST.QU_NO,    QUOTATIONMAST.SU_CODE, "
            ErrStr += "         QUOTATIONMAST.MF_CODE, "
            ErrStr += "         QUOTATIONDETL.QUN_RATE, "
            ' Oracle DECODE maps purchase type codes to labels: NULL becomes 'N' and then 'No',
            ' 'B' gives 'Box', 'P' gives 'Pack', and any other code yields NULL because no default
            ' is given. QUC_FRETYPE below uses the same mapping.
            ErrStr += "         decode(nvl(QUOTATIONDETL.QUC_PURTYPE,'N'),'B','Box','P','Pack','N','No') QUC_PURTYPE,  "
            ErrStr += "         QUOTATIONDETL.QUN_QTY, "
            ErrStr += "         QUOTATIONDETL.QUN_FREEQTY, "
            ErrStr += "         decode(nvl(QUOTATIONDETL.QUC_FRETYPE,'N'),'B','Box','P','Pack','N','No') QUC_FRETYPE,"
            ErrStr += "         0 ind_qty, "
            ErrStr += "         0 bal_qty, "
            ErrStr += "         quotationdetl.quc_slno, "
            ErrStr += "         quotationdetl.it_code, "
            ErrStr += "         QUOTATIONMAST.QUD_DATE, "
            ErrStr += "         (SELECT SUPPLIER.SUC_NAME "
            ErrStr += "            FROM supplier "
            ErrStr += "           WHERE SUPPLIER.SU_CODE = QUOTATIONMAST.SU_CODE) "
            ErrStr += "            SUC_NAME ,rownum slno,nvl(quotationdetl.QUN_DISAMT,0) QUN_DISAMT, nvl(quotationdetl.QUN_DISPER,0) QUN_DISPER "
            ErrStr += "    FROM QUOTATIONMAST, QUOTATIONDETL "
            ErrStr += "   WHERE (QUOTATIONMAST.QUC_SLNO = QUOTATIONDETL.QUC_SLNO) "
            ErrStr += "         AND QUOTATIONMAST.QUC_cancel IS NULL "
            ' Type 'P' quotations pass whatever their expiry date; every other type needs
            ' QUD_EXPIRY on or after Fdate.
            ErrStr += "         AND (QUOTATIONMAST.QUC_TYPE = 'P' "
            ErrStr += "              OR QUOTATIONMAST.QUD_EXPIRY >= "
            ' The date is built by ClassDbFunctions.GetDateString in dd/MM/yyyy so that it matches
            ' the TO_DATE mask; only the day is compared, with no time part.
            ErrStr += "                    TO_DATE ('" & New ClassDbFunctions().GetDateString(Fdate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')) "
            ErrStr += "         AND (QUOTATIONDETL.IT_CODE = ?) "
            ' A missing QUC_ACTIVE counts as active. NVL(SU_CODE,'N')<>'N' drops quotations with
            ' no supplier, and also one whose supplier code is literally 'N'.
            ErrStr += "         AND (NVL (QUOTATIONDETL.QUC_ACTIVE, 'Y') = 'Y')" & " " & " and nvl(QUOTATIONMAST.SU_CODE,'N')<>'N'" & " " & " and QUOTATIONMAST.quc_mhcode=?      "
            ' Latest quotation date first, then higher quotation number, then lowest rate within a
            ' quotation.
            ErrStr += "ORDER BY QUOTATIONMAST.QUD_DATE DESC, "
            ErrStr += "         QUOTATIONMAST.QU_NO DESC, "
            ErrStr += "         QUOTATIONDETL.QUN_RATE "

            _OleDbCommand.CommandText = ErrStr
            _OleDbCommand.Parameters.Clear()
            ' OleDb binds ? markers by position, so the item code must be added before the HoCode
            ' value that fills quc_mhcode.
            _OleDbCommand.Parameters.AddWithValue("?", ItemCode.Trim)
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Using dataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                DT.Load(dataReader)
            End Using
            Return DT
        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the value of GEN_PURDOCNO for the store as a string, or '000001' when that function
    ''' returns NULL. DUAL yields one row, so ExecuteScalar reads exactly that value.
    ''' </summary>
    Public Function GetPurchaseClaimNumber(ByVal StoreCode As String) As String
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ErrStr = " SELECT NVL(GEN_PURDOCNO(?),'000001') FROM DUAL "
            _OleDbCommand.CommandText = ErrStr
            _OleDbCommand.Parameters.Clear()
            ' A Nothing store code is bound as an empty string instead of failing.
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            Dim DocNo As Object = _OleDbCommand.ExecuteScalar()
            Return CStr(DocNo)
        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the header of one purchase claim, joined to its supplier for name, address lines,
    ''' phone and GSTIN. A claim that is cancelled or whose supplier row is missing gives an empty
    ''' table.
    ''' </summary>
    Public Function GetPurchaseClaimMaster(ByVal PurClaimSlNo As String) As DataTable
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ErrStr = " SELECT PURCLAIMAST.SU_CODE, PURCLAIMAST.PCC_CACR, "
            ErrStr += "       PURCLAIMAST.PCC_DESC, PURCLAIMAST.PCC_SLNO, "
            ErrStr += "       PURCLAIMAST.PC_NO, PURCLAIMAST.PCD_DATE, "
            ErrStr += "       PURCLAIMAST.PCN_AMOUNT, PURCLAIMAST.PCC_CANCEL, "
            ErrStr += "       PURCLAIMAST.US_CODE, PURCLAIMAST.PCC_FINYEAR, "
            ErrStr += "       PURCLAIMAST.ST_CODE, PURCLAIMAST.PCC_MHCODE, "
            ErrStr += "      Supplier.SUC_NAME,         Supplier.SUC_ADD1,"
            ErrStr += "         Supplier.SUC_ADD2, Supplier.SUC_ADD3,"
            ErrStr += "         Supplier.SUC_ADD4, Supplier.SUC_PHONE,Supplier.SUC_GSTIN "
            ErrStr += "  FROM PURCLAIMAST, SUPPLIER "
            ' NVL(PCC_CANCEL,'N')='N' keeps only claims that are not cancelled, counting a NULL
            ' flag as not cancelled.
            ErrStr += " WHERE PURCLAIMAST.SU_CODE = SUPPLIER.SU_CODE AND NVL(PCC_CANCEL,'N')='N' AND PURCLAIMAST.PCC_SLNO = ? "

            _OleDbCommand.CommandText = ErrStr
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(PurClaimSlNo, ""))
            Using dataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                DT.Load(dataReader)
            End Using
            Return DT
        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the lines of one purchase claim with each item's description from MEDDESC. Lines
    ''' flagged cancelled, or whose item has no MEDDESC row, are left out.
    ''' </summary>
    Public Function GetPurchaseClaimDetails(ByVal PurClaimSlNo As String) As DataTable
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ErrStr = " SELECT PURCLAIDETL.IT_CODE,       PURCLAIDETL.ITC_BATCHNO, "
            ErrStr += "       PURCLAIDETL.PDN_QTY,       PURCLAIDETL.ITC_PURTYPE, "
            ErrStr += "       PURCLAIDETL.PDN_RATE,       PURCLAIDETL.PDN_TAXPER, "
            ErrStr += "       PURCLAIDETL.PDN_TAXAMT,       PURCLAIDETL.PDN_AMOUNT, "
            ErrStr += "       PURCLAIDETL.PCC_SLNO,       PURCLAIDETL.TX_CODE, "
            ErrStr += "       PURCLAIDETL.ITN_MRP,       PURCLAIDETL.ITN_PRATE, "
            ErrStr += "       PURCLAIDETL.PDC_CANCEL,       PURCLAIDETL.ITN_STRIP, "
            ErrStr += "       PURCLAIDETL.ITN_PACK,       PURCLAIDETL.ITC_MRPTYPE, "
            ErrStr += "       PURCLAIDETL.ITC_SLNO,       PURCLAIDETL.ITD_EXPDATE, "
            ErrStr += "       PURCLAIDETL.ITC_DOCNO,       PURCLAIDETL.ITD_DOCDT, "
            ErrStr += "       PURCLAIDETL.ITC_DOCTYPE,       PURCLAIDETL.SU_CODE, "
            ErrStr += "       PURCLAIDETL.PCD_DATE,       PURCLAIDETL.ST_CODE, "
            ErrStr += "       PURCLAIDETL.PDN_BARCODE,       PURCLAIDETL.ITN_ORIGINALMRP, "
            ErrStr += "       PURCLAIDETL.PRC_RETTYPE,       PURCLAIDETL.PCC_MHCODE, "
            ErrStr += "       MEDDESC.ITC_DESC  "
            ErrStr += "  FROM PURCLAIDETL, MEDDESC "
            ErrStr += " WHERE PURCLAIDETL.IT_CODE = MEDDESC.IT_CODE AND  NVL(PDC_CANCEL,'N')='N' AND PURCLAIDETL.PCC_SLNO = ? "

            _OleDbCommand.CommandText = ErrStr
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(PurClaimSlNo, ""))
            Using dataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                DT.Load(dataReader)
            End Using
            Return DT
        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the hospital TIN from the HOSPITAL table, or an empty string when the column holds
    ''' NULL.
    ''' </summary>
    Public Function GetTinNumber() As String
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' ExecuteScalar reads only the first column of the first row, so with several HOSPITAL
            ' rows just one value is returned.
            ErrStr = " SELECT HOSPITAL.HOC_TINNUMBER TINNO FROM HOSPITAL "
            _OleDbCommand.CommandText = ErrStr
            Dim TinStr As Object = _OleDbCommand.ExecuteScalar()
            If Not IsDBNull(TinStr) Then
                Return CStr(TinStr)
            Else
                Return ""
            End If

        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the store's drug licence number both joined into one string and as its four parts,
    ''' with the licence date. The table is empty when the store has no PSTPARAM row.
    ''' </summary>
    Public Function GetDrugLicenseNo(ByVal StoreCode As String) As DataTable
        Dim ErrStr As String = ""
        Dim DT As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Oracle's || treats NULL as an empty string, so LICNO is the non-null parts joined in
            ' order; with only parts 1 and 2 present, LICNO is those two concatenated.
            ErrStr = " SELECT PSC_DLNO1||PSC_DLNO2||PSC_DLNO3||PSC_DLNO4 LICNO, PSD_DLDATE, "
            ErrStr += "PSC_DLNO1,PSC_DLNO2,PSC_DLNO3,PSC_DLNO4"
            ErrStr += "  FROM PSTPARAM WHERE ST_CODE = ? "

            _OleDbCommand.CommandText = ErrStr
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            Using dataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                DT.Load(dataReader)
            End Using
            Return DT
        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks a purchase claim and all its lines cancelled, calls PST_PROCESSDATE for the store, and
    ''' writes an APPLOG record inside one transaction. It returns True after commit and False after
    ''' a rollback. When no master row comes back, Commit is not reached and the function returns
    ''' Nothing, the default for its Object return type.
    ''' </summary>
    Public Function CancelPurchaseClaim(ByVal PurClaimSlNo As String, ByVal StoreCode As String, Optional ByVal CancelReason As String = "") As Object
        Dim objAppSett As New AppSettings
        Dim objCommand As New OleDb.OleDbCommand
        Dim objConncetion As New OleDb.OleDbConnection
        Dim objTrans As OleDb.OleDbTransaction
        Dim NRws As Integer = 0
        Dim ErrStr As String = ""
        Dim MsfCode As Char
        Dim salId As Decimal
        Try
            objConncetion.ConnectionString = objAppSett.GetConnectionString
            objConncetion.Open()
            objCommand.Connection = objConncetion
            ' Every statement below runs on objCommand with this transaction, so the header
            ' update, line updates, procedure call and log insert succeed or fail together.
            objTrans = objConncetion.BeginTransaction()
            objCommand.Transaction = objTrans

            ' The header flag is set first, then the same PCC_SLNO is used for the lines; a
            ' Nothing serial number is bound as an empty string, which matches no row.
            ErrStr = "UPDATE  PURCLAIMAST SET  PCC_CANCEL='Y' WHERE  PCC_SLNO =?"
            objCommand.CommandText = ErrStr
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("?", If(PurClaimSlNo, ""))
            objCommand.ExecuteNonQuery()

            ErrStr = "UPDATE  PURCLAIDETL SET PDC_CANCEL = 'Y' WHERE PCC_SLNO  = ?"
            objCommand.CommandText = ErrStr
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("?", If(PurClaimSlNo, ""))
            objCommand.ExecuteNonQuery()

            'Process Date Update
            ErrStr = " BEGIN  PST_PROCESSDATE( SYSDATE,?); END; "
            objCommand.CommandText = ErrStr
            objCommand.Parameters.Clear()
            ' The store code is the second argument of PST_PROCESSDATE, after SYSDATE.
            objCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            objCommand.ExecuteNonQuery()

            ' GetPurchaseClaimMaster uses the shared _sqlCon, not this transaction's connection,
            ' so it does not see the uncommitted cancel flag and still returns the claim. If it
            ' fails it returns Nothing, DT.Rows then throws, and the Catch rolls back and returns
            ' False.
            Dim DT As DataTable = GetPurchaseClaimMaster(PurClaimSlNo)
            If DT.Rows.Count > 0 Then
                Dim cp As String = ""
                ' Only 'C' gives CASH; every other value of PCC_CACR gives CREDIT.
                If DT.Rows(0)("PCC_CACR") = "C" Then
                    cp = "CASH"
                Else
                    cp = "CREDIT"
                End If
                ' The log text is the payment kind, supplier name, amount and session counter
                ' name; for a cash claim from supplier S for 1500 at counter K it reads CASH (S)
                ' 1500 (K).
                Dim CP1 As Object = cp & " " & "(" & DT.Rows(0)("SUC_NAME") & ")" & " " & DT.Rows(0)("PCN_AMOUNT") & " " & "(" & HttpContext.Current.Session("CounterName") & ")"
                ErrStr = " INSERT INTO APPLOG (APC_MODULE, "
                ErrStr += "                    APD_DATE, "
                ErrStr += "                    APC_DOCNO, "
                ErrStr += "                    APD_DOCDATE, "
                ErrStr += "                    APC_TYPE, "
                ErrStr += "                    APC_BEFORE, "
                ErrStr += "                    APC_ACTION, "
                ErrStr += "                    APC_AFTER, "
                ErrStr += "                    PT_NO, "
                ErrStr += "                    US_CODE, "
                ErrStr += "                    APC_REASON, "
                ErrStr += "                    CREATED_US_CODE, "
                ErrStr += "                    apc_mhcode, "
                ErrStr += "                    apc_machine, "
                ErrStr += "                    apc_osuser, "
                ErrStr += "                    apc_modulefrom) "
                ErrStr += "     VALUES ('PS', "
                ErrStr += "             SYSDATE, "
                ErrStr += "             ?, "
                ' The claim date is written into the SQL text in dd/MM/yyyy to match the TO_DATE
                ' mask, so any time part of PCD_DATE is dropped.
                ErrStr += "             TO_DATE('" + New ClassDbFunctions().GetDateString(CDate(DT.Rows(0)("PCD_DATE")), "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                ErrStr += "             'PURCHASE CLAIM', "
                ErrStr += "             ?, "
                ErrStr += "             'C', "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ErrStr += "             ?, "
                ' The module-from value is the literal 'Store Ver. ' followed by the version from
                ' AppSettings.
                ErrStr += "             'Store Ver. " & objAppSett.GetVersionNumber().ToString() & "'"
                ErrStr += "               )"

                objCommand.Parameters.Clear()
                objCommand.CommandText = ErrStr
                ' The ten values bind by position to the ten ? markers: claim number, the same
                ' text for before and after, claim number again for PT_NO, user code, reason, user
                ' code again for CREATED_US_CODE, HoCode, client IP and OS user.
                objCommand.Parameters.AddWithValue("?", Convert.ToString(DT.Rows(0)("PC_NO")))
                objCommand.Parameters.AddWithValue("?", Convert.ToString(CP1))
                objCommand.Parameters.AddWithValue("?", Convert.ToString(CP1))
                objCommand.Parameters.AddWithValue("?", Convert.ToString(DT.Rows(0)("PC_NO")))
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                ' The reason is bound as an explicit VarChar parameter; its empty name does not
                ' matter because OleDb binds by position.
                Dim wERStr As New OleDbParameter("", OleDbType.VarChar)
                wERStr.Value = CancelReason
                objCommand.Parameters.Add(wERStr)
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                ' A Nothing client IP is bound as an empty string; Environment.UserName is the
                ' account the server process runs under, not the web user.
                objCommand.Parameters.AddWithValue("?", If(objAppSett.GetClientIPAddress(), ""))
                objCommand.Parameters.AddWithValue("?", Environment.UserName)
                objCommand.ExecuteNonQuery()

                ' Commit happens only after the log insert succeeds.
                objTrans.Commit()
                objConncetion.Close()
                Return True
            End If

        Catch ex As Exception
            ' The check skips the rollback when the failure came before BeginTransaction, for
            ' example when the connection could not be opened.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConncetion.Dispose()
        End Try
    End Function
End Class
