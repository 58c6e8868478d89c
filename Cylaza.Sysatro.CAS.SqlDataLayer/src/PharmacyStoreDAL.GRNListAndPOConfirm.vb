' Reads goods-receipt (GRN) lists, reorder candidates, item and tax search lists, and a new
' purchase order number from an Oracle database through OleDb, and confirms a purchase order with
' an audit row. GetGRNList, GetPurChaseOrderNo and GetReorderList share the class's _sqlCon and
' _OleDbCommand. Each of them sets the connection string, opens the connection and disposes both
' objects in its Finally. The other three methods each build and dispose their own connection and
' command. Every method catches any exception, logs it with the current request URL and returns
' Nothing, or False for the confirm. Most string inputs are spliced into the SQL with single
' quotes doubled.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS
Imports System.Data

Partial Public Class PharmacyStoreDAL


#Region "GRN LIST PREVIEW"
    ''' <summary>
    ''' Returns one row per receipt for the store whose date falls between the two days. Both dates
    ''' are sent as dd/MM/yyyy text, so each bound is midnight of that day. The four optional
    ''' filters apply only when non-blank after Trim. DISTINCT is needed because the join to PURDETL
    ''' would otherwise repeat a receipt once per detail line.
    ''' </summary>
    Public Function GetGRNList(ByVal StoreCode As String, ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal itcode As String = "", Optional ByVal pono As String = "", Optional ByVal sGrnNo As String = "", Optional ByVal sSuCode As String = "") As DataTable
        Dim strQuery As String = ""
        Dim DtGeneral As New DataTable
        Dim fn As New ClassDbFunctions

        Try
            ' These are the shared class fields, and the Finally below disposes them after every
            ' call.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' The GRNStatus CASE below is tested top to bottom and the first match wins. An
            ' approved receipt in a store whose PSC_PURAPPROVALFORPOST is 'Y' reports its approver
            ' even if it is also cancelled. A cancelled one reports cancellation before any
            ' posting check. Only rows matching none of the three tests get 'Editable'.
            strQuery = "SELECT DISTINCT PURMAST.PUD_DATE, "
            strQuery = strQuery & "  PURMAST.PU_NO, "
            strQuery = strQuery & "  PURMAST.SU_CODE, "
            strQuery = strQuery & "  (SELECT SUC_NAME FROM SUPPLIER WHERE SUPPLIER.SU_CODE = PURMAST.SU_CODE "
            strQuery = strQuery & "  ) SUC_NAME, "
            strQuery = strQuery & "  PURMAST.PUC_BILLNO, "
            strQuery = strQuery & "  PURMAST.PUD_BILLDATE, "
            strQuery = strQuery & "  PURMAST.PUN_AMOUNT, "
            strQuery = strQuery & "  PURMAST.PUN_TAX, "
            strQuery = strQuery & "  PURMAST.PUN_OTHRAMT, "
            strQuery = strQuery & "  PURMAST.PUC_TYPE, "
            ' NVL makes a null cancel flag read as 'N', so the column holds only 'Y', 'N' or
            ' another stored value, never null.
            strQuery = strQuery & "  NVL(PURMAST.PUC_CANCEL,'N') PUC_CANCEL, "
            strQuery = strQuery & "  PURMAST.PUC_SLNO, "
            strQuery = strQuery & "  PURMAST.PUN_CESS, "
            strQuery = strQuery & "  PURMAST.PUN_CASHDISCOUNT, "
            ' usc_name comes from the inner join on PURMAST.US_CODE, so a receipt whose user has
            ' no USERS row is dropped. ApprovedUser comes from the separate lookup on
            ' PUC_APPUSCODE and is null when nobody approved.
            strQuery = strQuery & "  initcap(users.usc_name) usc_name, "
            strQuery = strQuery & "  (SELECT usc_name FROM users WHERE us_code=PURMAST.PUC_APPUSCODE "
            strQuery = strQuery & "  ) ApprovedUser, "
            strQuery = strQuery & "  CASE WHEN PURMAST.PUC_APPROVAL='Y' "
            strQuery = strQuery & "    THEN 'Y' "
            strQuery = strQuery & "    ELSE 'N' "
            strQuery = strQuery & "  END Approved, "
            strQuery = strQuery & "  CASE  "
            strQuery = strQuery & "    WHEN (SELECT NVL(PSC_PURAPPROVALFORPOST,'N') "
            strQuery = strQuery & "      FROM pstparam "
            strQuery = strQuery & "      WHERE st_code         =PURMAST.ST_CODE)='Y' "
            strQuery = strQuery & "    AND PURMAST.PUC_APPROVAL='Y' "
            strQuery = strQuery & "    THEN 'GRN already Approved By ' "
            strQuery = strQuery & "      || "
            strQuery = strQuery & "      (SELECT usc_name FROM users WHERE us_code=PURMAST.PUC_APPUSCODE "
            strQuery = strQuery & "      ) "
            strQuery = strQuery & "    WHEN NVL (PURMAST.PUC_CANCEL, 'N')='Y' "
            strQuery = strQuery & "    THEN 'GRN Already Cancelled' "
            ' The posted-to-FA test holds only when faparam blocks posted data for the receipt's
            ' PUC_MHCODE and the receipt date is on or before the 'PUP' post date. With no
            ' matching post row, the comparison is against NULL, so the receipt falls through to
            ' 'Editable'.
            strQuery = strQuery & "    WHEN (SELECT NVL(PAC_BLKPOSTEDDATA,'N') "
            strQuery = strQuery & "      FROM faparam "
            strQuery = strQuery & "      WHERE FAPARAM.MH_CODE=PURMAST.PUC_MHCODE)='Y' "
            strQuery = strQuery & "    AND PURMAST.PUD_DATE  <= "
            strQuery = strQuery & "      (SELECT pod_date FROM post WHERE poc_flag = 'PUP' AND  post.MH_CODE=PURMAST.PUC_MHCODE "
            strQuery = strQuery & "      ) "
            strQuery = strQuery & "    THEN 'Cannot edit GRN Already Posted into FA' "
            strQuery = strQuery & "    ELSE 'Editable' "
            strQuery = strQuery & "  END GRNStatus "
            strQuery = strQuery & "FROM PURMAST,PURDETL, "
            strQuery = strQuery & "  USERS "
            strQuery = strQuery & "WHERE PURMAST.US_CODE =USERS.US_CODE and "
            ' The (+) outer join keeps receipts that have no detail lines, as long as no item or
            ' PO filter is given. Those filters test PURDETL columns, and a missing detail row
            ' fails them.
            strQuery = strQuery & " PURMAST.PUC_SLNO =PURDETL.PUC_SLNO(+) and "
            strQuery = strQuery & "PURMAST.ST_CODE  = '" & Replace(StoreCode, "'", "''") & "' and  "
            strQuery = strQuery & "PURMAST.PUD_DATE >= to_date('" & fn.GetDateString(fromDate, "dd/MM/yyyy") & "', 'dd/mm/yyyy')   "
            strQuery = strQuery & "and PURMAST.PUD_DATE <= to_date('" & fn.GetDateString(toDate, "dd/MM/yyyy") & "','dd/mm/yyyy')  "
            If itcode.Trim.Length > 0 Then
                strQuery = strQuery & " AND PURDETL.IT_CODE  ='" & Replace(itcode.Trim, "'", "''") & "'"
            End If
            If pono.Trim.Length > 0 Then
                ' The subquery maps each detail line's pdc_docno to a PO number only for lines of
                ' type 'P'. Other lines give NULL and fail the test, so only receipts with a line
                ' drawn from that PO remain.
                strQuery = strQuery & " AND (SELECT PO_NO FROM PORDMAST WHERE PORDMAST.POC_SLNO=purdetl.pdc_docno AND PURDETL.PDC_TYPE='P')='" & Replace(pono.Trim, "'", "''") & "'"
            End If
            If sGrnNo.Trim.Length > 0 Then
                strQuery = strQuery & " AND PURMAST.PU_NO  ='" & Replace(sGrnNo.Trim, "'", "''") & "' "
            End If
            If sSuCode.Trim.Length > 0 Then
                strQuery = strQuery & " AND PURMAST.SU_CODE  ='" & Replace(sSuCode.Trim, "'", "''") & "' "
            End If
            ' Receipts without a supplier code are excluded whatever filters are given.
            strQuery = strQuery & "AND PURMAST.su_code  IS NOT NULL "
            ' Newest date first; within one date, the higher receipt number comes first.
            strQuery = strQuery & "ORDER BY PURMAST.PUD_DATE DESC, "
            strQuery = strQuery & "  PURMAST.PU_NO DESC"

            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                DtGeneral.Load(reader)
            End Using
            Return DtGeneral
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so the method expects to run inside
            ' a web request. Callers must tell Nothing (failure) apart from an empty table (no
            ' matches).
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally runs after the Return value is taken, so the loaded table still reaches
            ' the caller.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


#End Region
#Region "Purchase Order"

    ''' <summary>
    ''' The number is produced entirely by the database function gen_porderno for the store. This
    ''' method only selects it from dual, converts the scalar with CStr, and returns Nothing on any
    ''' error.
    ''' </summary>
    Public Function GetPurChaseOrderNo(ByVal StoreCode As String) As String
        Dim strQuery As String = ""
        Dim DtParam As New DataTable
        Dim ReturnVal As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strQuery = " select  gen_porderno('" & Replace(StoreCode, "'", "''") & "') from dual "
            _OleDbCommand.CommandText = strQuery
            Dim PoNo As Object = _OleDbCommand.ExecuteScalar()
            ReturnVal = CStr(PoNo)
            Return ReturnVal

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active items in the store whose quantity on hand lies outside their reorder levels.
    ''' With only MinLevel set, min 10 and QOH 4 is listed. With only MaxLevel set, max 50 and QOH
    ''' 60 is listed. A zero or null level never matches. The constant rmode column is '1' on every
    ''' row.
    ''' </summary>
    Public Function GetReorderList(ByVal St_Code As String, Optional ByVal MinLevel As Boolean = True, Optional ByVal MaxLevel As Boolean = True) As DataTable
        Dim strQuery As String = ""
        Dim DtParam As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strQuery = "  SELECT PSTMEDDETL.IT_CODE, MEDCATEGORY.MCC_DESC,    "
            strQuery = strQuery + "    MEDDESC.ITC_DESC, "
            strQuery = strQuery + "    MEDDESC.ITC_ALIAS,    "
            strQuery = strQuery + "    nvl(PSTMEDDETL.ITN_QOH,0) ITN_QOH,    "
            strQuery = strQuery + "    nvl(PSTMEDDETL.ITN_REMinLVL,0) ITN_REMinLVL,    "
            strQuery = strQuery + "    nvl(PSTMEDDETL.ITN_REMedLVL,0) ITN_REMedLVL,    "
            strQuery = strQuery + "    nvl(PSTMEDDETL.ITN_REMaxLVL,0) ITN_REMaxLVL, "
            strQuery = strQuery + "    nvl( PSTMEDDETL.ITN_REORDERQTY,0) ITN_REORDERQTY,  "
            strQuery = strQuery + "    MEDMANUF.MFC_DESC,'1' as rmode "
            strQuery = strQuery + "FROM PSTMEDDETL,    "
            strQuery = strQuery + "    MEDDESC,    "
            strQuery = strQuery + "    MEDCATEGORY,MEDMANUF "
            strQuery = strQuery + "    WHERE     (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE) "
            strQuery = strQuery + "         AND (MEDMANUF.MF_CODE = MEDDESC.MF_CODE) "
            strQuery = strQuery + "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            strQuery = strQuery + "         AND (MEDDESC.ITC_STATUS = 'Y') "
            ' The inner joins to MEDDESC, MEDMANUF and MEDCATEGORY drop any store item lacking a
            ' description, manufacturer or category row.
            strQuery = strQuery + "         AND PSTMEDDETL.ST_CODE = '" & Replace(St_Code, "'", "''") & "' "
            If MinLevel = True And MaxLevel = False Then
                strQuery = strQuery + "     AND NVL (PSTMEDDETL.ITN_QOH, 0) < NVL (PSTMEDDETL.ITN_REMinLVL, 0) AND NVL (PSTMEDDETL.ITN_REMinLVL, 0) > 0  "
            ElseIf MinLevel = False And MaxLevel = True Then
                strQuery = strQuery + "     AND NVL (PSTMEDDETL.ITN_QOH, 0) > NVL (PSTMEDDETL.ITN_REMaxLVL, 0) AND  NVL (PSTMEDDETL.ITN_REMaxLVL, 0) > 0 "
            Else
                ' Both flags True, or both False, end up here. A zero level counts as no level set
                ' for its own comparison: min 10, max 0 and QOH 20 is not listed.
                strQuery = strQuery + "    AND ((NVL (PSTMEDDETL.ITN_QOH, 0) < NVL (PSTMEDDETL.ITN_REMinLVL, 0) AND NVL (PSTMEDDETL.ITN_REMinLVL, 0) > 0)  OR (NVL (PSTMEDDETL.ITN_QOH, 0) > NVL (PSTMEDDETL.ITN_REMaxLVL, 0) AND NVL (PSTMEDDETL.ITN_REMaxLVL, 0) > 0) ) "
                strQuery = strQuery + "    AND (NVL (PSTMEDDETL.ITN_REMinLVL, 0) > 0  OR NVL (PSTMEDDETL.ITN_REMaxLVL, 0) > 0) "
            End If
            ' Rows are grouped by category description, then sorted by item description.
            strQuery = strQuery + " ORDER BY MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC "

            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                DtParam.Load(reader)
            End Using
            Return DtParam

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs two queries on a private connection. The first reads two store settings, and the second
    ''' returns at most 50 matching items. The settings row is looked up from the session's
    ''' StoreCounter and HoCode, not from StoreCode, so the session must hold both values.
    ''' </summary>
    Public Function GetItemisedDetailsForGRN(ByVal StoreCode As String, ByVal SearchVal As String, ByVal SearchFor As String, Optional ByVal fromgrm As Boolean = False, Optional ByVal Supplier As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim DtItemDetails As New DataTable
        Dim oleCon As New System.Data.OleDb.OleDbConnection
        Dim oleCmd As New System.Data.OleDb.OleDbCommand
        Dim Query As String = ""


        Try
            oleCon.ConnectionString = _AppSettings.GetConnectionString
            oleCon.Open()
            oleCmd.Connection = oleCon
            Dim Dtgrn As New DataTable
            ' NVL turns null settings into 'N'. When no row matches, Dtgrn stays empty and the
            ' checks below act as if both settings were 'N'.
            Query = "select NVL(PSTPARAM.PSC_GRNNONSTOCKABLE,'N') PSC_GRNNONSTOCKABLE, NVL(PSTPARAM.PSC_SUPP_ITEM,'N') PSC_SUPP_ITEM from PSTPARAM "
            Query = Query + " where ST_CODE ='" & Replace(CStr(System.Web.HttpContext.Current.Session("StoreCounter")), "'", "''") & "' and PSTPARAM.PSC_MHCODE ='" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            oleCmd.CommandText = Query

            Using reader As OleDbDataReader = oleCmd.ExecuteReader()
                Dtgrn.Load(reader)
            End Using

            Query = " SELECT * FROM ( "
            ' ITC_HSNCODE is a display label, for example '(HSN - 3004)', or '(HSN - Nil)' when
            ' there is no code. HSN_CODE stays null in that case, because Oracle treats '' as
            ' NULL.
            Query = Query + "SELECT MEDDESC.ITC_DESC, '(HSN - '||nvl(MEDDESC.ITC_HSNCODE,'Nil') || ')' ITC_HSNCODE,(nvl(MEDDESC.ITC_HSNCODE,'')) HSN_CODE, "
            Query = Query + "MEDDESC.IT_CODE, "
            Query = Query + "MEDDESC.ITC_ALIAS, "
            Query = Query + "MEDDESC.ITN_LPRATE, "
            Query = Query + "MEDDESC.TX_CODE, "
            Query = Query + "MEDDESC.ITN_STRIP, "
            Query = Query + "MEDDESC.ITN_PACK, "
            Query = Query + "MEDDESC.ITC_SALTAX, "
            Query = Query + "MEDDESC.ITN_MRPACK, "
            Query = Query + "MEDDESC.ITN_MRP, "
            Query = Query + "TAX.TXC_DESC, "
            Query = Query + "TAX.TXN_PURPER, "
            Query = Query + "TAX.TXN_SALPER, "
            Query = Query + "TAX.TXN_MRPPER, "
            Query = Query + "MEDCATEGORY.MCC_STOCKABLE, "
            Query = Query + "MEDCATEGORY.MCC_BATCHRQD, "
            Query = Query + "MEDDESC.ITC_MRPTYPE, "
            Query = Query + "MEDDESC.ITC_PURTYPE, "
            Query = Query + "MEDDESC.ITC_FRETYPE, "
            Query = Query + "MEDCATEGORY.MCC_ALIAS, "
            Query = Query + "PSTMEDDETL.ITN_QOH, "
            Query = Query + "MEDDESC.MC_CODE, "
            Query = Query + "MEDDESC.un_CODE, "
            Query = Query + "UOM.UNC_ALIAS, "
            Query = Query + "MEDDESC.ITN_ORIGINALMRP, NVL(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER, "
            Query = Query + "ITC_LPTAX, "
            Query = Query + "NVL (itn_margin, 0) itn_margin, "
            Query = Query + "ITC_MRPLESS_STOCKVAL, "
            Query = Query + "ITC_MARGINREQUIRED, "
            Query = Query + "NVL (itn_purchase_minexpday, 0) itn_purchase_minexpday, "
            Query = Query + "NVL (txc_freeqtytax, 'Y') txc_freeqtytax, "
            ' RANGEMARGIN takes the store's margin band whose range holds the last purchase rate,
            ' lower bound inclusive and upper bound exclusive. With bands 0–100 and 100–500, a
            ' rate of 100 falls in the second band. With no band it gives 0. This subquery and the
            ' medstore check use the upper-cased StoreCode, but the PSTMEDDETL join uses it only
            ' trimmed.
            Query = Query + "NVL((SELECT PRATEWISEITEMMARGIN.ITN_MARGINPERCENTAGE FROM PRATEWISEITEMMARGIN WHERE PRATEWISEITEMMARGIN.ST_CODE='" & Replace(Trim(StoreCode).ToUpper, "'", "''") & "' AND PRATEWISEITEMMARGIN.ITN_PRATEFROM<=MEDDESC.ITN_LPRATE AND  PRATEWISEITEMMARGIN.ITN_PRATETO>MEDDESC.ITN_LPRATE),0) RANGEMARGIN,nvl(MEDCATEGORY.MCN_CESSPER,0) MCN_CESSPER  "
            Query = Query + "FROM MEDDESC, "
            Query = Query + "PSTMEDDETL, "
            Query = Query + "TAX, "
            Query = Query + "MEDCATEGORY, "
            Query = Query + "UOM "
            Query = Query + "WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            Query = Query + "AND (meddesc.un_code = uom.un_code) "
            Query = Query + "AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            Query = Query + "AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE) "
            Query = Query + "AND ( (MEDDESC.ITC_STATUS = 'Y') ) "
            Query = Query + "AND pstmeddetl.st_code = '" & Replace(Trim(StoreCode), "'", "''") & "' "

            ' Besides having stock details in the store, an item must also be listed in medstore
            ' for that store.
            Query = Query + "AND MEDDESC.it_code IN (SELECT medstore.it_code "
            Query = Query + "FROM medstore "
            Query = Query + "WHERE medstore.st_code = '" & Replace(Trim(StoreCode).ToUpper, "'", "''") & "') "

            ' With no PSTPARAM row for the session store and head office, both settings read as
            ' their default 'N'. 'Y' narrows the list to the supplier's manufacturers in SUPDETL,
            ' and 'S' to items linked in ITEMSUPPLIER. An empty Supplier or any other setting
            ' leaves the items unfiltered.
            If Dtgrn.Rows.Count > 0 AndAlso Dtgrn.Rows(0)("PSC_SUPP_ITEM") = "Y" Then
                If Len(Trim(Supplier)) > 0 Then
                    Query = Query & " and MEDDESC.MF_CODE IN (SELECT MF_CODE FROM SUPDETL WHERE SU_CODE = '" & Replace(Trim(Supplier), "'", "''") & "') "
                End If
            ElseIf Dtgrn.Rows.Count > 0 AndAlso Dtgrn.Rows(0)("PSC_SUPP_ITEM") = "S" Then
                If Len(Trim(Supplier)) > 0 Then
                    Query = Query & " and MEDDESC.IT_CODE IN (SELECT IT_CODE FROM ITEMSUPPLIER WHERE SU_CODE = '" & Replace(Trim(Supplier), "'", "''") & "') "
                End If
            End If


            ' Non-stockable categories are hidden unless the setting exists and holds something
            ' other than 'N'. For example, 'Y' lets both stockable and non-stockable items
            ' through.
            If Dtgrn.Rows.Count = 0 OrElse Dtgrn.Rows(0)("PSC_GRNNONSTOCKABLE") = "N" Then
                Query = Query + " AND (MEDCATEGORY.MCC_STOCKABLE = 'Y') "
            End If


            ' Len is applied to the untrimmed SearchVal. Two spaces therefore take the search
            ' branch, trim to nothing and give LIKE '%%', which matches every non-null
            ' description. An unknown SearchFor adds neither a filter nor an order, so the first
            ' 50 rows come back in no set order.
            If Len(SearchVal) > 0 Then
                If SearchFor = "Name" Then
                    ' Ordering by instr ranks by where the term first appears. Searching 'PARA'
                    ' puts an item starting with PARA (position 1) before one with it at position
                    ' 2, with ties broken alphabetically.
                    Query = Query + "AND MEDDESC.ITC_DESC like '%" + Replace(Trim(SearchVal).ToUpper, "'", "''") + "%'  "
                    Query = Query + "ORDER BY instr(MEDDESC.ITC_DESC,'" + Replace(Trim(SearchVal).ToUpper, "'", "''") + "'), MEDDESC.ITC_DESC ASC "
                ElseIf SearchFor = "Code" Then
                    Query = Query + "AND MEDDESC.ITC_ALIAS like '%" + Replace(Trim(SearchVal).ToUpper, "'", "''") + "%' "
                    Query = Query + "ORDER BY instr(MEDDESC.ITC_ALIAS,'" + Replace(Trim(SearchVal).ToUpper, "'", "''") + "'),MEDDESC.ITC_ALIAS ASC "
                ElseIf SearchFor = "ItCode" Then
                    ' The ItCode search is an exact match on the raw SearchVal, with no Trim and
                    ' no upper-casing.
                    Query = Query + "AND MEDDESC.IT_CODE = '" + Replace(SearchVal, "'", "''") + "' "
                    Query = Query + "ORDER BY instr(MEDDESC.IT_CODE,'" + Replace(SearchVal, "'", "''") + "'),MEDDESC.ITC_DESC ASC "
                End If
            Else
                If SearchFor = "Name" Then
                    Query = Query + " ORDER BY MEDDESC.ITC_DESC ASC "
                ElseIf SearchFor = "Code" Then
                    Query = Query + "  ORDER BY MEDDESC.ITC_ALIAS ASC "
                ElseIf SearchFor = "ItCode" Then
                    Query = Query + "  ORDER BY MEDDESC.ITC_DESC ASC "
                End If
            End If
            ' The limit sits on the outer select, so Oracle applies rownum after the inner ORDER
            ' BY and returns the first 50 rows in search order.
            Query = Query + ") WHERE rownum <= 50 "
            oleCmd.CommandText = Query

            Using reader As OleDbDataReader = oleCmd.ExecuteReader()
                DtItemDetails.Load(reader)
            End Using
            Return DtItemDetails

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active taxes, sorted by description, optionally filtered by an upper-cased
    ''' substring of the description. A blank-only SearchVal applies no filter, since Trim runs
    ''' before Len here.
    ''' </summary>
    Public Function GetTaxes(ByVal SearchVal As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim DtItemDetails As New DataTable
        Dim oleCon As New System.Data.OleDb.OleDbConnection
        Dim oleCmd As New System.Data.OleDb.OleDbCommand
        Dim Query As String = ""

        Try
            oleCon.ConnectionString = _AppSettings.GetConnectionString
            oleCon.Open()
            oleCmd.Connection = oleCon

            Query = " SELECT TAX.TX_CODE, "
            Query = Query + "TAX.TXC_DESC, "
            Query = Query + "NVL (TAX.TXN_PURPER, 0) TXN_PURPER, "
            Query = Query + "NVL (TAX.TXN_SALPER, 0) TXN_SALPER, "
            ' DECODE reports the MRP percentage only when TXC_purtaxcalforMRP is set to something
            ' other than 'N'. A flag of 'Y' with a rate of 5 gives 5, while a null flag gives 0
            ' whatever the rate.
            Query = Query + "DECODE (NVL (TXC_purtaxcalforMRP, 'N'), 'N', 0, NVL (txn_mrpper, 0)) "
            Query = Query + "TXN_MRPPER, "
            Query = Query + "txc_alias, "
            Query = Query + "NVL (TXC_FREEQTYTAX, 'Y') TXC_FREEQTYTAX "
            Query = Query + "FROM TAX "
            Query = Query + "WHERE (TAX.TXC_STATUS = 'Y')  "

            If Len(Trim(SearchVal)) > 0 Then
                Query = Query + "AND TAX.TXC_DESC like '%" + Replace(Trim(SearchVal).ToUpper, "'", "''") + "%' "
            End If
            Query = Query + "ORDER BY TAX.TXC_DESC ASC "
            ' Wrapping the query applies ROWNUM after the sort, so the 50 rows kept are the first
            ' 50 alphabetically.
            Query = "SELECT * FROM (" & Query & ") WHERE ROWNUM <= 50"
            oleCmd.CommandText = Query

            Using reader As OleDbDataReader = oleCmd.ExecuteReader()
                DtItemDetails.Load(reader)
            End Using
            Return DtItemDetails

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks the order approved and writes an APPLOG row in one transaction, so either both changes
    ''' commit or neither does. The approver stored on the order comes from the session's UserCode,
    ''' while the log's user columns take the usercode argument. An update that matches no order
    ''' still logs, commits and returns True.
    ''' </summary>
    Public Function ConfirmPurchaseOrder(ByVal POSlno As String, ByVal Remark As String, ByVal POno As String,
                                                       ByVal POname As String, ByVal POtype As String, ByVal POamt As String, ByVal POexp As String, ByVal POdate As Date, ByVal usercode As String) As Boolean

        Dim oleDBtran As OleDb.OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim oleCon As New System.Data.OleDb.OleDbConnection
        Dim oleCmd As New System.Data.OleDb.OleDbCommand
        Dim StrQueryone As String = ""
        Dim stock As Integer = 0

        Try
            Dim firstIndex As Integer = 0
            Dim secondIndex As Integer = 0

            oleCon.ConnectionString = _AppSettings.GetConnectionString
            oleCon.Open()
            oleCmd.Connection = oleCon
            oleDBtran = oleCon.BeginTransaction()
            oleCmd.Transaction = oleDBtran

            StrQueryone = " UPDATE pordmast "
            ' The remark goes in through the positional '?' marker, which OleDb binds by order to
            ' the one parameter added below. Every other value is spliced into the text.
            StrQueryone = StrQueryone & "   SET PO_APPR_USR = '" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "' ,POC_APPREMARK=?,POC_REJECTED='N'"
            StrQueryone = StrQueryone & " WHERE poc_slno = '" & Replace(POSlno.Trim, "'", "''") & "' "

            oleCmd.CommandText = StrQueryone

            ' The command object is reused for the insert below, so parameters are cleared before
            ' the remark is bound.
            oleCmd.Parameters.Clear()
            Dim RemarkParam As New OleDbParameter("?", Data.OleDb.OleDbType.VarChar)
            RemarkParam.Value = Remark.Trim
            oleCmd.Parameters.Add(RemarkParam)
            oleCmd.ExecuteNonQuery()


            ' The log row stores the same text as both the before and the after value, with action
            ' 'C' and module 'PS'. The document number is the trimmed serial number, not POno.
            StrQueryone = " INSERT INTO APPLOG (APC_MODULE, "
            StrQueryone = StrQueryone & "                    APD_DATE, "
            StrQueryone = StrQueryone & "                    APC_DOCNO, "
            StrQueryone = StrQueryone & "                    APD_DOCDATE, "
            StrQueryone = StrQueryone & "                    APC_TYPE, "
            StrQueryone = StrQueryone & "                    APC_BEFORE, "
            StrQueryone = StrQueryone & "                    APC_ACTION, "
            StrQueryone = StrQueryone & "                    APC_AFTER, "
            StrQueryone = StrQueryone & "                    US_CODE, "
            StrQueryone = StrQueryone & "                    APC_REASON, "
            StrQueryone = StrQueryone & "                    APC_MHCODE, "
            StrQueryone = StrQueryone & "                    CREATED_US_CODE) "
            StrQueryone = StrQueryone & "     VALUES ( "
            StrQueryone = StrQueryone & "               'PS', "
            StrQueryone = StrQueryone & "               SYSDATE, "
            StrQueryone = StrQueryone & "               '" & Replace(POSlno.Trim, "'", "''") & "' ,"
            ' POdate travels as dd/MM/yyyy text and is read back with the same mask, so any time
            ' of day is dropped.
            StrQueryone = StrQueryone & "             to_date('" & New ClassDbFunctions().GetDateString(POdate, "dd/MM/yyyy") & "','dd/MM/yyyy'),"
            StrQueryone = StrQueryone & "               'CONFIRM PURCHASE ORDER', "
            ' Quotes are deleted from the supplier name rather than doubled: 'A'B Pharma' is
            ' stored as 'AB Pharma'. Type, amount and expiry have their quotes doubled instead.
            StrQueryone = StrQueryone & "               'New Supplier : " & POname.Replace("'", "") & "New Type : " & Replace(POtype, "'", "''") & " New Amount : " & Replace(POamt, "'", "''") & "New Expiary Date : " & Replace(POexp, "'", "''") & "', "

            StrQueryone = StrQueryone & "               'C', "
            StrQueryone = StrQueryone & "                'New Supplier : " & POname.Replace("'", "") & "New Type : " & Replace(POtype, "'", "''") & " New Amount : " & Replace(POamt, "'", "''") & "New Expiary Date : " & Replace(POexp, "'", "''") & "', "
            StrQueryone = StrQueryone & "               '" & Replace(usercode, "'", "''") & "',"
            ' The remark is also spliced in here, with quotes doubled, because this insert uses no
            ' parameters.
            StrQueryone = StrQueryone & "               '" & Replace(Remark, "'", "''") & "', "
            StrQueryone = StrQueryone & "               '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "', "
            StrQueryone = StrQueryone & "               '" & Replace(usercode, "'", "''") & "') "
            oleCmd.CommandText = StrQueryone
            oleCmd.ExecuteNonQuery()
            ' Commit comes before the close; reaching this point is the only way the method
            ' returns True.
            oleDBtran.Commit()
            oleCon.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened before BeginTransaction, for
            ' example when Open failed, so Rollback runs only after a transaction has started.
            If oleDBtran IsNot Nothing Then
                If oleDBtran IsNot Nothing Then oleDBtran.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposing in Finally releases the command and connection on success and failure
            ' alike.
            oleCmd.Dispose()
            oleCon.Dispose()
        End Try

    End Function


#End Region


End Class
