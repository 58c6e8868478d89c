' Reads pharmacy stock from an Oracle database over OleDb and returns each result as a DataTable.
' Per-batch rows come from PHAMEDSTOCK, per-outlet totals from PHAMEDDETL, and item master data
' from MEDDESC. Every function follows the same pattern: open a connection from the AppSettings
' connection string, build the SQL text piece by piece, and add each "?" marker together with its
' value. OleDb binds "?" markers by position, so the values must be added in the same order as
' their markers appear in the text. Any exception is logged through SaveTextToFile and the
' function returns Nothing, not an empty table.
Imports Cylaza.Sysatro.CAS.CoreFunctions
Imports System.Data.OleDb
Imports System.Data
Imports Cylaza.Sysatro.CAS.CoreFunctions.UtilityManager
Imports System.Web
Partial Public Class IndentDAL

    ''' <summary>
    ''' Returns one of two row shapes for an item. When mode is empty it returns one row per stock
    ''' batch of the item at the outlet, with SAVED=1 and ITC_NEW='O'. When mode is anything else it
    ''' returns the item master row, with SAVED=0 and blank batch, document and supplier columns.
    ''' Many column names are shared between the two shapes.
    ''' </summary>
    Public Function GetOutletBatchList(ByVal ItemCode As String,
                                       ByVal OutletCode As String,
    Optional ByVal mode As String = "", Optional CalFrom As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim AppSettingsObj As New AppSettings
        Dim oBatchTable As New DataTable
        Dim oBatchCmd As New OleDbCommand
        Dim oBatchConnection As New OleDbConnection()
        Dim SqlBatchStr As String = ""
        Dim SqlBatchCmdStr As String = ""
        Try
            'Initialize the objects
            oBatchConnection.ConnectionString = AppSettingsObj.GetConnectionString()
            oBatchConnection.Open()
            ' Refreshes the shared sClinicalUser value before the query runs. The query itself
            ' does not read it.
            sClinicalUser = AppSettingsObj.GetClinicalUser()
            oBatchCmd.Connection = oBatchConnection
            'Get the list of valid batch list
            If mode = "" Then

                ' PARTITION BY 1 puts every row in a single group, so SLNO runs 1..n in
                ' batch-number order across the whole result.
                SqlBatchStr += "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY ITC_BATCHNO) SLNO,  "
                SqlBatchStr += "       PHAMEDSTOCK.ITC_DOCNO,PHAMEDSTOCK.ITC_DOCTYPE,PHAMEDSTOCK.ITC_SLNO, "
                SqlBatchStr += "       PHAMEDSTOCK.SU_CODE,TO_CHAR(ITD_EXPDATE,'DD/MM/YYYY') ITD_EXPDATE,NVL(PHAMEDSTOCK.ITN_QTY,0) ITN_QTY, "
                SqlBatchStr += "       NVL(PHAMEDSTOCK.ITN_LOOSE,0) ITN_LOOSE,NVL(PHAMEDSTOCK.ITC_PURTYPE,'N') ITC_PURTYPE,NVL(PHAMEDSTOCK.ITN_PRATE,0) ITN_PRATE,            "
                ' DECODE(NVL(x,1),0,1,x) turns both NULL and 0 into 1, so strip and pack never
                ' come back as zero or null. For example, NULL becomes 1, 0 becomes 1 and 10 stays
                ' 10.
                SqlBatchStr += "       NVL(PHAMEDSTOCK.ITN_MRP,0) ITN_MRP ,DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,1),0,1,NVL(PHAMEDSTOCK.ITN_STRIP,1)) ITN_STRIP,                  "
                SqlBatchStr += "       DECODE(NVL(PHAMEDSTOCK.ITN_PACK,1),0,1,NVL(PHAMEDSTOCK.ITN_PACK,1)) ITN_PACK,  "
                SqlBatchStr += "       PHAMEDSTOCK.TX_CODE,NVL(PHAMEDSTOCK.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP,NVL(PHAMEDSTOCK.ITC_MRPTYPE,'N') ITC_MRPTYPE,                  "
                SqlBatchStr += "       PHAMEDSTOCK.ITC_BATCHNO BATCH, NVL(PHAMEDSTOCK.ITC_PURTYPE,'N') ITC_PURTYPE, TO_CHAR(PHAMEDSTOCK.ITD_DOCDT,'DD/MM/YYYY') ITD_DOCDT ,  "
                SqlBatchStr += "       INITCAP(MEDCATEGORY.MCC_DESC) MCC_DESC,  INITCAP(MEDDESC.ITC_DESC) ITC_DESC,MEDDESC.ITC_ALIAS ITC_ALIAS,NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,              "
                ' The break quantity gets the same treatment: NULL or 0 becomes 1. The mode branch
                ' and IT_CheckBatch do not do this, so there it can be 0.
                SqlBatchStr += "       DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ITN_BREAKQTY,MEDCATEGORY.MC_CODE,MEDDESC.IT_CODE, NVL(MEDDESC.ITN_MRP,0) ITN_MRP,  NVL(MEDDESC.ITN_LPRATE,0) ITN_LPRATE,   "
                SqlBatchStr += "       NVL(MEDDESC.ITC_MRPTYPE,'N') ITC_MRPTYPE , NVL(MEDDESC.ITC_PURTYPE,'N') ITC_PURTYPE ,DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP,  "
                SqlBatchStr += "       DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK,TAX.TXN_SALPER ,NVL(MEDCATEGORY.MCC_BATCHRQD,'Y') MCC_BATCHRQD,MEDDESC.TX_CODE,  "
                ' CSSD counts the RECALLEDKITS rows that match this batch's item, batch number and
                ' full document key (number, type and serial). It is 0 when there are none.
                SqlBatchStr += " ( SELECT NVL(COUNT(*),0) FROM RECALLEDKITS WHERE IT_CODE=PHAMEDSTOCK.IT_CODE AND ITC_BATCHNO=PHAMEDSTOCK.ITC_BATCHNO "
                SqlBatchStr += "   AND ITC_DOCNO=PHAMEDSTOCK.ITC_DOCNO AND ITC_DOCTYPE=PHAMEDSTOCK.ITC_DOCTYPE AND ITC_SLNO=PHAMEDSTOCK.ITC_SLNO  ) CSSD,  "

                SqlBatchStr += "  NVL(PHAMEDDETL.ITN_QOH,0) ITN_QOH,NVL(PHAMEDDETL.ITN_LOSSE,0) ITN_LOSSE, "
                ' These constant columns tag the rows as existing saved stock. Oracle treats '' as
                ' NULL, so REMARKS comes back null.
                SqlBatchStr += "  PHC_STCODE ST_CODE,INITCAP(SUC_NAME) SUC_NAME,INITCAP(TXC_DESC) TXC_DESC,INITCAP(PSTPARAM.PSC_DESC) PSC_DESC,1 SAVED,0 REMOVED,'' REMARKS,'O' ITC_NEW "
                ' The tables are joined with commas. The (+) outer joins keep batches that have no
                ' SUPPLIER or PSTPARAM row. TAX is an inner join here, so a batch whose TX_CODE
                ' has no TAX row is dropped.
                SqlBatchStr += "  FROM PHAMEDSTOCK,MEDDESC,MEDCATEGORY,TAX,PHAMEDDETL,SUPPLIER,PSTPARAM "
                SqlBatchStr += "  WHERE PHAMEDSTOCK.IT_CODE = ? "
                ' First marker: the item code. If(ItemCode, "") binds an empty string when Nothing
                ' is passed, which matches no rows instead of failing.
                oBatchCmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                SqlBatchStr += "  AND PHAMEDSTOCK.OU_CODE = ? "
                oBatchCmd.Parameters.AddWithValue("?", If(OutletCode, ""))
                SqlBatchStr += "  AND PHAMEDSTOCK.IT_CODE =PHAMEDDETL.IT_CODE "
                SqlBatchStr += "  AND PHAMEDSTOCK.OU_CODE =PHAMEDDETL.OU_CODE "
                SqlBatchStr += "  AND MEDDESC.IT_CODE = PHAMEDSTOCK.IT_CODE "
                SqlBatchStr += "  AND MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE "
                SqlBatchStr += "  AND PHAMEDSTOCK.SU_CODE=SUPPLIER.SU_CODE(+) "
                SqlBatchStr += "  AND PHAMEDSTOCK.PHC_STCODE=PSTPARAM.ST_CODE(+) "
                SqlBatchStr += "  AND PHAMEDSTOCK.TX_CODE =TAX.TX_CODE "
                ' Expired batches are left out unless CalFrom is "SR". Because the test is
                ' strictly greater than TRUNC(SYSDATE), a batch dated today at midnight is already
                ' excluded.
                If CalFrom <> "SR" Then
                    SqlBatchStr += " AND Itd_Expdate > TRUNC (SYSDATE) "
                End If
                ' When the outlet setting ZeroStock is on, a batch is kept only if it has full
                ' packs or loose units above zero. For example, qty 0 and loose 3 is kept, while 0
                ' and 0 is dropped.
                If GetOutletSettings("", "").ZeroStock Then
                    SqlBatchStr += " AND (NVL(PHAMEDSTOCK.ITN_QTY,0) > 0 OR NVL(PHAMEDSTOCK.ITN_LOOSE,0) > 0 )  "
                End If
                ' SearchVal is trimmed only for this test; the bound value keeps its spaces and is
                ' only uppercased. If Nothing is passed, Trim throws, and the method logs the
                ' error and returns Nothing.
                If SearchVal.Trim().Length > 0 Then
                    If Not SearchVal.Trim() = "" Then
                        ' The batch number is matched as a substring: "b12" becomes "B12", which
                        ' matches "XB12Y". This marker is always the last one, after the item and
                        ' outlet markers.
                        SqlBatchStr += " AND UPPER(PHAMEDSTOCK.ITC_BATCHNO) LIKE '%' || ? || '%'"
                        oBatchCmd.Parameters.AddWithValue("?", SearchVal.ToUpper())
                    End If
                End If
            Else
                ' Master-data shape. ITN_PRATE here is taken from MEDDESC.ITN_LPRATE, and the
                ' quantity is MEDDESC.ITN_QTY with loose fixed at 0.
                SqlBatchStr = "SELECT ROWNUM Slno,INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC,INITCAP (MEDDESC.ITC_DESC) ITC_DESC,NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE, "
                SqlBatchStr += "  NVL(MEDDESC.ITN_BREAKQTY,0) ITN_BREAKQTY,MEDCATEGORY.MC_CODE,MEDDESC.IT_CODE,MEDDESC.ITC_ALIAS ITC_ALIAS, "
                SqlBatchStr += "  NVL(MEDDESC.ITN_MRP,0)  ITN_MRP,NVL(MEDDESC.ITN_LPRATE,0)  ITN_PRATE,NVL(MEDDESC.ITC_MRPTYPE,'N') ITC_MRPTYPE, "
                SqlBatchStr += "  NVL(MEDDESC.ITC_PURTYPE,'N') ITC_PURTYPE,DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP,DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK, "
                SqlBatchStr += "  NVL(MEDDESC.ITN_QTY,0) ITN_QTY,0 ITN_LOOSE,TAX.TXN_SALPER,MEDCATEGORY.MCC_BATCHRQD,MEDDESC.TX_CODE TX_CODE,INITCAP(TXC_DESC) TXC_DESC,0 SAVED,0 REMOVED,'' REMARKS, "
                SqlBatchStr += "  '' ITC_SLNO,'' SU_CODE,'' ITC_DOCNO,'' ITD_DOCDT,'' ITC_DOCTYPE,'' ST_CODE,'' ITN_ORIGINALMRP,'' SUC_NAME,'' PSC_DESC,'' ITC_NEW,'' BATCH,'' ITD_EXPDATE  "
                SqlBatchStr += "  FROM MEDDESC,MEDCATEGORY,TAX "
                SqlBatchStr += " WHERE MEDDESC.IT_CODE = ? "
                oBatchCmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                SqlBatchStr += "   AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                ' TAX is outer-joined in this branch, so an item without a matching tax row is
                ' still returned, with a null TXN_SALPER.
                SqlBatchStr += "   AND MEDDESC.TX_CODE = TAX.TX_CODE(+) "
            End If
            oBatchCmd.CommandText = SqlBatchStr
            ' The reader is disposed before the connection closes. Load builds the table's columns
            ' from the reader's schema.
            Using oBatchOpenReader As OleDbDataReader = oBatchCmd.ExecuteReader()
                oBatchTable.Load(oBatchOpenReader)
            End Using
            oBatchConnection.Close()
            Return oBatchTable
        Catch ex As System.Exception
            ' The log line records the class, the method and the current request URL from
            ' HttpContext.Current. The caller only sees Nothing.
            AppSettingsObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            'Destroy the objects
            oBatchCmd.Dispose()
            oBatchConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists item stock from PHAMEDDETL. Given outlet codes, it returns one row per outlet and
    ''' item, numbered within each outlet. With no outlet codes, it sums Qty and Loose per item
    ''' across the outlets assigned to the session user. StockType "S" keeps positive on-hand stock,
    ''' "Z" keeps exactly zero, and any other value applies no quantity filter.
    ''' </summary>
    Public Function AllItemStockList(ByVal OutletCode As String, Optional ByVal Searchitem As String = "", Optional ByVal SearchAlias As String = "", Optional ByVal SearchCat As String = "", Optional ByVal StockType As String = "S") As DataTable
        Dim AppSettingsObj As New AppSettings
        Dim oTable As New DataTable
        Dim oCmd As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim ListStr As String = ""
        Dim condition As String = ""
        Dim _CentralHospital As Boolean
        Try
            'Initialize the objects
            oConnection.ConnectionString = AppSettingsObj.GetConnectionString()
            oConnection.Open()
            ' CentralHospital is read once up front because it decides whether HoCode markers are
            ' added, both in the outlet subquery and in the final filter.
            _CentralHospital = GetHospitalSettings().CentralHospital
            oCmd.Connection = oConnection
            If OutletCode.Length <> 0 Then
                ' TO_CHAR makes Sl a string, and it restarts at 1 for each outlet. The
                ' double-quoted aliases keep the mixed-case names as column headings.
                ListStr = "SELECT TO_CHAR(ROW_NUMBER () OVER ( PARTITION BY INITCAP(OUTLET.OUC_DESC) ORDER BY INITCAP(OUC_DESC),INITCAP(MEDDESC.ITC_DESC) )) ""Sl"", "
                ListStr += "  INITCAP(OUC_DESC) ""Outlet"", "
                ListStr += "  INITCAP(MEDDESC.ITC_DESC) ""Item"", "
                ListStr += "  UPPER(MEDDESC.ITC_ALIAS) ""Alias"", "
                ListStr += "  NVL(PHAMEDDETL.ITN_QOH,0) ""Qty"", "
                ListStr += "  NVL(PHAMEDDETL.ITN_LOSSE,0) ""Loose"" ,"
                ListStr += " INITCAP(medcategory.mcc_desc) ""Category"" "
            Else
                ' Wraps the per-outlet rows in an inline view that is grouped later. The closing
                ' parenthesis and the GROUP BY are appended near the end, so the two pieces must
                ' stay paired.
                ListStr = " SELECT TO_CHAR(ROW_NUMBER () OVER ( ORDER BY Category,INITCAP(Item) ) ) Sl ,Item,Alias,Sum(Qty) Qty,Sum(Loose) Loose,Category from (SELECT   "
                ListStr += "  INITCAP(OUC_DESC) Outlet, "
                ListStr += "  INITCAP(MEDDESC.ITC_DESC) Item, "
                ListStr += "  UPPER(MEDDESC.ITC_ALIAS) Alias, "
                ListStr += "  NVL(PHAMEDDETL.ITN_QOH,0) Qty, "
                ListStr += "  NVL(PHAMEDDETL.ITN_LOSSE,0) Loose ,"
                ListStr += " INITCAP(medcategory.mcc_desc) Category "
            End If

            ListStr += " FROM PHAMEDDETL, "
            ListStr += "  OUTLET, "
            ListStr += "  MEDDESC, "
            ListStr += "  HOSPITAL ,medcategory "
            ListStr += " WHERE PHAMEDDETL.OU_CODE=OUTLET.OU_CODE "
            ListStr += " AND MEDDESC.IT_CODE     =PHAMEDDETL.IT_CODE "
            ' Uses NVL(QOH,0), so a null QOH counts as zero for "Z". Negative QOH rows appear only
            ' when StockType is neither "S" nor "Z".
            If StockType = "S" Then
                ListStr += " AND  NVL(PHAMEDDETL.ITN_QOH, 0)>0 "
            ElseIf StockType = "Z" Then
                ListStr += " AND  NVL(PHAMEDDETL.ITN_QOH, 0)=0 "
            End If
            If OutletCode.Length <> 0 Then
                ' OutletCode is expected as codes separated by "','". For example, "OU1','OU2"
                ' splits into OU1 and OU2 and builds IN (?,?), and a single "OU1" builds IN (?).
                Dim outletCodes As String() = OutletCode.Split(New String() {"','"}, System.StringSplitOptions.None)
                Dim outletMarkers As String = ""
                For Each outletItem As String In outletCodes
                    If outletMarkers.Length <> 0 Then outletMarkers += ","
                    outletMarkers += "?"
                    oCmd.Parameters.AddWithValue("?", outletItem)
                Next
                ListStr += " AND PHAMEDDETL.OU_CODE IN (" & outletMarkers & ") "
            Else
                ' With no outlet list, the outlets are restricted to active outlets assigned to
                ' the session's UserCode for module 'IT'. A NULL module counts as 'IT'.
                ListStr += " AND PHAMEDDETL.OU_CODE IN( "
                ListStr += " SELECT OUTLET.OU_CODE  "
                ListStr += "    FROM OUTLET,ASSIGN_OUTLET "
                ListStr += "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                ListStr += "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
                ListStr += "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "
                If _CentralHospital Then
                    ListStr += "         AND OUC_MHCODE = ? "
                    ' HoCode is added before UserCode because its marker comes first in the
                    ' subquery text. If the session value is missing, Trim throws and the method
                    ' returns Nothing.
                    oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").Trim)
                End If
                ListStr += "         AND ASSIGN_OUTLET.US_CODE = ?) "
                ' Appending "" turns a missing UserCode session value into an empty string.
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
            End If


            ListStr += " And medcategory.mc_code=meddesc.mc_code "
            ' The search filters are appended in a fixed order (alias, item, category), each value
            ' added right after its marker. A Nothing argument makes Length throw.
            If SearchAlias.Length <> 0 Then
                ListStr = ListStr + " AND UPPER(ITC_ALIAS) LIKE '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", SearchAlias.ToUpper())
            End If
            If Searchitem.Length <> 0 Then
                ListStr = ListStr + " AND UPPER(ITC_DESC) LIKE '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", Searchitem.ToUpper())
            End If
            If SearchCat.Length <> 0 Then
                ListStr = ListStr + " AND UPPER(mcc_desc) LIKE '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", SearchCat.ToUpper())
            End If
            ' This HoCode marker follows every earlier marker, so it is bound last. In the
            ' no-outlet case HoCode is therefore bound twice.
            If _CentralHospital Then
                ListStr += " AND PHAMEDDETL.PHC_MHCODE=?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").Trim)
            End If

            If OutletCode.Length <> 0 Then
                ListStr += "  ORDER BY INITCAP(OUC_DESC), "
                ListStr += "  INITCAP(ITC_DESC)"
            Else
                ' Closes the inline view and groups by item, alias and category. This matches the
                ' Category-then-Item order used by the ROW_NUMBER above.
                ListStr += " )group by Item,Alias, Category ORDER BY Category,Item "
            End If
            oCmd.CommandText = ListStr
            Using oOpenReader As OleDbDataReader = oCmd.ExecuteReader()
                oTable.Load(oOpenReader)
            End Using
            oConnection.Close()
            Return oTable
        Catch ex As System.Exception
            AppSettingsObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            'Destroy the objects
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active, unblocked items that have a PHAMEDDETL row. The rows can be
    ''' narrowed by outlet, hospital, category and a search word, and come back sorted by
    ''' description.
    ''' </summary>
    Public Function StockConsumGetMedListWROutlet(ByVal sword As String, ByVal OutletCode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "") As DataTable
        Dim AppSettingsObj As New AppSettings
        Dim oTable As New DataTable
        Dim oCommand As New OleDb.OleDbCommand
        Dim oConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim sSqlCmd As String = ""
        Try
            'Initialize the objects
            oConnection.ConnectionString = AppSettingsObj.GetConnectionString()
            oConnection.Open()
            ' Refreshes the shared sClinicalUser value; the query does not read it.
            sClinicalUser = AppSettingsObj.GetClinicalUser()
            oCommand.Connection = oConnection
            ' PHAMEDDETL has a row per outlet for an item, so without an outlet filter the join
            ' repeats items. DISTINCT collapses them, because every selected column comes from
            ' MEDDESC or MEDCATEGORY.
            sSql += "  SELECT  distinct "
            sSql += "         (MEDDESC.IT_CODE),  "
            sSql += "         MEDDESC.ITC_ALIAS, "
            sSql += "         MEDDESC.IT_CODE MEDCODE, "
            sSql += "         INITCAP(MEDDESC.ITC_DESC)MEDDESC, "
            sSql += "         MEDDESC.MC_CODE, "
            sSql += "         INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC, "
            sSql += "         MEDCATEGORY.MC_CODE,NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,NVL(ITN_BREAKQTY,0) ITN_BREAKQTY "
            sSql += "    FROM MEDDESC, PHAMEDDETL, MEDCATEGORY "
            sSql += "   WHERE     PHAMEDDETL.IT_CODE = MEDDESC.IT_CODE "
            sSql += "         AND MEDDESC.ITC_STATUS = 'Y' "
            sSql += "         AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            ' An empty OutletCode adds no filter, so items stocked at any outlet qualify.
            If OutletCode.Length <> 0 Then
                sSql += "         AND PHAMEDDETL.OU_CODE = ? "
                oCommand.Parameters.AddWithValue("?", OutletCode)
            End If
            If GetHospitalSettings().CentralHospital Then
                sSql += " AND PHAMEDDETL.PHC_MHCODE= ?"
                ' Appending "" turns a missing HoCode session value into an empty string rather
                ' than throwing.
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            End If
            If mc_code <> "" Then
                sSql += "         AND MEDDESC.MC_CODE = ? "
                oCommand.Parameters.AddWithValue("?", mc_code)
            End If
            If sword <> "" Then
                ' Mode "AL" searches the alias only. Any other mode searches the description or
                ' the alias, which needs the same value bound twice, once for each marker.
                If mode = "AL" Then
                    sSql += " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%'"
                    oCommand.Parameters.AddWithValue("?", sword.ToUpper())
                Else
                    sSql += " AND ( UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' OR UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%' ) "
                    oCommand.Parameters.AddWithValue("?", sword.ToUpper())
                    oCommand.Parameters.AddWithValue("?", sword.ToUpper())
                End If
            End If
            sSql += "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sSql += "ORDER BY MEDDESC "
            oCommand.CommandText = sSql
            Using oOpenReader As OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(oOpenReader)
            End Using
            ' The first 50 items by name are kept, after DISTINCT and ORDER BY.
            While oTable.Rows.Count > 50
                oTable.Rows.RemoveAt(oTable.Rows.Count - 1)
            End While
            oConnection.Close()
            Return oTable
        Catch ex As System.Exception
            AppSettingsObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            'Destroy the objects
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up stock batches across outlets, with each row's outlet, supplier and a CLINIC name.
    ''' Every filter is optional, so calling it with no arguments returns every batch at every
    ''' outlet. Unlike GetOutletBatchList, it applies no expiry or zero-stock filter.
    ''' </summary>
    Public Function IT_CheckBatch(Optional ByVal SearchVal As String = "", Optional ByVal Mode As String = "", Optional ByVal ItemCode As String = "", Optional ByVal OutletCode As String = "") As DataTable
        Dim AppSettingsObj As New AppSettings
        Dim oBatchTable As New DataTable
        Dim oBatchCmd As New OleDbCommand
        Dim oBatchConnection As New OleDbConnection()
        Dim SqlBatchStr As String = ""
        Dim SqlBatchCmdStr As String = ""
        Try
            'Initialize the objects
            oBatchConnection.ConnectionString = AppSettingsObj.GetConnectionString()
            oBatchConnection.Open()
            oBatchCmd.Connection = oBatchConnection
            ' Row numbers follow batch number across the whole result, including rows from
            ' different outlets.
            SqlBatchStr += "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY Itc_Batchno) lblSlNo, "
            SqlBatchStr += "  Phamedstock.Itc_Docno, "
            SqlBatchStr += "  Phamedstock.Itc_Doctype, "
            SqlBatchStr += "  Phamedstock.Itc_Slno, "
            SqlBatchStr += "  Phamedstock.Su_Code, "
            SqlBatchStr += "  to_char(Itd_Expdate,'dd/MM/yyyy') Itd_Expdate ,"
            SqlBatchStr += "  NVL(Phamedstock.Itn_Qty,0) Itn_Qty , "
            ' Loose stock is rounded to two places but has no NVL, so a null stays null, unlike
            ' Itn_Qty.
            SqlBatchStr += "  round( Phamedstock.Itn_Loose,2) Itn_loose, "
            SqlBatchStr += "  NVL(Phamedstock.Itc_Purtype,'N') Itc_Purtype , "
            SqlBatchStr += "  NVL(Phamedstock.Itn_Prate,0) Itn_Prate, "
            SqlBatchStr += "  NVL(Phamedstock.Itn_Mrp, 0) Itn_Mrp , "
            SqlBatchStr += "  DECODE(NVL(Phamedstock.Itn_Strip,1),0,1,NVL(Phamedstock.Itn_Strip,1)) Itn_Strip, "
            SqlBatchStr += "  DECODE(NVL(Phamedstock.Itn_Pack,1),0,1,NVL(Phamedstock.Itn_Pack,1)) Itn_Pack , "
            SqlBatchStr += "  Phamedstock.Tx_Code, "
            SqlBatchStr += "  NVL(Phamedstock.Itn_Originalmrp,0) Itn_Originalmrp, "
            SqlBatchStr += "  NVL(Phamedstock.Itc_Mrptype,'N') Itc_Mrptype, "
            SqlBatchStr += "  Phamedstock.Itc_Batchno Batch, nvl(phamedstock.itc_purtype,'N') itc_purtype, to_char(phamedstock.itd_docdt,'dd/mm/yyyy') itd_docdt ,  "
            SqlBatchStr += "  INITCAP(medcategory.mcc_desc) mcc_desc,  initcap(meddesc.itc_desc) itc_desc ,     "
            SqlBatchStr += "  NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,"
            SqlBatchStr += "  NVL(meddesc.ITN_BREAKQTY,0) ITN_BREAKQTY , "
            ' The med* aliases carry the item master's MRP, rate, type, strip, pack and quantity,
            ' alongside the batch's own values of the same kind.
            SqlBatchStr += "  medcategory.mc_code ,meddesc.it_code  , NVL(meddesc.itn_mrp,0) medMrp,  nvl(meddesc.ITN_LPRATE,0) medprate ,   "
            SqlBatchStr += "  NVL(meddesc.itc_mrptype,'N') medmrptype , NVL(meddesc.ITC_PURTYPE,'N') medpurtype ,DECODE(NVL(meddesc.Itn_Strip,1),0,1,NVL(meddesc.Itn_Strip,1)) meditnstrip ,DECODE(NVL(meddesc.itn_pack,1),0,1,NVL(meddesc.itn_pack,1)) meditnpack ,NVL(meddesc.itn_qty,0) meditnqty,  "
            SqlBatchStr += "  TAX.TXN_SALPER ,nvl(medcategory.mcc_batchrqd,'Y') mcc_batchrqd, meddesc.tx_code  MedtxCode,  "
            SqlBatchStr += "  NVL(PHAMEDDETL.ITN_QOH,0) ITN_QOH,NVL(PHAMEDDETL.ITN_LOSSE,0) ITN_LOSSE,  "
            SqlBatchStr += "  OUTLET.OU_CODE,INITCAP(OUTLET.OUC_DESC) OUC_DESC,INITCAP(SUPPLIER.SUC_NAME) SUC_NAME,  "
            ' In central-hospital mode CLINIC is the outlet's own hospital, looked up through
            ' OUC_MHCODE. Otherwise it is HOC_NAME from HOSPITAL.
            If GetHospitalSettings().CentralHospital Then
                SqlBatchStr += " ( SELECT INITCAP(MHC_DESC) FROM MULTIHOSPITAL WHERE MH_CODE=OUTLET.OUC_MHCODE )  "
            Else
                SqlBatchStr += " ( SELECT INITCAP(HOC_NAME) FROM HOSPITAL )  "
            End If
            SqlBatchStr += "  CLINIC "
            SqlBatchStr += "  FROM Phamedstock, meddesc,medcategory,tax,PHAMEDDETL,OUTLET,SUPPLIER "
            SqlBatchStr += "  WHERE PHAMEDSTOCK.IT_CODE =PHAMEDDETL.IT_CODE "
            SqlBatchStr += "  AND PHAMEDSTOCK.OU_CODE =PHAMEDDETL.OU_CODE "
            SqlBatchStr += "  AND meddesc.it_code = phamedstock.it_code "
            SqlBatchStr += "  AND medcategory.mc_code = meddesc.mc_code "
            ' Tax and supplier are outer joins, so batches without a tax or supplier row are kept
            ' with null values.
            SqlBatchStr += "  and phamedstock.tx_code  = tax.tx_code(+)   "
            SqlBatchStr += "  and Phamedstock.Ou_Code=OUTLET.OU_CODE  "
            SqlBatchStr += "  and PHAMEDSTOCK.SU_CODE=SUPPLIER.SU_CODE(+)  "
            ' The outlet marker, when present, always comes before the item marker, and both come
            ' before the batch marker. The values are added in that same order.
            If OutletCode.Length > 0 Then
                SqlBatchStr += "   and Phamedstock.Ou_Code = ?  "
                oBatchCmd.Parameters.AddWithValue("?", OutletCode)
            End If
            If ItemCode.Length > 0 Then
                SqlBatchStr += "   and meddesc.it_Code=? "
                oBatchCmd.Parameters.AddWithValue("?", ItemCode)
            End If
            If SearchVal <> "" Then
                ' An empty Mode matches the batch number exactly, and any Mode matches it as a
                ' substring. For example, "b12" with Mode "" finds only "B12", while with Mode "L"
                ' it also finds "XB12".
                If Mode.Length = 0 Then
                    SqlBatchStr += " AND UPPER(PHAMEDSTOCK.ITC_BATCHNO) =?"
                    oBatchCmd.Parameters.AddWithValue("?", SearchVal.ToUpper())
                Else
                    SqlBatchStr += " AND UPPER(PHAMEDSTOCK.ITC_BATCHNO) LIKE '%' || ? || '%'"
                    oBatchCmd.Parameters.AddWithValue("?", SearchVal.ToUpper())
                End If
            End If
            oBatchCmd.CommandText = SqlBatchStr
            Using oBatchOpenReader As OleDbDataReader = oBatchCmd.ExecuteReader()
                oBatchTable.Load(oBatchOpenReader)
            End Using
            oBatchConnection.Close()
            Return oBatchTable
        Catch ex As System.Exception
            ' Any failure is logged with the request URL and returns Nothing, so callers must
            ' check for Nothing rather than for an empty table.
            AppSettingsObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            'Destroy the objects
            oBatchCmd.Dispose()
            oBatchConnection.Dispose()
        End Try
    End Function

End Class
