' Builds Oracle queries as text, runs them over OleDb and returns the rows as DataTables for
' indent screens. There are three queries: items under a chosen reorder level for an outlet or a
' store, a medicine search list for one store, and batch price rows for one item. Each method
' opens its own connection from AppSettings, loads the whole reader into a table and disposes the
' command and connection in Finally. When GetHospitalSettings reports a central hospital, rows are
' limited to a branch code taken from session HoCode, or from MhCode where the reorder query is
' given one. Errors are logged through SaveTextToFile instead of being rethrown.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings

Partial Public Class IndentDAL

#Region "Indent DAL"
    ''' <summary>
    ''' No return type is declared, so the result is Object: a DataTable on success, or the
    ''' exception message string after a failure, so callers must check the type. ReqType P lists
    ''' pharmacy outlet items and S lists store items. With any other ReqType, sSql is never
    ''' assigned, the command has no text to run, and the call ends in the Catch block.
    ''' </summary>
    Public Function GetReorderLevelItem(ByVal ReqType As String, ByVal ReorderLevel As String, ByVal OuCode As String, ByVal StPhCode As String, ByVal MhCode As String, Optional ByVal sCategoryCode As String = "")
        Dim tx As OleDbTransaction
        Dim sSql As String
        Dim dtGetReoderList As DataTable
        Dim objCmd As OleDbCommand = New OleDbCommand()
        Dim dbConn As OleDbConnection = New OleDbConnection()
        Dim AppSet As AppSettings = New AppSettings()
        dtGetReoderList = New DataTable
        Dim bCentralHospital As Boolean
        Try
            dbConn.ConnectionString = AppSet.GetConnectionString()
            dbConn.Open()
            objCmd.Connection = dbConn
            ' The central hospital flag is read once here and decides every branch filter in both
            ' query shapes below.
            bCentralHospital = GetHospitalSettings().CentralHospital

            ' Nothing becomes an empty string first so Replace cannot fail, and quotes are doubled
            ' so each value stays inside its SQL literal, for example O'K becomes O''K. ReqType is
            ' not quoted because it is only compared, and sCategoryCode is bound as a parameter.
            ReorderLevel = If(ReorderLevel, "").Replace("'", "''")
            OuCode = If(OuCode, "").Replace("'", "''")
            StPhCode = If(StPhCode, "").Replace("'", "''")
            MhCode = If(MhCode, "").Replace("'", "''")

            If bCentralHospital = False AndAlso MhCode = "" Then
                MhCode = ""
            End If

            ' In outlet mode every stock figure comes from the outlet's PHAMEDDETL rows, so OQOH
            ' and QOH carry the same value.
            If ReqType = "P" Then

                sSql = " SELECT ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) ITEMSLNO, "
                sSql += "  '' DBSERIALNO, "
                sSql += "  'N' ITEMCANCEL, "
                sSql += "  ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) ITEMORDER, "
                sSql += "  ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) SLNO, "
                sSql += "  MEDDESC.IT_CODE MEDCODE, "
                sSql += "  MEDDESC.ITC_ALIAS MEDALIAS, "
                sSql += "  MEDCATEGORY.MC_CODE MEDCATCODE, "
                sSql += "  MEDCATEGORY.MCC_DESC MEDCATNAME, "
                sSql += "  MEDDESC.ITC_DESC MEDNAME, "
                ' A null or zero strip count becomes 1, so MEDSTRIPS is never zero.
                sSql += " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
                ' BOX is pack times strip after the same null or zero to 1 rule, for example pack
                ' 10 and strip 15 give 150, and pack 0 with strip 15 gives 15.
                sSql += " (DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)))*"
                sSql += " (DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1))) BOX,"
                sSql += " 'N' UNIT,"
                ' MIN, MED and MAX choose the matching level column. Any other ReorderLevel gives
                ' 0 here and an empty label in REORDERLEVEL and REMARKS1.
                sSql = sSql & "  DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0) UNITQTY, "
                ' In outlet mode REOQTY is the stored reorder quantity as it stands, or 0 when it
                ' is null.
                sSql = sSql & "  DECODE('" & ReorderLevel & "','MIN','Minimum','MED','Medium','MAX','Maximum','') REORDERLEVEL,NVL(OUTSTOCK.ITN_REORDERQTY,0) REOQTY,"
                sSql = sSql & "  DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0) REOLEVEL, "
                sSql = sSql & "  DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0) QTY, "
                sSql += "  UOM.UNC_ALIAS UOM, "
                sSql = sSql & "  DECODE('" & ReorderLevel & "','MIN','Minimum Reorder Level','MED','Medium Reorder Level','MAX','Maximum Reorder Level','') REMARKS1, "
                sSql += "  '' REMARKS, "
                sSql += "  NVL(MEDDESC.ITC_ASSESTITEM,'N') ASSET, "
                sSql += "  NVL(OUTSTOCK.ITN_QOH,0) OQOH, "
                sSql += "  NVL(OUTSTOCK.ITN_QOH,0) QOH "
                sSql += "  FROM MEDDESC,TAX,MEDCATEGORY,PHAMEDDETL,PHARMACY,UOM, "
                ' OUTSTOCK holds the outlet's own stock row per item, limited to OuCode.
                sSql += "  ( SELECT IT_CODE, OU_CODE, ITN_QOH,ITN_REMINLVL,ITN_REMEDLVL,ITN_REMAXLVL,ITN_MINQTY,ITN_MAXQTY,ITN_LOSSE,ITN_REORDERQTY FROM PHAMEDDETL "
                sSql = sSql & "    WHERE PHAMEDDETL.OU_CODE='" & OuCode & "' "
                If bCentralHospital = True Then
                    ' For a central hospital the stock rows come from the session branch, whatever
                    ' MhCode says.
                    sSql = sSql & " AND PHAMEDDETL.PHC_MHCODE = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'"
                End If
                sSql += "  ) OUTSTOCK "
                sSql += " WHERE TAX.TX_CODE               = MEDDESC.TX_CODE "
                sSql += " AND MEDCATEGORY.MC_CODE         = MEDDESC.MC_CODE "
                sSql += " AND UOM.UN_CODE                 = MEDDESC.UN_CODE "
                sSql += " AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
                sSql += " AND NVL(MEDDESC.ITC_BLOCK,'N')  = 'N' "
                ' These are inner joins, so only items with a PHAMEDDETL row at an outlet of
                ' pharmacy StPhCode are listed.
                sSql += " AND MEDDESC.IT_CODE             =PHAMEDDETL.IT_CODE "
                sSql += " AND PHAMEDDETL.OU_CODE          =PHARMACY.OU_CODE "
                sSql += " AND OUTSTOCK.IT_CODE            =PHAMEDDETL.IT_CODE "
                sSql = sSql & " AND PHARMACY.PH_CODE = '" & StPhCode & "'"
                If sCategoryCode <> "" Then
                    ' The single parameter makes IN (?) match only a category code equal to the
                    ' whole sCategoryCode string.
                    sSql = sSql & " And Medcategory.Mc_Code In (?)"
                    objCmd.Parameters.AddWithValue("?", sCategoryCode)
                End If
                ' An item is kept only while stock on hand is below the chosen level, for example
                ' MIN level 40 keeps QOH 25 and drops QOH 40. An unknown ReorderLevel adds no
                ' filter, so every matching item is listed.
                If ReorderLevel = "MIN" Then
                    sSql += "  AND  NVL(OUTSTOCK.ITN_QOH,0) < NVL(OUTSTOCK.ITN_REMINLVL,0) "
                ElseIf ReorderLevel = "MED" Then
                    sSql += "  AND  NVL(OUTSTOCK.ITN_QOH,0) < NVL(OUTSTOCK.ITN_REMEDLVL,0) "
                ElseIf ReorderLevel = "MAX" Then
                    sSql += "  AND  NVL(OUTSTOCK.ITN_QOH,0) < NVL(OUTSTOCK.ITN_REMAXLVL,0) "
                End If

                ' The outer PHAMEDDETL rows use MhCode when it is given and fall back to session
                ' HoCode otherwise.
                If bCentralHospital = True Then
                    If MhCode.Trim.Length > 0 Then
                        sSql = sSql & " AND PHAMEDDETL.PHC_MHCODE = '" & MhCode.Trim & "'"
                    Else
                        sSql = sSql & " AND PHAMEDDETL.PHC_MHCODE = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'"
                    End If
                End If

                ' With the ZeroStock outlet setting on, items with no quantity on hand at the
                ' outlet are also left out.
                If GetOutletSettings("", "").ZeroStock = True Then
                    sSql += " AND NVL(PHAMEDDETL.ITN_QOH,0) >0  "
                End If

                sSql = sSql & " ORDER BY MEDDESC.ITC_DESC ASC"

            ElseIf ReqType = "S" Then

                ' In store mode the list is driven by MEDSTORE rows of store StPhCode. Outlet
                ' levels come from OUTSTOCK and the stock on hand from STORESTOCK.
                sSql = " SELECT ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) ITEMSLNO, "
                sSql += "   '' DBSERIALNO,'N' ITEMCANCEL, "
                sSql += "   ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) ITEMORDER, "
                sSql += "   ROW_NUMBER () OVER ( ORDER BY INITCAP(ITC_DESC) ASC ) SLNO, "
                sSql += "   MEDDESC.IT_CODE MEDCODE,   MEDDESC.ITC_ALIAS MEDALIAS,MEDCATEGORY.MC_CODE MEDCATCODE, "
                sSql += "   MEDCATEGORY.MCC_DESC MEDCATNAME,   MEDDESC.ITC_DESC MEDNAME,"
                sSql = sSql & "   DECODE('" & ReorderLevel & "','MIN','Minimum','MED','Medium','MAX','Maximum','') REORDERLEVEL,"
                ' When no reorder quantity is stored, REOQTY is the shortfall level minus outlet
                ' stock, for example MAX level 100 with QOH 30 gives 70. A stored nonzero quantity
                ' is used as it stands.
                sSql = sSql & " DECODE(NVL(OUTSTOCK.ITN_REORDERQTY,0),0,DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0)- NVL(OUTSTOCK.ITN_QOH,0),NVL(OUTSTOCK.ITN_REORDERQTY,0)) REOQTY,"
                sSql = sSql & "   DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0) REOLEVEL, "
                sSql = sSql & "   DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0) QTY, "
                sSql += "   UOM.UNC_ALIAS UOM, "
                sSql = sSql & "   DECODE('" & ReorderLevel & "','MIN','Minimum Reorder Level','MED','Medium Reorder Level','MAX','Maximum Reorder Level','') REMARKS1, "
                sSql += "  '' REMARKS, "
                sSql += "   NVL(MEDDESC.ITC_ASSESTITEM,'N') ASSET,   NVL(OUTSTOCK.ITN_QOH,0) OQOH, "
                ' QOH is the store's stock and OQOH is the outlet's stock, so the screen can show
                ' both.
                sSql += "   NVL(STORESTOCK.ITN_QOH,0) QOH,  "
                sSql += " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
                sSql += " (DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)))*"
                sSql += " (DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1))) BOX,"
                sSql += " 'N' UNIT,"
                sSql = sSql & "   DECODE('" & ReorderLevel & "','MIN',NVL(OUTSTOCK.ITN_REMINLVL,0),'MED',NVL(OUTSTOCK.ITN_REMEDLVL,0),'MAX',NVL(OUTSTOCK.ITN_REMAXLVL,0),0) UNITQTY "
                sSql += "   FROM MEDDESC,TAX,MEDCATEGORY,MEDSTORE,UOM,"
                ' Without a central hospital this subquery has no WHERE and reads store stock for
                ' every branch.
                sSql += "    (  SELECT NVL(PSTMEDDETL.ITN_QOH,0) ITN_QOH ,IT_CODE,ST_CODE FROM PSTMEDDETL   "
                If bCentralHospital = True Then
                    If MhCode.Trim.Length > 0 Then
                        sSql = sSql & " WHERE PSC_MHCODE= '" & MhCode.Trim & "'"
                    Else
                        sSql = sSql & " WHERE PSC_MHCODE= '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'"
                    End If

                End If
                sSql += "    ) STORESTOCK,"
                sSql += "    (    SELECT IT_CODE, OU_CODE, ITN_QOH,ITN_REMINLVL,ITN_REMEDLVL,ITN_REMAXLVL,ITN_MINQTY,ITN_MAXQTY,ITN_LOSSE,ITN_REORDERQTY FROM PHAMEDDETL "
                sSql = sSql & "         WHERE PHAMEDDETL.OU_CODE='" & OuCode & "' "
                If bCentralHospital = True Then
                    ' The outlet rows here always use session HoCode, even when MhCode names
                    ' another branch.
                    sSql = sSql & " AND PHAMEDDETL.PHC_MHCODE ='" & HttpContext.Current.Session("HoCode").ToString.Trim & "' "
                End If
                sSql += "    ) OUTSTOCK "
                sSql += "    WHERE TAX.TX_CODE = MEDDESC.TX_CODE"
                sSql += "    AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                sSql += "    AND UOM.UN_CODE=MEDDESC.UN_CODE "
                sSql += "    AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
                sSql += "    AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
                sSql += "    AND MEDDESC.IT_CODE=MEDSTORE.IT_CODE "
                sSql += "    AND STORESTOCK.IT_CODE=MEDSTORE.IT_CODE  "
                sSql += "    AND STORESTOCK.ST_CODE=MEDSTORE.ST_CODE  "
                ' The (+) keeps store items that have no outlet row. With MIN, MED or MAX chosen,
                ' such items compare 0 < 0 and drop out, so they only stay when no level filter
                ' applies.
                sSql += "    AND MEDSTORE.IT_CODE=OUTSTOCK.IT_CODE(+)"
                sSql = sSql & "    AND MEDSTORE.ST_CODE = '" & StPhCode & "'"
                If sCategoryCode <> "" Then
                    sSql = sSql & " And Medcategory.Mc_Code In (?)"
                    objCmd.Parameters.AddWithValue("?", sCategoryCode)
                End If
                If ReorderLevel = "MIN" Then
                    sSql += "    AND NVL(OUTSTOCK.ITN_QOH,0) < NVL(OUTSTOCK.ITN_REMINLVL,0) "
                ElseIf ReorderLevel = "MED" Then
                    sSql += "    AND NVL(OUTSTOCK.ITN_QOH,0) < NVL(OUTSTOCK.ITN_REMEDLVL,0) "
                ElseIf ReorderLevel = "MAX" Then
                    sSql += "    AND NVL(OUTSTOCK.ITN_QOH,0) < NVL(OUTSTOCK.ITN_REMAXLVL,0) "
                End If

                ' With the OutletItemReq setting on, only items that have a stock row at outlet
                ' OuCode are offered.
                If GetOutletSettings("", "").OutletItemReq Then
                    sSql += " AND MEDDESC.IT_CODE IN ( "
                    sSql += " SELECT IT_CODE FROM  PHAMEDDETL  "
                    sSql = sSql & "     WHERE PHAMEDDETL.OU_CODE = '" & OuCode & "' "
                    If bCentralHospital = True Then
                        sSql = sSql & " AND PHAMEDDETL.PHC_MHCODE = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "' "
                    End If
                    sSql += " ) "
                End If
                sSql += " ORDER BY MEDDESC.ITC_DESC ASC "


            End If

            ' Parameters were added in the same order as their ? markers, which OleDb requires
            ' because it binds by position.
            objCmd.CommandText = sSql
            Using dbRead As OleDbDataReader = objCmd.ExecuteReader()
                dtGetReoderList.Load(dbRead)
            End Using
            Return dtGetReoderList
        Catch ex As Exception
            ' The log entry holds the class, method, message and request URL. Then the message
            ' text is returned in place of a table.
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If tx IsNot Nothing Then tx.Rollback()
            Return ex.Message
        Finally
            objCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most 50 items stocked in one store, optionally limited to a category and a search
    ''' word, sorted by description, or Nothing after logging a failure.
    ''' </summary>
    Public Function GetMedList(ByVal sword As String, ByVal Store As String, Optional ByVal mc_code As String = "") As DataTable

        Dim AppSet As AppSettings = New AppSettings()

        Dim dbRead As OleDbDataReader
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dbConn As OleDbConnection = New OleDbConnection()
        Dim sCondition As String = ""

        Try
            dbConn.ConnectionString = AppSet.GetConnectionString()
            dbConn.Open()
            sClinicalUser = AppSet.GetClinicalUser()
            dbCmd.Connection = dbConn

            ' Nothing becomes an empty string and quotes are doubled before the values are placed
            ' in literals, and an empty mc_code or sword then skips its filter.
            Store = If(Store, "").Replace("'", "''")
            mc_code = If(mc_code, "").Replace("'", "''")
            sword = If(sword, "").Replace("'", "''")

            sSql = "SELECT INITCAP(MEDDESC.ITC_DESC) ITC_DESC,MEDDESC.IT_CODE,MEDDESC.ITC_ALIAS,MEDSTORE.ST_CODE,NVL(ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL,  "
            sSql += "INITCAP(MEDCATEGORY.MCC_DESC) MCC_DESC,MEDCATEGORY.MC_CODE,MEDCATEGORY.MCC_ALIAS,MEDDESC.TX_CODE,NVL(TAX.TXN_SALPER,0) TXN_SALPER,INITCAP(TXC_DESC) TXC_DESC "
            ' The joins to STORE and PSTPARAM keep only stores that have a parameter row, and TAX
            ' supplies the sales tax percent per item.
            sSql += "FROM MEDSTORE,MEDDESC,PSTPARAM,STORE,MEDCATEGORY,TAX "
            sSql += "WHERE MEDSTORE.IT_CODE=MEDDESC.IT_CODE "
            sSql += "  AND MEDSTORE.ST_CODE=STORE.ST_CODE "
            sSql += "  AND STORE.ST_CODE=PSTPARAM.ST_CODE "
            sSql += "  AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sSql += "  AND MEDDESC.TX_CODE=TAX.TX_CODE "
            sSql = sSql & "  AND MEDSTORE.ST_CODE= '" & Store & "' "

            If mc_code <> "" Then
                sSql = sSql & "  AND MEDDESC.MC_CODE = '" & mc_code & "' "
            End If

            If sword <> "" Then
                ' The word matches anywhere in the description or the alias, ignoring case, for
                ' example para becomes LIKE '%PARA%'.
                sSql = sSql & " AND ( UPPER(MEDDESC.ITC_DESC) LIKE '%" & sword.ToUpper & "%' OR UPPER(MEDDESC.ITC_ALIAS) LIKE '%" & sword.ToUpper & "%' ) "
            End If

            sSql = sSql & " ORDER BY MEDDESC.ITC_DESC "
            ' Oracle applies ROWNUM before ORDER BY at the same query level, so the sorted query
            ' is wrapped first to make the limit keep the first 50 by description.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            dbCmd.CommandText = sSql
            dbRead = dbCmd.ExecuteReader()
            Using dbRead
                dt.Load(dbRead)
            End Using
            dbConn.Close()
            GetMedList = dt
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the batch rows of one item from both pharmacy and store stock, with tax, cost, MRP and
    ''' sale rate per document line, or Nothing after logging a failure.
    ''' </summary>
    Public Function GetPHSTStockList(ByVal ItCode As String, Optional ByVal sFilter As String = "") As DataTable

        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim AppSet As AppSettings = New AppSettings()
        Dim dbConn As OleDbConnection = New OleDbConnection()
        Dim sSql As String = ""
        Dim bCentralHospital As Boolean

        Try

            dbConn.ConnectionString = AppSet.GetConnectionString()
            dbConn.Open()
            dbCmd.Connection = dbConn
            bCentralHospital = GetHospitalSettings().CentralHospital

            ItCode = If(ItCode, "").Replace("'", "''")

            ' MAX picks one value per group for the non-grouped columns, and RevisedRate is always
            ' 0 for the screen to fill in.
            sSql += "  SELECT "
            sSql += "  DETL.ITC_DOCTYPE,DETL.ITC_DOCNO,DETL.ITC_SLNO,DETL.ITC_BATCHNO,DETL.ITD_DOCDT,DETL.IT_CODE,"
            sSql += "  MAX(INITCAP(TAX.TXC_DESC)) Tax,MAX(DETL.TX_CODE) TX_CODE,"
            sSql += "  INITCAP(MEDDESC.ITC_DESC) Item,DETL.ITC_BATCHNO Batch,MAX(NVL(DETL.ITN_PRATE,0)) CostRate,"
            sSql += "  MAX(NVL(DETL.ITN_ORIGINALMRP,0)) MRP,MAX(NVL(DETL.ITN_MRP,0)) SaleRate,0 RevisedRate FROM "
            sSql += "  ("
            ' Pharmacy and store batches are combined with UNION ALL, so identical rows from both
            ' tables are both kept before grouping.
            sSql += "  SELECT ITC_DOCTYPE,ITC_DOCNO,ITC_SLNO,IT_CODE,ITC_BATCHNO,ITD_DOCDT,ITN_PRATE ITN_PRATE,ITN_MRP ITN_MRP,ITN_ORIGINALMRP ITN_ORIGINALMRP,TX_CODE FROM PHAMEDSTOCK "
            If bCentralHospital = True Then
                ' For a central hospital each source is limited to the session branch by its own
                ' column name, PHC_MHCODE here and PSC_MHCODE below.
                sSql = sSql & " WHERE PHAMEDSTOCK.PHC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim & "'"
            End If

            sSql += "  UNION ALL"
            sSql += "  SELECT ITC_DOCTYPE,ITC_DOCNO,ITC_SLNO,IT_CODE,ITC_BATCHNO,ITD_DOCDT,ITN_PRATE ITN_PRATE,ITN_MRP ITN_MRP,ITN_ORIGINALMRP ITN_ORIGINALMRP,TX_CODE FROM PSTMEDSTOCK "
            If bCentralHospital = True Then
                sSql = sSql & " WHERE PSTMEDSTOCK.PSC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim & "'"
            End If
            sSql += "  ) DETL,TAX,MEDDESC"
            sSql += "  WHERE TAX.TX_CODE=DETL.TX_CODE"
            sSql += "  AND MEDDESC.IT_CODE=DETL.IT_CODE"
            sSql = sSql & " AND MEDDESC.IT_CODE='" & ItCode & "' "

            ' sFilter is appended as raw SQL after the item condition and before GROUP BY, so it
            ' must be complete text that starts with AND and carries its own quoting.
            If Not IsNothing(sFilter) = True AndAlso sFilter.Length > 0 Then
                sSql = sSql & sFilter
            End If

            ' Grouping by document type, number, serial, batch and date gives one row per stock
            ' document line of the item.
            sSql += "  GROUP BY DETL.ITC_DOCTYPE,DETL.ITC_DOCNO,DETL.ITC_SLNO,DETL.ITC_BATCHNO,"
            sSql += "  DETL.ITD_DOCDT,DETL.IT_CODE,MEDDESC.ITC_DESC,DETL.ITC_BATCHNO"
            ' Rows are sorted by description, then batch, then document date, so the batches of
            ' the item appear oldest first within each batch number.
            sSql += "  ORDER BY ITC_DESC,ITC_BATCHNO,ITD_DOCDT"
            dbCmd.CommandText = sSql
            Using dbRead As OleDbDataReader = dbCmd.ExecuteReader()
                dt.Load(dbRead)
            End Using
            dbConn.Close()
            GetPHSTStockList = dt
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try

    End Function

#End Region
End Class
