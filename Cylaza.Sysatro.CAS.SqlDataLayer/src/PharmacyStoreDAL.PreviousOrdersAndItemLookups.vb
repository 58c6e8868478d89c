' Runs read-only lookups against an Oracle database over OLE DB and returns the results as
' DataTables, or as an integer in one case. The data covers an item's recent and open purchase
' orders, a medicine search list for a store, supplier quotation rates, generic combinations,
' supplied requisition quantities and reorder levels. The two order methods share the class's
' _sqlCon and _OleDbCommand and dispose both in Finally. The other methods create their own
' connection and command. In every method, values are bound to "?" markers by position, so each
' value is added right after its marker is appended to the SQL text. A failure is logged through
' SaveTextToFile and returns Nothing (0 for the count), while a query that matches nothing returns
' an empty table.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Dynamic
Imports System.Reflection
Imports System.Linq.Expressions
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data

Partial Public Class PharmacyStoreDAL


#Region "Pharmacy Store Transactions - Previous supplier code logic not considered "

    ''' <summary>
    ''' Returns the newest orderprep rows for an item, up to numberOfPOToBeListed rows. For example,
    ''' "3" gives the three latest by or_date. A blank stcode leaves the store unfiltered.
    ''' </summary>
    Public Function GePreviousOrderForItems(ItemCode As String, numberOfPOToBeListed As String, Optional stcode As String = "") As Data.DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The command is a shared field, so values left from an earlier call must be cleared
            ' or they would shift every positional marker.
            _OleDbCommand.Parameters.Clear()
            sqlstr = "SELECT * FROM ("
            sqlstr &= " select or_date, pdn_rate, orn_manual, orn_free, su_code, in_no ,"
            ' The correlated subquery supplies the supplier name per row. A missing supplier row
            ' gives a null SUC_NAME and does not drop the order.
            sqlstr &= " (select supplier.SUC_NAME from supplier where su_code= orderprep.su_code) SUC_NAME "
            sqlstr &= " from orderprep  WHERE "
            sqlstr &= "   IT_CODE              = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            ' Trim makes whitespace-only and Nothing count as no store, so the store marker and
            ' its value are skipped together.
            If Len(Trim(stcode)) > 0 Then
                sqlstr &= "  AND ST_CODE              = ? "
                _OleDbCommand.Parameters.AddWithValue("?", stcode)
            End If
            ' Oracle assigns ROWNUM before ORDER BY within one query, so the sort stays inside the
            ' inner select and the outer ROWNUM then keeps the newest rows.
            sqlstr &= "  ORDER BY or_date  DESC "
            sqlstr &= " ) "
            sqlstr &= " WHERE ROWNUM <= ?"
            ' This last value pairs with the ROWNUM marker, which is appended after any store
            ' marker.
            _OleDbCommand.Parameters.AddWithValue("?", If(numberOfPOToBeListed, ""))

            _OleDbCommand.CommandText = sqlstr
            Using dr As Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks a failure, while an item with no orders yields an empty table.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists purchase order lines for an item at one store, newest POD_DATE first and limited to
    ''' numberOfPOToBeListed rows. The master must be neither cancelled nor closed, the line must
    ''' not be cancelled, and the PO must still be valid today.
    ''' </summary>
    Public Function GePendingPoDetails(ItemCode As String, numberOfPOToBeListed As String, Optional stcode As String = "", Optional _pendingPO As String = "N") As Data.DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlstr = "SELECT * FROM ("
            sqlstr &= " SELECT pordmast.POD_DATE, "
            sqlstr &= "  pdn_rate, "
            ' NVL makes a missing actual or free quantity read as 0 in the output.
            sqlstr &= "  NVL(PON_ACTQTY,0) PON_ACTQTY, "
            sqlstr &= "  NVL(PON_ACTFREE,0) PON_ACTFREE, "
            sqlstr &= "  su_code, "
            sqlstr &= "  pordmast.PO_NO, "
            sqlstr &= " (select supplier.SUC_NAME from supplier where su_code=PORDMAST.su_code) SUC_NAME "
            sqlstr &= " FROM pordmast, "
            sqlstr &= "  porddetl "
            sqlstr += " WHERE pordmast.poc_slno                        = porddetl.poc_slno "
            sqlstr &= " AND it_code                                    = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sqlstr &= " AND pordmast.st_code                           = ? "
            ' Unlike GePreviousOrderForItems, the store condition is always present, and a Nothing
            ' stcode is bound as "".
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            ' A null cancel or close flag counts as 'N', so such rows are kept.
            sqlstr &= " And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sqlstr &= " AND NVL(pordmast.poc_cancel,'N')               = 'N' "
            sqlstr &= " AND NVL(pordmast.poc_close,'N')                = 'N' "
            sqlstr &= " AND NVL(porddetl.poc_cancel,'N')               = 'N' "
            ' Only an exact "Y" adds the outstanding-quantity test, which keeps a line if either
            ' paid or free quantity is still owed. For example, ordered 10 and supplied 10 with
            ' free 2 and supplied free 0 gives 0 and 2, so the line stays.
            If _pendingPO = "Y" Then
                sqlstr &= " AND ((NVL(PON_ACTQTY,0) - NVL(pdn_supqty,0))   > 0 "
                sqlstr &= " OR (NVL(PON_ACTFREE,0)  - NVL(pdn_supfrqty,0)) > 0) "
            End If
            ' Converting sysdate to text and back drops the time of day. A PO valid until today at
            ' midnight therefore still passes at any hour today.
            sqlstr &= " and pordmast.POD_VALIDUPTO >=to_date((TO_CHAR(sysdate,'DD/MM/YYYY')),'DD/MM/YYYY') "
            ' As in the previous method, the sort sits inside and ROWNUM outside, so the limit
            ' keeps the newest POs.
            sqlstr &= " ORDER BY pordmast.POD_DATE DESC"
            sqlstr &= " ) "
            sqlstr &= " WHERE ROWNUM <= ?"
            _OleDbCommand.Parameters.AddWithValue("?", If(numberOfPOToBeListed, ""))
            _OleDbCommand.CommandText = sqlstr
            Using dr As Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region
#Region "Store transaction common SP."


    ''' <summary>
    ''' Builds a medicine search list for a store, capped at 50 rows. A first query reads two store
    ''' flags from PSTPARAM for the session's StoreCounter and HoCode, and these flags decide the
    ''' supplier and stockable filters in the main query.
    ''' </summary>
    Public Function GetMedicine(stcode As String, Optional sFilter As String = "", Optional SuCode As String = "", Optional ByVal medtype As String = "", Optional ByVal pucslno As String = "", Optional sWord As String = "") As Data.DataTable
        Dim oledbcmd As New Data.OleDb.OleDbCommand
        Dim oledbcon As New Data.OleDb.OleDbConnection
        Dim objAppSetting As New AppSettings
        Dim sqlStr As String = ""
        Dim dt As New DataTable


        Try
            oledbcon.ConnectionString = objAppSetting.GetConnectionString()
            oledbcon.Open()
            oledbcmd.Connection = oledbcon
            ' A missing HoCode session value becomes "", and that value is bound four times below.
            Dim hoCode As String = If(CStr(System.Web.HttpContext.Current.Session("HoCode")), "")
            Dim dtPstParam As New DataTable
            ' NVL defaults both flags to 'N' when the PSTPARAM row has them null.
            sqlStr = "select NVL(PSTPARAM.PSC_GRNNONSTOCKABLE,'N') PSC_GRNNONSTOCKABLE, NVL(PSTPARAM.PSC_SUPP_ITEM,'N') PSC_SUPP_ITEM from PSTPARAM "
            sqlStr &= " where ST_CODE = ? and PSTPARAM.PSC_MHCODE = ?"
            ' This store comes from the session, not from stcode, so the flags belong to the
            ' session's store counter.
            oledbcmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("StoreCounter")), ""))
            oledbcmd.Parameters.AddWithValue("?", hoCode)
            oledbcmd.CommandText = sqlStr
            Using dr As Data.OleDb.OleDbDataReader = oledbcmd.ExecuteReader()
                dtPstParam.Load(dr)
            End Using

            ' The same command runs the second query, so the PSTPARAM values must be cleared
            ' first.
            oledbcmd.Parameters.Clear()
            sqlStr = " select * from(  SELECT MEDDESC.ITC_DESC, "
            sqlStr &= "         MEDDESC.IT_CODE, "
            sqlStr &= "         MEDDESC.ITC_ALIAS, "
            sqlStr &= "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            sqlStr &= "         MEDDESC.TX_CODE, "
            sqlStr &= "         MEDDESC.ITN_STRIP, "
            sqlStr &= "         MEDDESC.ITN_PACK,(NVL(MEDDESC.ITN_STRIP,0) * NVL(MEDDESC.ITN_PACK,0)) BoxQty, "
            sqlStr &= "         MEDDESC.ITC_SALTAX, "
            sqlStr &= "         MEDDESC.ITN_MRPACK, "
            sqlStr &= "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            sqlStr &= "         TAX.TXC_DESC, "
            sqlStr &= "         TAX.TXC_FREEQTYTAX, "
            sqlStr &= "         TAX.TXN_MRPPER, "
            sqlStr &= "         TAX.TXN_PURPER, "
            sqlStr &= "         TAX.TXN_SALPER, "
            sqlStr &= "         MEDCATEGORY.MCC_STOCKABLE, "
            sqlStr &= "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            sqlStr &= "         MEDDESC.ITC_MRPTYPE, "
            sqlStr &= "         MEDDESC.ITC_PURTYPE, "
            sqlStr &= "         MEDDESC.ITC_FRETYPE, "
            sqlStr &= "         MEDCATEGORY.MCC_ALIAS,NVL(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER, "
            ' ITN_QOH is the item's stock in this store for the HoCode. It has no NVL, so an item
            ' with no stock row shows null here, while Loc_stock and store_stk show 0.
            sqlStr &= "(SELECT SUM(PSTMEDSTOCK.ITN_QTY) "
            sqlStr &= "FROM PSTMEDSTOCK "
            sqlStr &= "WHERE PSTMEDSTOCK.it_code=MEDDESC.it_code "
            sqlStr &= "AND PSTMEDSTOCK.psc_mhcode= ?"
            ' The select-list markers come before every WHERE marker, so their values must be
            ' added first.
            oledbcmd.Parameters.AddWithValue("?", hoCode)
            sqlStr &= "         AND PSTMEDSTOCK.st_code(+) = ? "
            oledbcmd.Parameters.AddWithValue("?", stcode.Trim)
            ' sFilter is appended as SQL text inside three subqueries and the outer WHERE. It must
            ' read correctly in all four places and must not contain a "?", because no value is
            ' added for one.
            If sFilter.Length > 0 Then
                sqlStr &= " AND " & sFilter.Trim
            End If
            sqlStr &= ")ITN_QOH,"
            ' For breakable items, stock is shown as whole.loose text. For example, a break
            ' quantity of 10 with 3 whole units and 4 loose gives 34 pieces, FLOOR(34/10)=3 and
            ' mod 4, so "3.4" means 3 and 4 loose, not three point four.
            sqlStr &= "NVL((SELECT "
            sqlStr &= "  CASE "
            sqlStr &= "    WHEN MAX(MEDDESC.ITC_BREAKABLE)      ='Y' "
            sqlStr &= "    AND SUM(NVL(MEDDESC.ITN_BREAKQTY,0)) > 0 "
            sqlStr &= "    THEN FLOOR(((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)))/ MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) "
            sqlStr &= "      || '.' "
            sqlStr &= "      || mod((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)), MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) "
            ' Non-breakable items show the plain summed quantity. With no stock rows, the CASE
            ' falls to this branch and yields null, which the NVL turns into 0.
            sqlStr &= "    ELSE TO_CHAR(SUM(PHAMEDSTOCK.ITN_QTY)) "
            sqlStr &= "  END Qty "
            sqlStr &= "FROM PHAMEDSTOCK "
            sqlStr &= "WHERE PHAMEDSTOCK.it_code =MEDDESC.it_code "
            sqlStr &= "AND PHAMEDSTOCK.phc_mhcode= ?"
            oledbcmd.Parameters.AddWithValue("?", hoCode)
            If sFilter.Length > 0 Then
                sqlStr &= " AND " & sFilter.Trim
            End If
            sqlStr &= "),0)Loc_stock, "
            ' store_stk has no store condition, so it sums the item's stock across every store
            ' under the HoCode.
            sqlStr &= "NVL((SELECT SUM(PSTMEDSTOCK.ITN_QTY) "
            sqlStr &= "FROM PSTMEDSTOCK "
            sqlStr &= "WHERE PSTMEDSTOCK.it_code=MEDDESC.it_code "
            sqlStr &= "AND PSTMEDSTOCK.psc_mhcode= ?"
            oledbcmd.Parameters.AddWithValue("?", hoCode)
            If sFilter.Length > 0 Then
                sqlStr &= " AND " & sFilter.Trim
            End If
            sqlStr &= "),0)store_stk,"
            sqlStr &= "         MEDDESC.MC_CODE, "
            sqlStr &= "         UOM.UNC_ALIAS,  UOM.UNC_DESC,"
            sqlStr &= "                  MEDDESC.UN_CODE, "
            sqlStr &= "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            sqlStr &= "         ITC_LPTAX, "
            sqlStr &= "         MEDDESC.MF_CODE, "
            sqlStr &= "        initcap( MEDMANUF.MFC_DESC) MFC_DESC ,   initcap( MEDMANUF.MFC_ALIAS) MFC_ALIAS ,MEDDESC.ITC_STRENGTH,nvl(ITN_MARGIN,0) ITN_MARGIN,nvl(MEDCATEGORY.MCN_CESSPER,0) MCN_CESSPER  "
            sqlStr &= "    FROM MEDDESC, "
            sqlStr &= "         TAX, "
            sqlStr &= "         MEDCATEGORY, "
            sqlStr &= "         UOM, "
            sqlStr &= "         medmanuf "
            sqlStr &= "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            ' This marker comes after the three select-list markers and before the medstore
            ' marker, which matches the order the values are added.
            If Len(Trim(medtype)) > 0 Then
                sqlStr &= "   and meddesc.mt_code= ?"
                oledbcmd.Parameters.AddWithValue("?", medtype.Trim)
            End If
            sqlStr &= "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            sqlStr &= "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            sqlStr &= "         AND  (MEDDESC.ITC_STATUS = 'Y')  "
            ' The (+) keeps items that have no manufacturer row, and their MFC_DESC is null.
            sqlStr &= "         and MEDDESC.MF_CODE=MEDMANUF.MF_CODE(+) "
            ' The item must be linked to this store in medstore, which is bound to stcode rather
            ' than the session store.
            sqlStr &= "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            sqlStr &= "                                   FROM medstore "
            sqlStr &= "                                  WHERE medstore.st_code = ?)  "
            oledbcmd.Parameters.AddWithValue("?", stcode.Trim)

            'Item with same Manufacturer
            If dtPstParam.Rows.Count > 0 AndAlso dtPstParam.Rows(0).Item("PSC_SUPP_ITEM") = "Y" AndAlso Len(Trim(SuCode)) > 0 Then
                ' With flag "Y", items are limited to manufacturers linked to the supplier in
                ' SUPDETL. A blank SuCode or any other flag value adds no supplier condition.
                sqlStr &= " and MEDDESC.MF_CODE IN (SELECT MF_CODE FROM SUPDETL WHERE SU_CODE = ?) "
                oledbcmd.Parameters.AddWithValue("?", Trim(SuCode))
                'Item with same Supplier
            ElseIf dtPstParam.Rows.Count > 0 AndAlso dtPstParam.Rows(0).Item("PSC_SUPP_ITEM") = "S" AndAlso Len(Trim(SuCode)) > 0 Then
                ' With flag "S", items are limited to those linked to the supplier in
                ' ITEMSUPPLIER.
                sqlStr &= " and MEDDESC.IT_CODE IN (SELECT IT_CODE FROM ITEMSUPPLIER WHERE SU_CODE = ?) "
                oledbcmd.Parameters.AddWithValue("?", Trim(SuCode))
            End If

            ' Without a PSTPARAM row, or with PSC_GRNNONSTOCKABLE 'N', only stockable categories
            ' are listed. 'Y' also admits non-stockable items.
            If dtPstParam.Rows.Count = 0 OrElse dtPstParam.Rows(0).Item("PSC_GRNNONSTOCKABLE") = "N" Then
                sqlStr &= " AND (MEDCATEGORY.MCC_STOCKABLE = 'Y') "
            End If
            ' Unlike the other options, pucslno is not trimmed, so a whitespace-only value still
            ' adds this filter.
            If Len(pucslno) > 0 Then
                sqlStr &= " AND (MEDDESC.IT_CODE  in (select IT_CODE from purdetl where puc_slno= ?)) "
                oledbcmd.Parameters.AddWithValue("?", pucslno)
            End If
            If sFilter.Length > 0 Then
                sqlStr &= " AND " & sFilter.Trim
            End If
            sqlStr &= ")"

            If sWord.Trim <> "" Then
                ' Rows are sorted by where sWord first appears in the upper-cased description,
                ' then alphabetically. For 'PARA', 'PARACET' (position 1) comes before 'XPARA'
                ' (position 2), and a description without the word gets 0.
                sqlStr &= "      Order By instr(upper(ITC_DESC), ?),Itc_Desc Asc"
                oledbcmd.Parameters.AddWithValue("?", sWord.ToUpper)
            Else
                sqlStr &= "      Order By ITC_DESC Asc"
            End If
            ' Wrapping the query after sorting makes ROWNUM keep the first 50 rows in that sort
            ' order.
            sqlStr = "SELECT * FROM (" & sqlStr & ") WHERE ROWNUM <= 50"

            oledbcmd.CommandText = sqlStr
            Using dr As Data.OleDb.OleDbDataReader = oledbcmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcmd.Dispose()
            oledbcon.Dispose()
        End Try
    End Function
#End Region

#Region "ML_755  New Requisition"

    ''' <summary>
    ''' Returns at most one row holding the rate, discount, free quantity and quantity of the newest
    ''' quotation line for ITCODE. It uses only quotations whose master matches SUCODE and the
    ''' session's StoreCounter.
    ''' </summary>
    Public Function GetItemsFromQutation(Optional ByVal SUCODE As String = "", Optional ITCODE As String = "") As Data.DataTable
        Dim oledbcmd As New Data.OleDb.OleDbCommand
        Dim oledbcon As New Data.OleDb.OleDbConnection
        Dim objAppSetting As New AppSettings
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            Dim stcode As String
            oledbcon.ConnectionString = objAppSetting.GetConnectionString()
            oledbcon.Open()
            oledbcmd.Connection = oledbcon
            ' The store comes from the session, and a missing value is bound as "".
            stcode = System.Web.HttpContext.Current.Session("StoreCounter")
            sqlStr += " SELECT QUN_RATE, QUN_DISPER, QUN_DISAMT, QUN_FREEQTY, QUN_QTY, QUC_FRETYPE "
            sqlStr += " FROM ( "
            sqlStr += "     SELECT * "
            sqlStr += "     FROM QUOTATIONDETL "
            sqlStr += "     WHERE QUC_SLNO IN ( "
            sqlStr += "         SELECT QUC_SLNO "
            sqlStr += "         FROM ( "
            sqlStr += "             SELECT QUC_SLNO "
            sqlStr += "             FROM QUOTATIONMAST "
            sqlStr += "             WHERE SU_CODE = ? AND QUC_STCODE = ? "
            ' The supplier and store values fill the two markers in the inner QUOTATIONMAST
            ' filter, and the item value follows for the later marker.
            oledbcmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(SUCODE), "", SUCODE))
            oledbcmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(stcode), "", stcode))
            sqlStr += "             ORDER BY QUD_DATE DESC "
            sqlStr += "         ) "
            sqlStr += "     ) "
            sqlStr += "     AND IT_CODE = ? "
            oledbcmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(ITCODE), "", ITCODE))
            sqlStr += "     ORDER BY QUD_DATE DESC "
            sqlStr += " ) "
            ' After the descending date sort, ROWNUM = 1 keeps only the latest quotation line.
            sqlStr += " WHERE ROWNUM = 1 "
            oledbcmd.CommandText = sqlStr

            Using dr As Data.OleDb.OleDbDataReader = oledbcmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcmd.Dispose()
            oledbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get all the quotations for an item
    ''' </summary>
    ''' <param name="SUCODE">Should be null since one item may have multiple suppliers</param>
    ''' <param name="ITCODE">Item Code</param>
    Public Function GetQutationListForItem(Optional ByVal SUCODE As String = "", Optional ITCODE As String = "") As Data.DataTable
        ' Returns every QUOTATIONDETL row for ITCODE, newest QUD_DATE first, with no supplier or
        ' store condition in the query.
        Dim oledbcmd As New Data.OleDb.OleDbCommand
        Dim oledbcon As New Data.OleDb.OleDbConnection
        Dim objAppSetting As New AppSettings
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            Dim stcode As String
            oledbcon.ConnectionString = objAppSetting.GetConnectionString()
            oledbcon.Open()
            oledbcmd.Connection = oledbcon
            stcode = System.Web.HttpContext.Current.Session("StoreCounter")

            sqlStr += " SELECT *  FROM  QUOTATIONDETL  WHERE  IT_CODE = ? ORDER BY QUD_DATE DESC "
            oledbcmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(ITCODE), "", ITCODE))

            oledbcmd.CommandText = sqlStr

            Using dr As Data.OleDb.OleDbDataReader = oledbcmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcmd.Dispose()
            oledbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get all the Generic items for an item
    ''' </summary>
    ''' <param name="itcode">Item Code</param>
    ''' <returns>datatable</returns>
    Public Function GetGenericInformationFromItem(itcode As String) As Data.DataTable
        ' Looks up the item's generic combination by joining MEDDESC to MEDGENCOMB on CM_CODE. An
        ' item without a CM_CODE, or an unknown item, gives an empty table.
        Dim oledbcmd As New Data.OleDb.OleDbCommand
        Dim oledbcon As New Data.OleDb.OleDbConnection
        Dim objAppSetting As New AppSettings
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            oledbcon.ConnectionString = objAppSetting.GetConnectionString()
            oledbcon.Open()
            oledbcmd.Connection = oledbcon

            sqlStr = " select MEDGENCOMB.CM_CODE,MEDGENCOMB.CMC_DESC,MEDGENCOMB.CMC_ALIAS from meddesc,MEDGENCOMB where meddesc.CM_CODE= MEDGENCOMB.CM_CODE "
            sqlStr &= " and  meddesc.it_code= ?"
            oledbcmd.Parameters.AddWithValue("?", If(itcode, ""))
            oledbcmd.CommandText = sqlStr

            Using dr As Data.OleDb.OleDbDataReader = oledbcmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcmd.Dispose()
            oledbcon.Dispose()

        End Try

    End Function


#End Region

#Region "ML-755 Requisition Cancelation"

    ''' <summary>
    ''' Sums the quantity already supplied across all lines of one store requisition. 0 means
    ''' nothing has been supplied yet, and 0 is also returned on error.
    ''' </summary>
    Public Function CheckForCancelRequisitionStatus(_storeReqDto As StoreNewRequisitionDto) As Integer
        Dim objAppSetting As New AppSettings
        Dim oledbCmdGender As New OleDbCommand
        Dim oledbConGender As New OleDbConnection
        Dim strSQL As String = ""
        Dim dtGender As New DataTable
        Dim dtBlock As New DataTable
        Dim dtGen As New DataTable


        Try
            oledbConGender.ConnectionString = objAppSetting.GetConnectionString()
            oledbConGender.Open()
            oledbCmdGender.Connection = oledbConGender

            strSQL = ""
            strSQL &= " SELECT nvl(sum(strmeddetl.SRN_SUPQTY),0) "
            strSQL &= " FROM "
            strSQL &= "    strmeddetl,"
            strSQL &= "    strmedmast"
            strSQL &= " WHERE"
            strSQL &= "    strmeddetl.src_slno = strmedmast.src_slno"
            strSQL &= "    AND   strmedmast.src_slno = ? "
            ' Appending "" turns a Nothing serial number into an empty string before binding.
            oledbCmdGender.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno & "")
            oledbCmdGender.CommandText = strSQL
            Dim myReader As Object
            myReader = oledbCmdGender.ExecuteScalar
            ' NVL keeps the scalar from being DBNull. CInt rounds a fractional sum to the nearest
            ' whole number with ties to even, so 2.5 gives 2 and 3.5 gives 4. A sum beyond the
            ' Integer range throws and ends in the Catch, which returns 0.
            Dim count As Integer = CInt(myReader)
            Return count
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oledbCmdGender.Dispose()
            oledbConGender.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the reminder level, reorder quantity and quantity on hand for an item at an outlet,
    ''' plus its pending quantity from vw_itempendingmarkqty. This is an inner join, so if the view
    ''' lacks the pair, no row comes back even when PHAMEDDETL has one.
    ''' </summary>
    Public Function GetReorderLevel(itemCode As String, storeCode As String) As Data.DataTable
        Dim objAppSetting As New AppSettings
        Dim oledbCmdGender As New OleDbCommand
        Dim oledbConGender As New OleDbConnection
        Dim strSQL As String = ""
        Dim dtGender As New DataTable

        Try
            oledbConGender.ConnectionString = objAppSetting.GetConnectionString()
            oledbConGender.Open()
            oledbCmdGender.Connection = oledbConGender

            strSQL = "SELECT"
            strSQL &= " PHAMEDDETL.ITN_REMINLVL,PHAMEDDETL.ITN_REORDERQTY, PHAMEDDETL.ITN_QOH,NVL(QTY,0) PEND_QTY "
            strSQL &= " FROM PHAMEDDETL,vw_itempendingmarkqty "
            strSQL &= " WHERE  PHAMEDDETL.OU_CODE = ?"
            ' Both codes are trimmed before binding. A Nothing code throws at Trim, and the method
            ' then returns Nothing.
            oledbCmdGender.Parameters.AddWithValue("?", storeCode.Trim.ToString)
            strSQL &= " AND PHAMEDDETL.IT_CODE = ?"
            oledbCmdGender.Parameters.AddWithValue("?", itemCode.Trim.ToString)
            strSQL &= " AND PHAMEDDETL.OU_CODE = vw_itempendingmarkqty.ou_code "
            strSQL &= " AND PHAMEDDETL.IT_CODE =vw_itempendingmarkqty.it_code "
            oledbCmdGender.CommandText = strSQL
            Using dr As Data.OleDb.OleDbDataReader = oledbCmdGender.ExecuteReader()
                dtGender.Load(dr)
            End Using
            Return dtGender

        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmdGender.Dispose()
            oledbConGender.Dispose()
        End Try

    End Function

End Class
