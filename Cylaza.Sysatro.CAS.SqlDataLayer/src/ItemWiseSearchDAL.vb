' Reads pharmacy item master, stock and purchase data from an Oracle database through OLE DB and
' hands each result back as a DataTable. Every function follows the same pattern: it builds the
' SQL text piece by piece, adds positional "?" parameters in the order their placeholders appear,
' opens a new connection from AppSettings, loads a reader into a fresh table, then closes and
' disposes. The two search functions cap results at 50 rows sorted by item description, except
' when ItemWiseSearch is called with sFrom "SA". The other functions look up one item's details,
' key dates, reorder levels or stock spread. On any failure a function logs through
' AppSettings.SaveTextToFile and returns Nothing instead of throwing.
Imports System.Data.OleDb

Public Class ItemWiseSearchDAL

    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Searches active, stockable items held by one store, where counter is the store code matched
    ''' against PSTMEDDETL, MEDSTORE and PRATEWISEITEMMARGIN. _filter is appended after the fixed
    ''' WHERE conditions and before ORDER BY, so a non-empty filter has to start with its own AND.
    ''' Passing sFrom "SA" adds the rack description column and its join, and removes the 50-row
    ''' cap.
    ''' </summary>
    Public Function ItemWiseSearch(Optional ByVal _filter As String = "", Optional ByVal counter As String = "",Optional ByVal sFrom As String="") As DataTable
        Dim Ch As New AppSettings()
        Dim doSearchReocrd As DataTable
        Dim oleConmedDescinquire As New OleDbConnection
        Dim oleCmdmedDescinquire As New OleDbCommand()
        Dim dtmedDescinquire As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = Ch.GetClinicalUser

            oleConmedDescinquire.ConnectionString = Ch.GetConnectionString()
            oleConmedDescinquire.Open()
            oleCmdmedDescinquire.Connection = oleConmedDescinquire


            ' Outside the "SA" path the query is wrapped in an outer select so that the rownum
            ' limit added at the end applies after ORDER BY. Oracle numbers rows before sorting
            ' within one query block, so without the wrapper the 50 rows would be picked first and
            ' only then sorted.
            If sFrom<>"SA" Then
                strSql = "select * from ("

            End If
            strSql = strSql & "select meddesc.it_code,meddesc.itc_alias,initcap(meddesc.itc_desc)itc_desc,NVL(meddesc.ITN_BREAKQTY,0)ITN_BREAKQTY,initcap(medcategory.mcc_desc)mcc_desc, "
            strSql = strSql & " initcap(medgroup.mgc_desc)mgc_desc,initcap(medgencomb.cmc_desc)cmc_desc,medmanuf.mf_code, initcap(medmanuf.mfc_desc) mfc_desc,UOM.UNC_DESC, "
            strSql = strSql & "   medcategory.MC_CODE,ITN_QOH,itc_purtype,itn_lprate,ITN_ORIGINALMRP,UNC_ALIAS,UOM.UN_CODE,itc_fretype,MCC_ALIAS,"
            strSql = strSql & "   ITC_MARGINREQUIRED, ITN_MRP, medcategory.MCC_BATCHRQD MCC_BATCHRQD,NVL (itn_margin, 0) itn_margin,"

            ' RANGEMARGIN is the margin percentage of the store's price band that contains the
            ' item's last purchase rate, with the lower bound inclusive and the upper bound
            ' exclusive. For bands 0–100 and 100–500, a rate of 100 falls in the second band. NVL
            ' gives 0 when no band matches. If two bands overlap, the scalar subquery returns
            ' several rows and Oracle raises an error, which ends in the Catch below.
            strSql = strSql & " NVL((SELECT PRATEWISEITEMMARGIN.ITN_MARGINPERCENTAGE FROM PRATEWISEITEMMARGIN WHERE PRATEWISEITEMMARGIN.ST_CODE=? "
            ' OLE DB binds "?" by position, not by name, so each value is added right where its
            ' placeholder enters the text. This first value is trimmed and upper-cased; the two
            ' later ones pass counter unchanged, with Nothing turned into "".
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(counter).ToUpper)
            strSql = strSql & " AND PRATEWISEITEMMARGIN.ITN_PRATEFROM<=MEDDESC.ITN_LPRATE AND  PRATEWISEITEMMARGIN.ITN_PRATETO>MEDDESC.ITN_LPRATE),0) RANGEMARGIN,MEDDESC.ITC_MRPTYPE,MEDDESC.ITN_STRIP,     "
            strSql = strSql & " MEDDESC.ITN_PACK,MEDDESC.TX_CODE, NVL(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER "
            ' The "SA" additions at this point and in the two lines below must stay together: the
            ' rack description column needs PSRACKMAST in the FROM list and its join condition.
            If sFrom="SA" Then strSql = strSql & ",RKC_DESC "
            strSql = strSql & "  from meddesc, medcategory,medgroup,medgencomb,medmanuf,PSTMEDDETL,TAX,UOM "
            If sFrom="SA" Then strSql = strSql & ",PSRACKMAST "
            strSql = strSql & " where meddesc.mc_code = medcategory.mc_code   "
            ' The outer join keeps items whose PSTMEDDETL row has no rack, or no matching rack,
            ' and returns RKC_DESC as null for them.
            If sFrom="SA" Then strSql = strSql & " And Psrackmast.Rk_Code(+) = Pstmeddetl.Rk_Code "
            strSql = strSql & " and meddesc.mg_code = medgroup.mg_code and meddesc.cm_code = medgencomb.cm_code(+) and meddesc.mf_code = medmanuf.mf_code "


            strSql = strSql & " and ( MEDDESC.ITC_STATUS = 'Y' ) AND ( MEDCATEGORY.MCC_STOCKABLE = 'Y' )  and TAX.TX_CODE = MEDDESC.TX_CODE  "
            ' The store condition sits on the outer-joined side, so an item with no PSTMEDDETL row
            ' for this store still comes back with nulls there. The MEDSTORE subquery added next
            ' then limits results to items registered for the store.
            strSql = strSql & " and meddesc.un_code = uom.un_code(+) and MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+) and pstmeddetl.st_code (+)= ? "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", If(counter, ""))
            strSql = strSql & "  AND MEDDESC.it_code in ( select medstore.it_code from medstore where medstore.st_code = ?)   "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", If(counter, ""))


            ' The filter text is added as given after trimming; a blank or all-space filter adds
            ' nothing.
            If Len(Trim(_filter)) > 0 Then
                strSql = strSql & Trim(_filter)
            End If

            ' Sorts by the third select column, the initcapped item description, and the wrapper
            ' then cuts at 50 rows.
            strSql = strSql & " order by 3 "
            If sFrom<>"SA" Then
                strSql = strSql & ") where rownum <=50 "
            End If
            oleCmdmedDescinquire.CommandText = strSql

            ' Load reads every row before the Using block ends, so the reader is closed before the
            ' connection is closed on the next line.
            Using oleDrmedDescinquire As OleDbDataReader = oleCmdmedDescinquire.ExecuteReader
                dtmedDescinquire.Load(oleDrmedDescinquire)

            End Using
            oleConmedDescinquire.Close()
            doSearchReocrd = dtmedDescinquire


        Catch ex As Exception
            ' The log text includes the raw URL of the current HTTP request. The function returns
            ' Nothing, so callers can tell a failure (Nothing) from a search that matched nothing
            ' (an empty table).
            Ch.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doSearchReocrd = Nothing
        Finally
            ' Runs on both paths; on the error path Close was skipped, and disposing the
            ' connection closes it.
            oleCmdmedDescinquire.Dispose()
            oleConmedDescinquire.Dispose()
        End Try

        Return doSearchReocrd
    End Function
    ''' <summary>
    ''' Outlet-side version of the item search, where counter is an outlet code matched against
    ''' PHAMEDDETL. An empty counter lists active, stockable items from every outlet. The 50-row
    ''' cap, the ORDER BY 3 sorting and the handling of _filter work as in ItemWiseSearch.
    ''' </summary>
    Public Function PharmacyItemWiseSearch(Optional ByVal _filter As String = "", Optional ByVal counter As String = "") As DataTable
        Dim Ch As New AppSettings()
        Dim doSearchReocrd As DataTable
        Dim oleConmedDescinquire As New OleDbConnection
        Dim oleCmdmedDescinquire As New OleDbCommand()
        Dim dtmedDescinquire As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = Ch.GetClinicalUser

            oleConmedDescinquire.ConnectionString = Ch.GetConnectionString()
            oleConmedDescinquire.Open()
            oleCmdmedDescinquire.Connection = oleConmedDescinquire

            strSql = " select * from ("
            strSql = strSql & "select meddesc.it_code,meddesc.itc_alias,initcap(meddesc.itc_desc)itc_desc,NVL(meddesc.ITN_BREAKQTY,0)ITN_BREAKQTY,initcap(medcategory.mcc_desc)mcc_desc, "
            strSql = strSql & " initcap(medgroup.mgc_desc)mgc_desc,initcap(medgencomb.cmc_desc)cmc_desc,medmanuf.mf_code, initcap(medmanuf.mfc_desc) mfc_descp,UOM.UNC_DESC, "
            strSql = strSql & "   medcategory.MC_CODE,itc_purtype,itn_lprate,ITN_ORIGINALMRP,UNC_ALIAS,UOM.UN_CODE,MFC_DESC,itc_fretype,MCC_ALIAS,"
            ' Three blocks depend on counter and must stay in step: the QOH column at this point,
            ' PHAMEDDETL in the FROM list and its join below. With no outlet, PHAMEDDETL is not
            ' joined, so the quantity is the constant 0.
            If counter <> "" Then
                strSql = strSql & " ITN_QOH ,"
            Else
                strSql = strSql & " 0 ITN_QOH ,"
            End If
            strSql = strSql & "  ITC_MARGINREQUIRED, ITN_MRP, medcategory.MCC_BATCHRQD MCC_BATCHRQD,NVL (itn_margin, 0) itn_margin,"
            strSql = strSql & "MEDDESC.ITC_MRPTYPE,MEDDESC.ITN_STRIP,     "
            ' The empty literal, which Oracle treats as NULL, keeps a RANGEMARGIN column in the
            ' result, matching the column name that ItemWiseSearch returns. This query returns the
            ' manufacturer name twice: once initcapped as mfc_descp and once unchanged as
            ' MFC_DESC.
            strSql = strSql & " MEDDESC.ITN_PACK,MEDDESC.TX_CODE,''RANGEMARGIN,MEDDESC.ITN_CGSTPER,MEDDESC.ITN_SGSTPER "
            strSql = strSql & "  from meddesc, medcategory,medgroup,medgencomb,medmanuf,TAX,UOM "
            If counter <> "" Then
                strSql = strSql & ",PHAMEDDETL "
            End If

            strSql = strSql & " where meddesc.mc_code = medcategory.mc_code   "
            strSql = strSql & " and meddesc.mg_code = medgroup.mg_code and meddesc.cm_code = medgencomb.cm_code(+) and meddesc.mf_code = medmanuf.mf_code "


            strSql = strSql & " and ( MEDDESC.ITC_STATUS = 'Y' ) AND ( MEDCATEGORY.MCC_STOCKABLE = 'Y' )  and TAX.TX_CODE = MEDDESC.TX_CODE  "
            strSql = strSql & " and meddesc.un_code = uom.un_code(+) "
            If counter <> "" Then
                ' The outer join with the outlet condition keeps items that have no detail row for
                ' the outlet. The IN subquery then keeps only items that do have one, so both
                ' parameters carry the same outlet code.
                strSql = strSql & "  and MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE(+)  and PHAMEDDETL.OU_CODE (+)= ? "
                oleCmdmedDescinquire.Parameters.AddWithValue("?", counter)
                strSql = strSql & "  AND MEDDESC.it_code in ( select it_code from phameddetl where ou_code = ?)"
                oleCmdmedDescinquire.Parameters.AddWithValue("?", counter)
            End If


            If Len(Trim(_filter)) > 0 Then
                strSql = strSql & Trim(_filter)
            End If

            strSql = strSql & " order by 3 "
            ' This query is always wrapped, so at most 50 rows come back, sorted by description.
            strSql = strSql & ") where rownum <= 50 "
            oleCmdmedDescinquire.CommandText = strSql

            Using oleDrmedDescinquire As OleDbDataReader = oleCmdmedDescinquire.ExecuteReader
                dtmedDescinquire.Load(oleDrmedDescinquire)

            End Using
            oleConmedDescinquire.Close()
            doSearchReocrd = dtmedDescinquire


        Catch ex As Exception
            Ch.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doSearchReocrd = Nothing
        Finally
            oleCmdmedDescinquire.Dispose()
            oleConmedDescinquire.Dispose()
        End Try

        Return doSearchReocrd
    End Function
    ''' <summary>
    ''' Returns the master details of one item, with its unit, tax, type, group, category, generic
    ''' combination and manufacturer descriptions. Expect one row, or an empty table if the item is
    ''' inactive or not stockable.
    ''' </summary>
    Public Function GetManfacturingDetailsWithItemCode(ByVal itemcode As String) As DataTable
        Dim Ch As New AppSettings()
        Dim doSearchReocrd As DataTable
        Dim oleConmedDescinquire As New OleDbConnection
        Dim oleCmdmedDescinquire As New OleDbCommand()
        Dim dtmedDescinquire As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = Ch.GetClinicalUser

            oleConmedDescinquire.ConnectionString = Ch.GetConnectionString()
            oleConmedDescinquire.Open()
            oleCmdmedDescinquire.Connection = oleConmedDescinquire
            strSql = " SELECT UOM.UNC_DESC, UOM.UNC_ALIAS, TAX.TXC_DESC,MEDTYPE.MTC_DESC,initcap(MEDGROUP.MGC_DESC) MGC_DESC, "
            strSql = strSql & "initcap(MEDCATEGORY.MCC_DESC) MCC_DESC, MEDGENCOMB.CM_CODE,initcap(MEDGENCOMB.CMC_DESC)CMC_DESC , "
            strSql = strSql & "initcap(MEDDESC.ITC_DESC) ITC_DESC,NVL(meddesc.ITN_BREAKQTY,0)ITN_BREAKQTY,MEDDESC.ITC_ALIAS, ITC_MRPTYPE,ITC_PURTYPE,ITC_FRETYPE, "
            strSql = strSql & "MEDDESC.ITN_LPRATE LastPurchaseRate, "
            ' MRP falls back to the current MRP when the original MRP is null. For example, an
            ' original MRP of null and ITN_MRP of 120 gives MRP 120, ITN_MRP 120 and ORIGINALMRP
            ' null.
            strSql = strSql & "MEDDESC.ITN_MRP LastSaleRate, nvl(MEDDESC.ITN_ORIGINALMRP, MEDDESC.ITN_MRP) MRP,nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            strSql = strSql & "MEDDESC.ITN_ORIGINALMRP ORIGINALMRP, initcap(MEDMANUF.MFC_DESC) MFC_DESC, MEDCATEGORY.MCC_BATCHRQD  "
            strSql = strSql & "FROM UOM,TAX,MEDTYPE,MEDGROUP,MEDCATEGORY,MEDGENCOMB,MEDDESC,MEDMANUF "
            strSql = strSql & "WHERE (MEDDESC.MF_CODE=MEDMANUF.MF_CODE) AND "
            strSql = strSql & "(MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE(+))AND  "
            strSql = strSql & "(MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE)AND "
            strSql = strSql & "(MEDDESC.MG_CODE=MEDGROUP.MG_CODE) AND  "
            strSql = strSql & "(MEDDESC.MT_CODE=MEDTYPE.MT_CODE) AND "
            strSql = strSql & "(MEDDESC.TX_CODE=TAX.TX_CODE) AND  "
            strSql = strSql & "(MEDDESC.UN_CODE=UOM.UN_CODE(+)) AND  "
            ' Manufacturer, category, group, type and tax are inner joins, so an item missing any
            ' of those master rows is dropped. Only the generic combination and the unit are outer
            ' joins and may come back null.
            strSql = strSql & " MEDDESC.IT_CODE=? AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.CommandText = strSql

            Using oleDrmedDescinquire As OleDbDataReader = oleCmdmedDescinquire.ExecuteReader
                dtmedDescinquire.Load(oleDrmedDescinquire)

            End Using
            oleConmedDescinquire.Close()
            doSearchReocrd = dtmedDescinquire


        Catch ex As Exception
            Ch.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doSearchReocrd = Nothing
        Finally
            oleCmdmedDescinquire.Dispose()
            oleConmedDescinquire.Dispose()
        End Try

        Return doSearchReocrd
    End Function

    ''' <summary>
    ''' Returns key/value rows for one item under one mhcode: infodesc holds a label and
    ''' filteredinfo holds text. The labels cover the latest expiry dates in the two stock tables,
    ''' the last purchase and sale dates, the suppliers and the total stock. Dates come back as
    ''' day/month/year text, not as date values. There is no ORDER BY, so callers can find rows by
    ''' infodesc instead of by position.
    ''' </summary>
    Public Function GetBaseDateDetails(ByVal itemcode As String, ByVal mhcode As String) As DataTable
        Dim Ch As New AppSettings()
        Dim doSearchReocrd As DataTable
        Dim oleConmedDescinquire As New OleDbConnection
        Dim oleCmdmedDescinquire As New OleDbCommand()
        Dim dtmedDescinquire As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = Ch.GetClinicalUser

            oleConmedDescinquire.ConnectionString = Ch.GetConnectionString()
            oleConmedDescinquire.Open()
            oleCmdmedDescinquire.Connection = oleConmedDescinquire
            ' An aggregate without GROUP BY returns one row even when nothing matches, so each of
            ' the four date labels always appears, with a null value when there is no data.
            strSql = " select 'MAXEXPIRYPSTDT' infodesc, to_char(MAX (itd_expdate ),'dd/MM/yyyy') filteredinfo from pstmedstock   "
            strSql = strSql & " where it_code =? and PSC_MHCODE =?   union all "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & "select 'MAXEXPIRYPHDT' infodesc,  to_char(MAX ( itd_expdate ),'dd/MM/yyyy') filteredinfo from phamedstock  "
            strSql = strSql & " where it_code =? and PHC_MHCODE  =?   union all "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & "select  'LASTPURDT' infodesc,  to_char(max ( pud_date ),'dd/MM/yyyy') filteredinfo from purdetl "
            strSql = strSql & "  where it_code =?  and purdetl.puc_mhcode =? union all "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & "select 'LASTSALEDT' infodesc, to_char(max ( bmd_date),'dd/MM/yyyy' ) filteredinfo from pbilldetl "
            strSql = strSql & "  where it_code =? and pbilldetl.mh_code =?  "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & " union all  "
            ' Unlike the aggregate branches, this one gives zero or more rows, one per distinct
            ' supplier name that has purchase lines for the item and mhcode.
            strSql = strSql & "select distinct 'SUPPLIER' infodesc, initcap(supplier.suc_name) filteredinfo  from supplier,purmast,purdetl  "

            strSql = strSql & "where supplier.su_code=purmast.su_code and purmast.puc_slno=purdetl.puc_slno  "
            strSql = strSql & "and purdetl.it_code=? and purdetl.puc_mhcode=? "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))

            strSql = strSql & " union all  "
            ' Both inner sums default to 0 before they are added, so TOTALSTOCK is always a number
            ' as text. For example, 30 units in phamedstock and 12 in pstmedstock give "42", and
            ' no stock rows at all give "0".
            strSql = strSql & "select 'TOTALSTOCK' infodesc,  to_char(sum(qty)) filteredinfo  from (select nvl ( sum ( itn_qty ) , 0 ) qty   "
            strSql = strSql & "from phamedstock where it_code =? and PHC_MHCODE =?  "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & "union all "

            strSql = strSql & "select nvl ( sum ( itn_qty ) , 0 ) qty  from pstmedstock where it_code =? "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            strSql = strSql & " and PSC_MHCODE =?) "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))


            ' The text now holds twelve placeholders, bound in pairs of item code then mhcode, in
            ' the same order they were added above.
            oleCmdmedDescinquire.CommandText = strSql

            Using oleDrmedDescinquire As OleDbDataReader = oleCmdmedDescinquire.ExecuteReader
                dtmedDescinquire.Load(oleDrmedDescinquire)

            End Using
            oleConmedDescinquire.Close()
            doSearchReocrd = dtmedDescinquire


        Catch ex As Exception
            Ch.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doSearchReocrd = Nothing
        Finally
            oleCmdmedDescinquire.Dispose()
            oleConmedDescinquire.Dispose()
        End Try

        Return doSearchReocrd
    End Function

    ''' <summary>
    ''' Returns the stock limits and reorder levels stored for one item in one store, with each null
    ''' value shown as 0. If no PSTMEDDETL row matches, the table is empty, because the zero
    ''' defaults only apply to rows that exist.
    ''' </summary>
    Public Function GetMaxMinReorderStocks(ByVal itemcode As String, ByVal stcode As String, ByVal mhcode As String) As DataTable
        Dim Ch As New AppSettings()
        Dim doSearchReocrd As DataTable
        Dim oleConmedDescinquire As New OleDbConnection
        Dim oleCmdmedDescinquire As New OleDbCommand()
        Dim dtmedDescinquire As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = Ch.GetClinicalUser

            oleConmedDescinquire.ConnectionString = Ch.GetConnectionString()
            oleConmedDescinquire.Open()
            oleCmdmedDescinquire.Connection = oleConmedDescinquire
            strSql = "SELECT NVL(PSTMEDDETL.ITN_MAXQTY,0) maxStock,    "
            strSql = strSql & "NVL(PSTMEDDETL.ITN_MINQTY,0) minStock,    "
            strSql = strSql & "NVL(PSTMEDDETL.ITN_REORDERQTY,0) reOrderStock,  "
            strSql = strSql & "NVL(PSTMEDDETL.ITN_REMINLVL,0) minReordLevel, "
            strSql = strSql & "NVL(PSTMEDDETL.ITN_REMEDLVL,0) medReordLevel, "
            strSql = strSql & "NVL(PSTMEDDETL.ITN_REMAXLVL,0) maxReordLevel "
            strSql = strSql & "FROM PSTMEDDETL WHERE  PSTMEDDETL.IT_CODE=?  "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            ' A blank mhcode leaves out both the condition and its parameter, so two or three
            ' values are bound in the order item code, mhcode, store code. Without the mhcode
            ' condition, a store can return one row for each mhcode it holds.
            If Len(Trim(mhcode)) > 0 Then
                strSql = strSql & "and PSTMEDDETL.PSC_MHCODE =?  "
                oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            End If
            strSql = strSql & "and PSTMEDDETL.ST_CODE=? "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(stcode))
            oleCmdmedDescinquire.CommandText = strSql

            Using oleDrmedDescinquire As OleDbDataReader = oleCmdmedDescinquire.ExecuteReader
                dtmedDescinquire.Load(oleDrmedDescinquire)

            End Using
            oleConmedDescinquire.Close()
            doSearchReocrd = dtmedDescinquire


        Catch ex As Exception
            Ch.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doSearchReocrd = Nothing
        Finally
            oleCmdmedDescinquire.Dispose()
            oleConmedDescinquire.Dispose()
        End Try

        Return doSearchReocrd
    End Function
    ''' <summary>
    ''' Lists one item's quantity on hand in each store and each outlet under one mhcode, with rows
    ''' tagged STORE or OUTLET, named by their description, and sorted by quantity from largest to
    ''' smallest.
    ''' </summary>
    Public Function GetStockDetails(ByVal itemcode As String, ByVal mhcode As String) As DataTable
        Dim Ch As New AppSettings()
        Dim doSearchReocrd As DataTable
        Dim oleConmedDescinquire As New OleDbConnection
        Dim oleCmdmedDescinquire As New OleDbCommand()
        Dim dtmedDescinquire As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = Ch.GetClinicalUser

            oleConmedDescinquire.ConnectionString = Ch.GetConnectionString()
            oleConmedDescinquire.Open()
            oleCmdmedDescinquire.Connection = oleConmedDescinquire
            strSql = strSql & "SELECT OStype, "
            strSql = strSql & "  OSname, "
            strSql = strSql & "  ItemCode, "
            strSql = strSql & "  Qty "
            strSql = strSql & "FROM "
            strSql = strSql & "  (SELECT 'STORE' OStype, "
            strSql = strSql & "    pstparam.psc_desc OSname, "
            strSql = strSql & "    pstmeddetl.it_code ItemCode, "
            ' The quantity is turned into text here so that this branch matches the outlet branch,
            ' which can produce a whole.remainder string.
            strSql = strSql & "    TO_CHAR(SUM(pstmeddetl.itn_QOH)) Qty "
            strSql = strSql & "  FROM pstparam, "
            strSql = strSql & "    pstmeddetl "
            strSql = strSql & "  WHERE pstparam.st_code    =pstmeddetl.st_code "
            strSql = strSql & "  AND pstmeddetl.it_code   =?  "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            strSql = strSql & "  AND pstmeddetl.psc_mhcode=? "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & "  GROUP BY pstparam.psc_desc, "
            strSql = strSql & "    pstmeddetl.it_code "
            strSql = strSql & "  UNION ALL "
            strSql = strSql & "  SELECT 'OUTLET' OStype, "
            strSql = strSql & "    outlet.ouc_desc OSname, "
            strSql = strSql & "    phameddetl.it_code ItemCode, "
            ' For a breakable item with a positive break quantity, the outlet quantity is written
            ' as full packs "." loose units, counting the loss quantity as loose units. For
            ' example, QOH 3, break quantity 10 and loss 4 give 3×10+4 = 34, so TRUNC(34/10) = 3
            ' and MOD(34,10) = 4, and the result is "3.4". All other items show the summed QOH.
            strSql = strSql & "    CASE "
            strSql = strSql & "      WHEN MAX(MEDDESC.ITC_BREAKABLE)      ='Y' "
            strSql = strSql & "      AND SUM(NVL(MEDDESC.ITN_BREAKQTY,0)) > 0 "
            strSql = strSql & "      THEN TRUNC(((SUM(phameddetl.itn_QOH) * SUM(NVL(MEDDESC.ITN_BREAKQTY,0))) + SUM(NVL((phameddetl.ITN_LOSSE),0)))/ SUM(NVL(MEDDESC.ITN_BREAKQTY,0))) " 'Lossage added
            strSql = strSql & "        || '.' "
            strSql = strSql & "        || mod((SUM(phameddetl.itn_QOH) * SUM(NVL(MEDDESC.ITN_BREAKQTY,0))) + SUM(NVL((phameddetl.ITN_LOSSE),0)), SUM(NVL(MEDDESC.ITN_BREAKQTY,0))) " 'Lossage added
            strSql = strSql & "      ELSE TO_CHAR(SUM(phameddetl.itn_QOH)) "
            strSql = strSql & "    END Qty "
            strSql = strSql & "  FROM outlet, "
            strSql = strSql & "    phameddetl, "
            strSql = strSql & "    MEDDESC "
            strSql = strSql & "  WHERE outlet.ou_code      =phameddetl.ou_code "
            strSql = strSql & "  AND phameddetl.it_code   =MEDDESC.it_code "
            strSql = strSql & "  AND phameddetl.it_code   =?  "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(itemcode))
            strSql = strSql & "  AND phameddetl.phc_mhcode=? "
            oleCmdmedDescinquire.Parameters.AddWithValue("?", Trim(mhcode))
            strSql = strSql & "  GROUP BY outlet.OUC_DESC, "
            strSql = strSql & "    phameddetl.it_code "
            strSql = strSql & "  ) "
            ' The text quantities are converted back to numbers for the descending sort, so "3.4"
            ' sorts as 3.4. Ties are ordered by location name and then by STORE/OUTLET type.
            strSql = strSql & "ORDER BY to_number(Qty) DESC,2 ASC, "
            strSql = strSql & "  1 ASC"
            oleCmdmedDescinquire.CommandText = strSql

            Using oleDrmedDescinquire As OleDbDataReader = oleCmdmedDescinquire.ExecuteReader
                dtmedDescinquire.Load(oleDrmedDescinquire)

            End Using
            oleConmedDescinquire.Close()
            doSearchReocrd = dtmedDescinquire


        Catch ex As Exception
            Ch.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doSearchReocrd = Nothing
        Finally
            oleCmdmedDescinquire.Dispose()
            oleConmedDescinquire.Dispose()
        End Try

        Return doSearchReocrd
    End Function

End Class
