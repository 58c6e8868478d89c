' Data-access routines for a pharmacy store's purchasing. They build draft purchase-order lines
' from items below a reorder level, count a supplier's open purchase orders, round unit quantities
' up to whole packs, net received quantities against returns, list alternative medicines that
' share a compound code, and read purchase-order approval limits and approval history. Each
' database method opens its own connection from AppSettings, fills a DataTable (or reads a
' scalar), logs any exception through SaveTextToFile and disposes the command and connection in
' Finally. No state is shared between calls. Every method except GetPOApprovalDetails uses OleDb
' with positional ? placeholders; GetPOApprovalDetails uses OracleClient with a named bind.
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbConnection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OracleClient


Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Returns one row per active, unblocked item of store StCode under MhCode that is linked to
    ''' supplier sucode, shaped as a blank purchase-order line with zero amounts and default flags.
    ''' On failure it returns the exception message string instead of a table, which is why the
    ''' return type is Object.
    ''' </summary>
    Public Function GetReorderLevelItemForPO(ByVal ReorderLevel As String, ByVal MhCode As String, ByVal StCode As String, ByVal sucode As String, Optional ByVal validityDays As Integer = 0) As Object
        Dim objCommand As New OleDbCommand()
        Dim objConnection As New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim DT As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Dim sqlstr As String = ""

            ' SL, itemorder and slno use the same ROW_NUMBER ordering on the case-normalised
            ' description, so all three carry identical values 1..n.
            sqlstr += " SELECT"
            sqlstr += "   ROW_NUMBER() OVER(    ORDER BY"
            sqlstr += "          initcap(itc_desc) ASC"
            sqlstr += "  ) SL,"


            sqlstr += "          '' dbserialno,"
            sqlstr += "          'N' itemcancel,"
            sqlstr += "  ROW_NUMBER() OVER("
            sqlstr += "      ORDER BY"
            sqlstr += "          initcap(itc_desc) ASC"
            sqlstr += "  ) itemorder,"
            sqlstr += "  ROW_NUMBER() OVER("
            sqlstr += "      ORDER BY"
            sqlstr += "          initcap(itc_desc) ASC"
            sqlstr += "  ) slno,"
            sqlstr += "  meddesc.it_code ,"
            sqlstr += "  meddesc.itc_alias ,"
            sqlstr += "  medcategory.mc_code ,"
            sqlstr += "  medcategory.mcc_desc ,"
            sqlstr += "  medcategory.MCC_ALIAS ,"
            sqlstr += "  meddesc.itc_desc,"


            ' OleDb binds by position, not by name. Each ? takes the next parameter added, so
            ' every AddWithValue must follow its placeholder in text order. A null ReorderLevel is
            ' sent as an empty string, which matches no DECODE branch and yields ''.
            sqlstr += "  DECODE(?,'MIN','Minimum','MED','Medium','MAX','Maximum','') reorderlevel,"
            objCommand.Parameters.AddWithValue("@ReorderLevel1", If(ReorderLevel, ""))

            sqlstr += "  nvl(pstmeddetl.itn_reorderqty,0) reolevel,"
            ' reoqty, qty and unitqty all pick the level quantity that matches ReorderLevel. For
            ' example, 'MED' with itn_remedlvl 40 gives 40, and an unrecognised level gives 0.
            sqlstr += "  DECODE(?,'MIN',nvl(pstmeddetl.itn_reminlvl,0),'MED',nvl(pstmeddetl.itn_remedlvl,0),'MAX',nvl(pstmeddetl.itn_remaxlvl,0),0) reoqty,"
            objCommand.Parameters.AddWithValue("@ReorderLevel2", If(ReorderLevel, ""))
            sqlstr += "  DECODE(?,'MIN',nvl(pstmeddetl.itn_reminlvl,0),'MED',nvl(pstmeddetl.itn_remedlvl,0),'MAX',nvl(pstmeddetl.itn_remaxlvl,0),0) qty,"
            objCommand.Parameters.AddWithValue("@ReorderLevel3", If(ReorderLevel, ""))
            sqlstr += "  uom.unc_alias,uom.UN_CODE ,"
            sqlstr += "  DECODE(?,'MIN','Minimum Reorder Level','MED','Medium Reorder Level','MAX','Maximum Reorder Level','') remarks1,"
            objCommand.Parameters.AddWithValue("@ReorderLevel4", If(ReorderLevel, ""))
            sqlstr += "          '' remarks,"
            sqlstr += "  nvl(meddesc.itc_assestitem,'N') asset,"
            sqlstr += "  nvl(pstmeddetl.itn_qoh,0) oqoh,"
            sqlstr += "  nvl(pstmeddetl.itn_qoh,0) ITN_QOH,"
            ' A strip or pack count that is null or zero is treated as 1, so box = pack × strip is
            ' never zero. For example, pack 10 and strip 0 give 10 × 1 = 10.
            sqlstr += "  DECODE(nvl(meddesc.itn_strip,1),0,1,nvl(meddesc.itn_strip,1) ) itn_strip,"
            sqlstr += "  ( DECODE(nvl(meddesc.itn_pack,1),0,1,nvl(meddesc.itn_pack,1) ) ) * ( DECODE(nvl(meddesc.itn_strip,1),0,1,nvl(meddesc.itn_strip,1) ) ) box,"
            sqlstr += "          'N' unit,"
            sqlstr += "  DECODE(?,'MIN',nvl(pstmeddetl.itn_reminlvl,0),'MED',nvl(pstmeddetl.itn_remedlvl,0),'MAX',nvl(pstmeddetl.itn_remaxlvl,0),0) unitqty "
            objCommand.Parameters.AddWithValue("@ReorderLevel5", If(ReorderLevel, ""))
            sqlstr += "  ,MEDMANUF.MFC_DESC,'' PDN_SPECIFICATION, "
            sqlstr += " meddesc.ITC_PURTYPE,decode(nvl(meddesc.ITC_PURTYPE,'N'),'N','No','P','Pack','B','Box') qtyType, "
            sqlstr += " meddesc.ITC_FRETYPE,decode(nvl(meddesc.ITC_FRETYPE,'N'),'N','No','P','Pack','B','Box') FreeType, 0 pdn_free,meddesc.ITN_LPRATE pdn_rate,0 pdn_disper,0 pdn_disamt,tax.TXC_DESC,tax.TX_CODE,tax.TXC_FREEQTYTAX,nvl(tax.txn_mrpper,0) txn_mrpper,nvl(tax.txn_purper,0) txn_purper "
            ' validityDays is written into the SQL text rather than bound, so t_dlydate is today
            ' plus that many days in DD/MM/YYYY form. The default of 0 gives today's date.
            sqlstr += " ,0 taxAmount,0 CGSTamount,0 CGSTper,meddesc.ITN_CGSTPER CGSTratio,0 SGSTamount,0 SGSTamount,0 SGSTper,meddesc.ITN_SGSTPER SGSTratio,0 pdn_value,0 PON_OTHRAMT,meddesc.ITN_ORIGINALMRP pdn_originalmrp,0 pdn_exvalue,to_char(sysdate+" & validityDays & ",'DD/MM/YYYY') t_dlydate,0 CeszAmount, '' POC_REMARK , 0 Saved,0 Removed "

            ' pdn_qty uses the item's fixed reorder quantity when one is set. Otherwise it is the
            ' chosen level minus the quantity on hand; for example, MIN level 50 with 12 on hand
            ' gives 38. Any other ReorderLevel adds no pdn_qty column.
            If ReorderLevel = "MIN" Then
                sqlstr += "  ,decode(nvl(pstmeddetl.ITN_REORDERQTY,0),0,(pstmeddetl.itn_reminlvl - pstmeddetl.itn_qoh),nvl(pstmeddetl.ITN_REORDERQTY,0)) pdn_qty "
            ElseIf ReorderLevel = "MED" Then
                sqlstr += " ,decode(nvl(pstmeddetl.ITN_REORDERQTY,0),0,(pstmeddetl.ITN_REMEDLVL - pstmeddetl.itn_qoh),nvl(pstmeddetl.ITN_REORDERQTY,0)) pdn_qty  "
            ElseIf ReorderLevel = "MAX" Then
                sqlstr += " ,decode(nvl(pstmeddetl.ITN_REORDERQTY,0),0,(pstmeddetl.ITN_REMAXLVL - pstmeddetl.itn_qoh),nvl(pstmeddetl.ITN_REORDERQTY,0)) pdn_qty  "
            End If

            sqlstr += ",'' QU_NO,nvl(medcategory.MCN_CESSPER,0) MCN_CESSPER,Meddesc.Itn_Margin,Meddesc.Itn_Mrp "
            sqlstr += "  FROM "
            sqlstr += "  pstmeddetl,"
            sqlstr += "  meddesc,"
            sqlstr += "  tax,"
            sqlstr += "  medcategory,"
            sqlstr += "  medstore,"
            sqlstr += "  uom, "
            sqlstr += "  ITEMSUPPLIER,MEDMANUF "
            sqlstr += " WHERE  "
            ' The five level parameters above are added unconditionally, so StCode, MhCode and
            ' SuCode are always the 6th, 7th and 8th bound values.
            sqlstr += "   pstmeddetl.st_code = ?"
            objCommand.Parameters.AddWithValue("@StCode", If(StCode, ""))

            sqlstr += "  AND   pstmeddetl.psc_mhcode = ?"
            objCommand.Parameters.AddWithValue("@MhCode", If(MhCode, ""))
            sqlstr += "  and   tax.tx_code = meddesc.tx_code"
            sqlstr += "  AND   medcategory.mc_code = meddesc.mc_code"
            sqlstr += "  AND   uom.un_code = meddesc.un_code"

            sqlstr += "  AND   nvl(meddesc.itc_status,'N') = 'Y'"
            sqlstr += "  AND   nvl(meddesc.itc_block,'N') = 'N'"
            sqlstr += "  AND   meddesc.it_code = medstore.it_code"
            sqlstr += "  AND   pstmeddetl.it_code = medstore.it_code"
            sqlstr += "  AND   pstmeddetl.st_code = medstore.st_code"
            sqlstr += "  AND meddesc.it_code=ITEMSUPPLIER.IT_CODE "
            sqlstr += "  AND ITEMSUPPLIER.SU_CODE=?"
            objCommand.Parameters.AddWithValue("@SuCode", If(sucode, ""))
            sqlstr += "  and meddesc.MF_CODE=MEDMANUF.MF_CODE "
            ' This stock filter mirrors the pdn_qty branch, so only items strictly below the
            ' chosen level are listed. nvl turns a missing level into 0, which excludes the item
            ' unless its quantity on hand is negative. With an unrecognised ReorderLevel no filter
            ' is added and every linked item is returned.
            If ReorderLevel = "MIN" Then
                sqlstr += "  AND  pstmeddetl.itn_qoh < nvl(pstmeddetl.itn_reminlvl,0) "
            ElseIf ReorderLevel = "MED" Then
                sqlstr += " AND  itn_qoh < nvl(pstmeddetl.ITN_REMEDLVL,0) "
            ElseIf ReorderLevel = "MAX" Then
                sqlstr += " AND  itn_qoh < nvl(pstmeddetl.ITN_REMAXLVL,0) "
            End If
            objCommand.CommandText = sqlstr
            ' Load reads the whole result into the table; Using closes the reader before the
            ' connection is disposed in Finally.
            Using MyDataReader As OleDbDataReader = objCommand.ExecuteReader()
                DT.Load(MyDataReader)
            End Using


            Return DT
        Catch ex As Exception
            ' The method and type names in the log text come from reflection, and the request path
            ' is read from HttpContext.Current.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The message text is returned in place of the DataTable.
            Return ex.Message
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs two queries on one connection. The first reads the store's purchase-order validity
    ''' window in days. The second counts open, uncancelled purchase orders of type 'S' for this
    ''' supplier, store and MhCode that are dated inside that window.
    ''' </summary>
    Public Function checkPendingPoBasedOnReorderLevel(ByVal stcode As String, ByVal sucode As String, ByVal mhcode As String) As Integer
        Dim objCommand As New OleDbCommand()
        Dim objConnection As New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Dim sqlstr As String = " select nvl(PSN_POVALIDITYDAYS,0) PSN_POVALIDITYDAYS from pstparam where st_code=?"
            objCommand.Parameters.AddWithValue("@StCode", If(stcode, ""))
            objCommand.CommandText = sqlstr
            ' ExecuteScalar returns Object and is converted implicitly. With no pstparam row it
            ' returns Nothing, which converts to 0 days.
            Dim poValidDays As Integer = objCommand.ExecuteScalar
            Dim pendingPO As Integer

            ' The parameters must be cleared because the second statement binds positionally.
            ' Otherwise the old StCode value would fill its first placeholder.
            objCommand.Parameters.Clear()
            sqlstr = "select  nvl(count(POC_SLNO),0) from pordmast "
            sqlstr += " where pordmast.su_code=?"
            objCommand.Parameters.AddWithValue("@SuCode", If(sucode, ""))
            sqlstr += "  and pordmast.st_code=?"
            objCommand.Parameters.AddWithValue("@StCode", If(stcode, ""))
            sqlstr += "  and pordmast.poc_type='S'"
            sqlstr += "  and nvl(POC_CLOSE,'N')='N' and nvl(POC_Cancel,'N')='N' "
            ' The window is measured back from the current time. For example, 30 counts orders
            ' whose pod_date falls within the last 30 days.
            sqlstr += "  and pod_date between sysdate-" & poValidDays & " and sysdate "
            sqlstr += "  and POC_MHCODE=?"
            objCommand.Parameters.AddWithValue("@MhCode", If(mhcode, ""))
            objCommand.CommandText = sqlstr
            pendingPO = objCommand.ExecuteScalar

            Return pendingPO
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing converts to 0 for an Integer return, so a failure yields the same value as
            ' having no pending orders.
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Converts a unit quantity into whole packs, rounding any part pack up. For example, pack 10
    ''' and quantity 25 give remainder 5, (25 − 5) / 10 = 2, plus 1 = 3. A zero or negative quantity
    ''' returns 0, and qtyinpack 0 makes Mod throw DivideByZeroException. With no As clause, the
    ''' result is returned as Object.
    ''' </summary>
    Public Function RoundToNearestPackQty(ByVal qtyinpack As Integer, ByVal qtyToBeRounded As Integer)
        Dim roundedValue As Integer = 0
        If qtyToBeRounded > 0 Then
            Dim remainder As Integer = qtyToBeRounded Mod qtyinpack
            ' `/` is floating-point division, but the remainder has already been removed, so the
            ' quotient is a whole number before it is stored as an Integer.
            roundedValue = (qtyToBeRounded - remainder) / qtyinpack

            If remainder > 0 And remainder < qtyinpack Then
                roundedValue = roundedValue + 1
            End If
        End If
        Return roundedValue

    End Function

    ''' <summary>
    ''' Returns a single row with Qty and Free in base units for one item line of a purchase
    ''' document (doctype 'P') or goods-received note ('G'). Non-cancelled purchase returns recorded
    ''' against the same document and line are subtracted.
    ''' </summary>
    Public Function GetGRNQtyAndFreeQty(ByVal itcode As String, ByVal docno As String, ByVal doctype As String, ByVal itcslno As String) As Data.DataTable
        Dim objCommand As New OleDbCommand()
        Dim objConnection As New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Dim sqlstr As String = ""

            ' The outer query sums the inner union: the document's quantities count as positive
            ' and the return totals as negative. For example, 3 boxes of 10 strips × 10 units
            ' gives 300; with 50 returned the result is 250. nvl turns an empty result into 0.
            sqlstr += " select nvl(sum(PDN_QTY),0) Qty,nvl(sum(PDN_FREE),0) Free from("

            If doctype = "P" Then
                ' Quantities are converted to base units by purchase type: 'B' is qty × pack ×
                ' strip, 'P' is qty × strip, and 'N' is the quantity as stored. Any other code
                ' gives null, which SUM ignores.
                sqlstr += " SELECT decode(ITC_PURTYPE,'B',(nvl(PDN_QTY,0) * nvl(ITN_PACK,1) * nvl(ITN_STRIP,1) ),'P',(nvl(PDN_QTY,0) * nvl(ITN_STRIP,1)),'N',nvl(PDN_QTY,0)) PDN_QTY, "
                sqlstr += " decode(ITC_FRETYPE,'B',(nvl(PDN_FREE,0) * nvl(ITN_PACK,1) * nvl(ITN_STRIP,1) ),'P',(nvl(PDN_FREE,0) * NVL(ITN_STRIP,1) ),'N',NVL(PDN_FREE,0)) PDN_FREE "
                sqlstr += " FROM purdetl "
                sqlstr += " WHERE purdetl.IT_CODE=?"
                objCommand.Parameters.AddWithValue("@ItCode", If(itcode, ""))
                sqlstr += " AND purdetl.PUC_SLNO=?"
                objCommand.Parameters.AddWithValue("@DocNo", If(docno, ""))

                sqlstr += " AND purdetl.PDC_TYPE in ('D','P') "
                sqlstr += " AND purdetl.ITC_SLNO=?"
                objCommand.Parameters.AddWithValue("@ItcSlNo", If(itcslno, ""))
            ElseIf doctype = "G" Then
                sqlstr += " SELECT decode(ITC_PURTYPE,'B',(nvl(GRN_QTY,0) * nvl(ITN_PACK,1) * nvl(ITN_STRIP,1) ),'P',(nvl(GRN_QTY,0) * nvl(ITN_STRIP,1)),'N',nvl(GRN_QTY,0)) PDN_QTY, "
                sqlstr += " decode(ITC_FRETYPE,'B',(nvl(GRN_FREE,0) * nvl(ITN_PACK,1) * nvl(ITN_STRIP,1) ),'P',(nvl(GRN_FREE,0) * NVL(ITN_STRIP,1) ),'N',NVL(GRN_FREE,0)) PDN_FREE "
                sqlstr += " FROM grndetl "
                ' Placeholders come in a different order here (document, then item) than in the
                ' 'P' branch, so the parameters are added in that same order.
                sqlstr += " WHERE grndetl.GRC_SLNO  =? "
                objCommand.Parameters.AddWithValue("@DocNo", If(docno, ""))
                sqlstr += " AND grndetl.GRC_TYPE in ('D','P') "
                sqlstr += " AND grndetl.IT_CODE   =? "
                objCommand.Parameters.AddWithValue("@ItCode", If(itcode, ""))
                sqlstr += " AND grndetl.ITC_SLNO  =? "
                objCommand.Parameters.AddWithValue("@ItcSlNo", If(itcslno, ""))
            End If

            sqlstr += " union "
            sqlstr += " SELECT  "
            ' The returned quantities are multiplied by −1 so the outer SUM subtracts them from
            ' the document totals.
            sqlstr += "  (SUM(decode(ITC_PURTYPE,'B',(nvl(PRN_QTY,0) * nvl(ITN_PACK,1) * nvl(ITN_STRIP,1) ),'P',(nvl(PRN_QTY,0) * nvl(ITN_STRIP,1)),'N',nvl(PRN_QTY,0))) * -1) PRN_QTY, "
            sqlstr += "  (SUM(decode(ITC_PURTYPE,'B',(nvl(PRN_FREE,0) * nvl(ITN_PACK,1) * nvl(ITN_STRIP,1) ),'P',(nvl(PRN_FREE,0) * NVL(ITN_STRIP,1) ),'N',NVL(PRN_FREE,0))) * -1) PRN_FREE "
            sqlstr += " FROM puretdetl"
            sqlstr += " WHERE puretdetl.IT_CODE   =? "
            objCommand.Parameters.AddWithValue("@RetItCode", If(itcode, ""))
            sqlstr += " AND puretdetl.ITC_DOCNO =?"
            objCommand.Parameters.AddWithValue("@RetDocNo", If(docno, ""))
            sqlstr += " AND puretdetl.ITC_SLNO  =? "
            objCommand.Parameters.AddWithValue("@RetItcSlNo", If(itcslno, ""))
            sqlstr += " AND puretdetl.PRC_CANCEL='N' "
            ' Grouping by ITC_DOCNO folds every matching return row into one total. When there are
            ' no returns this branch yields no row, and only the document quantities are summed.
            sqlstr += " GROUP BY ITC_DOCNO "
            sqlstr += " ) "
            objCommand.CommandText = sqlstr
            Dim da As New DataTable

            Using MyDataReader As OleDbDataReader = objCommand.ExecuteReader()
                da.Load(MyDataReader)
            End Using

            Return da
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' First reads the compound code of itemCode. It then lists at most 50 active, stockable items
    ''' that share that code, are stocked in store stcode and have unexpired stock above zero,
    ''' sorted by description.
    ''' </summary>
    Function GetAlternateMedicineDetailsForIssue(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal itemCode As String = "") As DataTable
        Dim objCommand As New OleDbCommand()
        Dim objConnection As New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim dsIssue As New DataTable
        Dim sqlstr As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            sqlstr = "select CM_CODE from meddesc where it_code=?"
            objCommand.Parameters.AddWithValue("@ItemCode", If(itemCode, ""))

            objCommand.CommandText = sqlstr

            ' Convert.ToString turns a missing row (Nothing) or DBNull into an empty string, so
            ' the length test below covers both cases.
            Dim compoundCode = Convert.ToString(objCommand.ExecuteScalar)

            objCommand.Parameters.Clear()
            sqlstr = " Select * from ( SELECT MEDDESC.ITC_DESC, "
            sqlstr += "         MEDDESC.IT_CODE, "
            sqlstr += "         MEDDESC.ITC_ALIAS, "
            sqlstr += "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            sqlstr += "         MEDDESC.TX_CODE, "
            sqlstr += "         MEDDESC.ITN_STRIP, "
            sqlstr += "         MEDDESC.ITN_PACK,(NVL(MEDDESC.ITN_STRIP,0) * NVL(MEDDESC.ITN_PACK,0)) BoxQty, "
            sqlstr += "         MEDDESC.ITC_SALTAX, "
            sqlstr += "         MEDDESC.ITN_MRPACK, "
            sqlstr += "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            sqlstr += "         TAX.TXC_DESC, "
            sqlstr += "         TAX.TXN_PURPER, "
            sqlstr += "         TAX.TXN_SALPER, "
            sqlstr += "         MEDCATEGORY.MCC_STOCKABLE, "
            sqlstr += "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            sqlstr += "         MEDDESC.ITC_MRPTYPE, "
            sqlstr += "         MEDDESC.ITC_PURTYPE, "
            sqlstr += "         MEDDESC.ITC_FRETYPE, "
            sqlstr += "         MEDCATEGORY.MCC_ALIAS, "
            sqlstr += "         PSTMEDDETL.ITN_QOH, "
            sqlstr += "         MEDDESC.MC_CODE, "
            sqlstr += "         UOM.UNC_ALIAS,  UOM.UNC_DESC,"
            sqlstr += "                  MEDDESC.UN_CODE, "
            sqlstr += "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            sqlstr += "         ITC_LPTAX, "
            sqlstr += "         MEDDESC.MF_CODE, "
            sqlstr += "        MEDDESC.ITC_STRENGTH,nvl(ITN_MARGIN,0) ITN_MARGIN,ITC_MANUBARCODE, "
            sqlstr += "    (SELECT PSRACKMAST.RKC_DESC FROM PSRACKMAST WHERE PSTMEDDETL.RK_CODE = PSRACKMAST.RK_CODE ) RKC_DESC  "
            sqlstr += "    FROM MEDDESC, "
            sqlstr += "         PSTMEDDETL, "
            sqlstr += "         TAX, "
            sqlstr += "         MEDCATEGORY, "
            sqlstr += "         UOM, "
            sqlstr += "         medgencomb "
            sqlstr += "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            sqlstr += "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            sqlstr += "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            sqlstr += "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE) "
            sqlstr += "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            sqlstr += "         AND MEDDESC.CM_CODE = medgencomb.CM_CODE "

            ' If a compound code was found, the list is restricted to it. If the item was given
            ' but has no code, 1 = 0 returns an empty table. If no item was given, any item with a
            ' compound code in medgencomb can be listed.
            If Len(Trim(compoundCode)) > 0 Then
                sqlstr += " AND medgencomb.CM_CODE=? "
                objCommand.Parameters.AddWithValue("@CompoundCode", compoundCode)
            ElseIf Len(Trim(itemCode)) > 0 Then
                ' An item with no compound code has no alternatives.
                sqlstr += " AND 1 = 0 "
            End If


            ' The correlated sum counts only batches that expire after now. An item with no such
            ' batches sums to null, fails the > 0 test and is left out.
            sqlstr += "      AND (SELECT SUM(pstmedstock.itn_qty) "
            sqlstr += "      FROM pstmedstock "
            sqlstr += "     WHERE pstmedstock.it_code=pstmeddetl.it_code "
            sqlstr += "     AND pstmedstock.st_code  =pstmeddetl.st_code AND PSTMEDSTOCK.ITD_EXPDATE > (SYSDATE))>0 "

            sqlstr += "         AND PSTMEDDETL.st_code(+) = ? "
            ' stcode is trimmed directly rather than defaulted, so it must not be Nothing or Trim
            ' throws. The same store code is bound twice because each ? needs its own parameter.
            objCommand.Parameters.AddWithValue("@StCode", stcode.Trim)
            sqlstr += "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            sqlstr += "                                   FROM medstore "
            sqlstr += "                                  WHERE medstore.st_code = ?) "
            objCommand.Parameters.AddWithValue("@StoreStCode", stcode.Trim)
            ' sFilter is SQL text appended after AND, not a bound value, so it must be a complete
            ' condition with no placeholders. sFilter must not be Nothing, because .Length is read
            ' before anything checks it.
            If sFilter.Length > 0 Then
                sqlstr += " AND " & sFilter.Trim()
            End If
            ' ROWNUM is applied outside the ordered subquery, so the 50 rows kept are the first 50
            ' by description.
            sqlstr += " ORDER BY MEDDESC.ITC_DESC ASC ) where ROWNUM <= 50"
            objCommand.CommandText = sqlstr

            Using MyDataReader As OleDbDataReader = objCommand.ExecuteReader()
                dsIssue.Load(MyDataReader)
            End Using

            Return dsIssue
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For the head-office code held in session HOCODE, returns the user's approval limits, granted
    ''' either directly or through the user's group. There is one row per approval level and
    ''' PSC_FORALLPO value, giving the highest PSN_AMOUNTTO, largest first.
    ''' </summary>
    Public Function GetUserDetails(ByVal UserCode As String) As DataTable
        Dim objCommand As New OleDbCommand()
        Dim objConnection As New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim dsIssue As New DataTable
        Dim sqlstr As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection


            sqlstr = "SELECT NVL(MAX(PSN_AMOUNTTO),0) MAXLIMIT,PSN_APPLEVEL,PSC_FORALLPO FROM POAPPROVALSLAB,POAPPROVALUSERS  "
            sqlstr += "      WHERE POAPPROVALSLAB.PSN_SLNO = POAPPROVALUSERS.PSN_SLNO "
            sqlstr += "     AND (PSC_USCODE=?"
            objCommand.Parameters.AddWithValue("@UserCode", If(UserCode, ""))
            sqlstr += "     OR POAPPROVALUSERS.PSC_GRPKEY= (SELECT  GRP_KEY FROM USERS WHERE US_CODE=?))"
            ' The same user code is bound again because the group lookup has its own positional
            ' placeholder.
            objCommand.Parameters.AddWithValue("@GroupUserCode", If(UserCode, ""))
            sqlstr += " AND PSC_MHCODE=? GROUP BY PSN_APPLEVEL,PSC_FORALLPO ORDER BY NVL(MAX(PSN_AMOUNTTO),0) DESC"
            ' HOCODE is read from the current session; Convert.ToString gives an empty string when
            ' it is missing.
            objCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HOCODE")))

            objCommand.CommandText = sqlstr

            Using MyDataReader As OleDbDataReader = objCommand.ExecuteReader()
                dsIssue.Load(MyDataReader)
            End Using
            Return dsIssue
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the approval history of one purchase order: approver code and names, approval level,
    ''' designation and signature, ordered by level. The (+) outer joins keep approvers who have no
    ''' signature or designation, leaving those columns null. It uses OracleClient with a separate
    ''' connection string.
    ''' </summary>
    Public Function GetPOApprovalDetails(ByVal SerialNo As String) As DataTable
        Dim objCommand As New OracleCommand()
        Dim objConnection As New OracleConnection()
        Dim objAppSettings As New AppSettings
        Dim dsIssue As New DataTable
        Dim sqlstr As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc
            objConnection.Open()
            objCommand.Connection = objConnection

            sqlstr = "        SELECT POC_USCODE,USC_NAME,PON_APPLEVEL,DSG_NAME,SIG,USERS.USC_REALNAME "
            sqlstr += "  FROM PORDAPPROVALDETL,USERS,SIGNATURE,DESIGNATION WHERE PORDAPPROVALDETL.POC_USCODE=USERS.US_CODE"
            sqlstr += "   AND USERS.US_CODE =SIGNATURE.DO_CODE(+)"
            sqlstr += "  AND USERS.DS_CODE=DESIGNATION.DS_CODE(+)"
            ' Unlike the OleDb queries, this binds by name: :SerialNo matches the parameter added
            ' below under the name without the colon.
            sqlstr += "  AND POC_SLNO=:SerialNo"
            objCommand.Parameters.AddWithValue("SerialNo", If(SerialNo, ""))
            sqlstr += "  ORDER BY PON_APPLEVEL"

            objCommand.CommandText = sqlstr

            Using MyDataReader As OracleDataReader = objCommand.ExecuteReader()
                dsIssue.Load(MyDataReader)
            End Using
            Return dsIssue
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
