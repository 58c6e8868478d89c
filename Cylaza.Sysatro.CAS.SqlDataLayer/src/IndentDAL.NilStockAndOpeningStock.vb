' Reads pharmacy stock data from an Oracle database over OLE DB. It covers four lookups: batches
' of an item that appear in its transaction tables but have no PHAMEDSTOCK row, the items
' registered to a store with summed quantities and value, the earliest monthly closing date of a
' store, and an item's opening stock rows with their current stock. Every method opens its own
' connection from AppSettings. It builds the SQL text step by step, adding positional '?'
' parameters in the same order as their markers, loads the reader into a DataTable and disposes
' the command and connection in Finally. On any exception a method logs the message with the
' request URL through SaveTextToFile and returns Nothing instead of throwing, so callers must
' check for Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class IndentDAL

    ''' <summary>
    ''' Lists the distinct batch lines of one item in one outlet that appear in six source tables
    ''' but have no matching PHAMEDSTOCK row for the same item, store, batch and expiry date,
    ''' numbered by batch. Quantity columns come back as fixed zeros. BackDays is used as a month
    ''' count: with 3, rows dated before ADD_MONTHS(SYSDATE,-3) are dropped from each dated source.
    ''' </summary>
    Public Function GetNillStockBatchList(ByVal ItemCode As String, ByVal OutletCode As String, ByVal BackDays As Integer) As DataTable
        ' A fresh AppSettings and connection are made on every call, so nothing is shared between
        ' calls or methods.
        Dim oAppSetting As AppSettings = New AppSettings()
        Dim dtData As New DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim CentralHospital As Boolean

        Dim sSqlString As String = ""
        Dim sWhere As String = ""
        Try
            oConnection.ConnectionString = oAppSetting.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()

            oCommand.Connection = oConnection

            ' Read once before the SQL is built; when true, six extra markers bound to the
            ' session's HoCode are added (five union branches and the NOT EXISTS), taking the
            ' parameter count from 12 to 18.
            CentralHospital = GetHospitalSettings().CentralHospital


            ' ROW_NUMBER over one constant partition numbers the whole result 1 to n in
            ' batch-number order as LBLSLNO; it sits outside the DISTINCT subquery, so identical
            ' lines from several sources are merged before they are numbered.
            sSqlString = sSqlString & "  select ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY BATCH) LBLSLNO,A.* from (SELECT DISTINCT "
            ' Document and expiry dates are returned as dd/MM/yyyy text, not date values, while
            ' the NOT EXISTS check below still compares the raw expiry dates of the inline view.
            sSqlString = sSqlString & "  A.IT_CODE,  A.ITC_DOCNO, A.ITC_DOCTYPE,TO_CHAR(A.ITD_DOCDT,'dd/MM/yyyy') ITD_DOCDT,A.ITC_SLNO,  A.SU_CODE, "
            sSqlString = sSqlString & "  TO_CHAR(A.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE ,0 ITN_QTY,0 ITN_LOOSE,A.ITC_PURTYPE,  A.ITN_PRATE,  A.ITN_MRP, "
            ' Strip and pack sizes turn null or zero into 1 and keep any other value, for example
            ' null to 1, 0 to 1 and 10 to 10, so these columns are never null or zero; the
            ' item-master sizes below use the same pattern.
            sSqlString = sSqlString & "  DECODE(NVL(A.ITN_STRIP,1),0,1,NVL(A.ITN_STRIP,1)) ITN_STRIP,DECODE(NVL(A.ITN_PACK,1),0,1,NVL(A.ITN_PACK,1))  ITN_PACK, A.TX_CODE,  A.ITN_ORIGINALMRP,  A.ITC_MRPTYPE,A.ITC_BATCHNO BATCH,A.ST_CODE,    "

            sSqlString = sSqlString & "  INITCAP(MEDCATEGORY.MCC_DESC) MCC_DESC, "
            sSqlString = sSqlString & "  INITCAP(MEDDESC.ITC_DESC) ITC_DESC,MEDDESC.ITC_ALIAS ITC_ALIAS, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE, "
            ' A null or zero break quantity from the item master becomes 1.
            sSqlString = sSqlString & "  DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ITN_BREAKQTY, "
            sSqlString = sSqlString & "  MEDCATEGORY.MC_CODE, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITN_MRP,0) MEDMRP, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITN_LPRATE,0) MEDPRATE, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITC_MRPTYPE,'N') MEDMRPTYPE, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITC_PURTYPE,'N') MEDPURTYPE, "
            sSqlString = sSqlString & "  DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDITNSTRIP, "
            sSqlString = sSqlString & "  DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) MEDITNPACK, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITN_QTY,0) MEDITNQTY, "
            sSqlString = sSqlString & "  TAX.TXN_SALPER, "
            sSqlString = sSqlString & "  NVL(MEDCATEGORY.MCC_BATCHRQD,'Y') MCC_BATCHRQD,"
            sSqlString = sSqlString & "  MEDDESC.TX_CODE MEDTXCODE,TAX.TXC_DESC MedTax,"
            ' CSSD counts RECALLEDKITS rows for the same item, batch and document line (number,
            ' type and serial); COUNT(*) already gives 0 when none match.
            sSqlString = sSqlString & "  (SELECT NVL(COUNT(*),0)"
            sSqlString = sSqlString & "  FROM RECALLEDKITS"
            sSqlString = sSqlString & "  WHERE IT_CODE  =A.IT_CODE"
            sSqlString = sSqlString & "  AND ITC_BATCHNO=A.ITC_BATCHNO"
            sSqlString = sSqlString & "  AND ITC_DOCNO  =A.ITC_DOCNO"
            sSqlString = sSqlString & "  AND ITC_DOCTYPE=A.ITC_DOCTYPE"
            sSqlString = sSqlString & "  AND ITC_SLNO   =A.ITC_SLNO"
            sSqlString = sSqlString & "  ) CSSD,"
            ' These stock columns are constant zeros like ITN_QTY and ITN_LOOSE above, so every
            ' returned batch shows no quantity on hand.
            sSqlString = sSqlString & "  0 ITN_QOH,  "
            sSqlString = sSqlString & "  0 ITN_LOSSE,INITCAP(SUC_NAME) SUC_NAME,INITCAP(PSTPARAM.PSC_DESC) PSC_DESC,INITCAP(TXC_DESC) TXC_DESC  "

            ' The inline view A unions the same 17 columns from six tables. UNION ALL matches
            ' columns by position and the outer query reads them under the SISMEDDETL names, so
            ' each branch must keep the column count and order; for example, each table's store
            ' column is read as ST_CODE.
            sSqlString = sSqlString & " FROM ( "
            sSqlString = sSqlString & "  SELECT IT_CODE,    ITC_DOCNO,    ITC_DOCTYPE,    ITD_DOCDT,    ITC_SLNO,    ITC_BATCHNO,    ITD_EXPDATE,"
            sSqlString = sSqlString & "  ST_CODE,    SU_CODE,    ITC_PURTYPE,    ITN_PRATE,    ITC_MRPTYPE,    ITN_MRP,    ITN_STRIP,"
            sSqlString = sSqlString & "  ITN_PACK,    TX_CODE,    ITN_ORIGINALMRP  FROM SISMEDDETL"
            sSqlString = sSqlString & "  WHERE IT_CODE = ? "
            ' OLE DB binds '?' markers by position, not by name, so each AddWithValue must run in
            ' the order its marker appears in the final text; If(...,"") binds an empty string
            ' when the argument is Nothing.
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSqlString = sSqlString & "  AND OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            ' BackDays is written into the text as a number of months rather than bound; with 0
            ' the cutoff is the current moment, so only rows dated from now on remain.
            sSqlString = sSqlString & "  AND SID_DATE >= ADD_MONTHS(SYSDATE,-" & BackDays & ")"
            sSqlString = sSqlString & "  UNION ALL"
            sSqlString = sSqlString & "  SELECT IT_CODE,    ITC_DOCNO,    ITC_DOCTYPE,    ITD_DOCDT,    ITC_SLNO,    ITC_BATCHNO,    ITD_EXPDATE,"
            sSqlString = sSqlString & "  PSC_STCODE,    SU_CODE,    ITC_PURTYPE,    ITN_PRATE,    ITC_MRPTYPE,    ITN_MRP,    ITN_STRIP,"
            ' PHAMEDSTOP supplies its own original MRP column, which keeps the branches
            ' column-compatible.
            sSqlString = sSqlString & "  ITN_PACK,    TX_CODE,    ITN_ORIGINALMRP"
            ' This branch has no date condition, so all PHAMEDSTOP rows for the item and outlet
            ' are included whatever BackDays is.
            sSqlString = sSqlString & "  FROM PHAMEDSTOP"
            sSqlString = sSqlString & "  WHERE IT_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSqlString = sSqlString & "  AND OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            ' Only this branch and the ones after it carry the hospital filter; the SISMEDDETL
            ' branch is never filtered by HoCode.
            If CentralHospital Then
                sSqlString = sSqlString & " AND PHC_MHCODE=? "
                ' Convert.ToString turns a missing session value into an empty string, so the
                ' marker is still bound when HoCode is absent.
                oCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            End If
            sSqlString = sSqlString & "  UNION ALL"
            sSqlString = sSqlString & "  SELECT IT_CODE,    ITC_DOCNO,    ITC_DOCTYPE,    ITD_DOCDT,    ITC_SLNO,    ITC_BATCHNO,    ITD_EXPDATE,"
            sSqlString = sSqlString & "  STK_STCODE,    SU_CODE,    ITC_PURTYPE,    ITN_PRATE,    ITC_MRPTYPE,    ITN_MRP,    ITN_STRIP,"
            sSqlString = sSqlString & "  ITN_PACK,    TX_CODE,    ITN_ORIGINALMRP  "
            sSqlString = sSqlString & "  FROM STKADJPH"
            sSqlString = sSqlString & "  WHERE IT_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSqlString = sSqlString & "  AND OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            sSqlString = sSqlString & "  AND STD_DATE >= ADD_MONTHS(SYSDATE,-" & BackDays & ")"
            If CentralHospital Then
                sSqlString = sSqlString & " AND STC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            End If
            sSqlString = sSqlString & "  UNION ALL"
            sSqlString = sSqlString & "  SELECT IT_CODE,    ITC_DOCNO,    ITC_DOCTYPE,    ITD_DOCDT,    ITC_SLNO,    ITC_BATCHNO,    ITD_EXPDATE,"
            sSqlString = sSqlString & "  DPC_STCODE,    SU_CODE,    ITC_PURTYPE,    ITN_PRATE,    ITC_MRPTYPE,    ITN_MRP,    ITN_STRIP,"
            sSqlString = sSqlString & "  ITN_PACK,    TX_CODE,    ITN_ORIGINALMRP"
            sSqlString = sSqlString & "  FROM DEPTISSUEDETL"
            sSqlString = sSqlString & "  WHERE IT_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSqlString = sSqlString & "  AND OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            sSqlString = sSqlString & "  AND IMD_DATE >= ADD_MONTHS(SYSDATE,-" & BackDays & ")"
            If CentralHospital Then
                sSqlString = sSqlString & " AND IDC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            End If
            sSqlString = sSqlString & "  UNION ALL"
            sSqlString = sSqlString & "  SELECT IT_CODE,    ITC_DOCNO,    ITC_DOCTYPE,    ITD_DOCDT,    ITC_SLNO,    ITC_BATCHNO,    ITD_EXPDATE,"
            sSqlString = sSqlString & "  BMC_STCODE,    SU_CODE,    ITC_PURTYPE,    ITN_PRATE,    ITC_MRPTYPE,    ITN_MRP,    ITN_STRIP,"
            sSqlString = sSqlString & "  ITN_PACK,    TX_CODE,    ITN_ORIGINALMRP"
            sSqlString = sSqlString & "  FROM PBILLDETL"
            sSqlString = sSqlString & "  WHERE IT_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSqlString = sSqlString & "  AND OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            sSqlString = sSqlString & "  AND BMD_DATE >= ADD_MONTHS(SYSDATE,-" & BackDays & ")"
            If CentralHospital Then
                sSqlString = sSqlString & " AND MH_CODE=? "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            End If
            sSqlString = sSqlString & "  UNION ALL"
            sSqlString = sSqlString & "  SELECT IT_CODE,    ITC_DOCNO,    ITC_DOCTYPE,    ITD_DOCDT,    ITC_SLNO,    ITC_BATCHNO,    ITD_EXPDATE,"
            sSqlString = sSqlString & "  DCN_STCODE,    SU_CODE,    ITC_PURTYPE,    ITN_PRATE,    ITC_MRPTYPE,    ITN_MRP,    ITN_STRIP,"
            sSqlString = sSqlString & "  ITN_PACK,    TX_CODE,    ITN_ORIGINALMRP"
            sSqlString = sSqlString & "  FROM DEPTCONSUMPTIONDETL"
            sSqlString = sSqlString & "  WHERE IT_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSqlString = sSqlString & "  AND OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            sSqlString = sSqlString & "  AND DED_DATE >= ADD_MONTHS(SYSDATE,-" & BackDays & ")"
            If CentralHospital Then
                sSqlString = sSqlString & " AND DTC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            End If
            ' Items and categories use inner joins, so a union row whose item has no MEDDESC
            ' entry, or whose category is missing, is dropped. TAX, SUPPLIER and PSTPARAM use
            ' Oracle (+) outer joins, so a missing tax, supplier or store leaves those description
            ' columns null but keeps the row.
            sSqlString = sSqlString & "  ) A,MEDDESC,MEDCATEGORY,TAX,SUPPLIER,PSTPARAM "
            sSqlString = sSqlString & "  WHERE A.IT_CODE=MEDDESC.IT_CODE "
            sSqlString = sSqlString & "  AND A.TX_CODE   = TAX.TX_CODE(+) "
            sSqlString = sSqlString & "  AND A.SU_CODE   = SUPPLIER.SU_CODE(+) "
            sSqlString = sSqlString & "  AND A.ST_CODE   = PSTPARAM.ST_CODE(+) "
            sSqlString = sSqlString & "  AND MEDCATEGORY.MC_CODE   = MEDDESC.MC_CODE "
            ' A batch is kept only when PHAMEDSTOCK has no row with the same item, store, batch
            ' number and expiry date. A batch seen in a bill that still has a stock row is
            ' excluded, and one without a stock row is listed. A null expiry never compares equal,
            ' so such batches are always listed.
            sSqlString = sSqlString & "  AND NOT EXISTS "
            sSqlString = sSqlString & "  ( SELECT *  FROM PHAMEDSTOCK B "
            sSqlString = sSqlString & "    WHERE A.IT_CODE  =B.IT_CODE"
            sSqlString = sSqlString & "      AND A.ST_CODE    =B.PHC_STCODE"
            sSqlString = sSqlString & "      AND A.ITC_BATCHNO=B.ITC_BATCHNO"
            sSqlString = sSqlString & "      AND A.ITD_EXPDATE=B.ITD_EXPDATE  "
            If CentralHospital Then
                ' With a central hospital, the stock lookup is also limited to the session's
                ' hospital, so stock held under another hospital code does not hide a batch.
                sSqlString = sSqlString & " AND B.PHC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            End If
            sSqlString = sSqlString & "   )) A "


            oCommand.CommandText = sSqlString
            ' Load reads every row into the DataTable before Using closes the reader; the
            ' connection is closed only after that.
            Using odr As OleDbDataReader = oCommand.ExecuteReader
                dtData.Load(odr)
            End Using

            oConnection.Close()
            Return dtData

        Catch ex As Exception
            ' Any failure, including a database error from the built SQL, is logged with class,
            ' method, message and request URL, and the method returns Nothing rather than an empty
            ' table.
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Dispose runs on success and on failure; disposing the connection also closes it when
            ' the Try block did not reach Close.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the items registered to an outlet in PHAMEDDETL with their group and category, master
    ''' prices and pack sizes. Each item also gets sums of PHAMEDSTOP quantity, loose quantity and
    ''' value for that outlet. ItCode, McCode and MgCode narrow the list only when they are
    ''' non-empty.
    ''' </summary>
    Public Function GetItemsByStore(ByVal OuCode As String, Optional ByVal ItCode As String = "", Optional ByVal McCode As String = "", Optional ByVal MgCode As String = "") As DataTable
        Dim dtData As New DataTable
        Dim oAppSetting As AppSettings = New AppSettings()
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = oAppSetting.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection
            sSqlString = "SELECT   MEDDESC.IT_CODE, "
            sSqlString = sSqlString & "  MEDGROUP.MG_CODE, "
            sSqlString = sSqlString & "  MEDDESC.MC_CODE, "
            sSqlString = sSqlString & "  MEDGROUP.MGC_DESC MedGroup, "
            sSqlString = sSqlString & "  MEDDESC.ITC_DESC Item,MEDDESC.ITC_ALIAS ALIAS, "
            sSqlString = sSqlString & "  MEDCATEGORY.MCC_alias, "
            sSqlString = sSqlString & "  MEDCATEGORY.MCC_DESC MedCategory, "
            ' Each correlated subquery sums all PHAMEDSTOP rows of the item in the outlet, and NVL
            ' turns the null sum of an item with no rows into 0; each subquery has its own outlet
            ' marker, so OuCode is bound once per subquery.
            sSqlString = sSqlString & "  ( SELECT NVL(SUM(PHAMEDSTOP.ITN_QTY),0) FROM PHAMEDSTOP WHERE PHAMEDSTOP.IT_CODE=MEDDESC.IT_CODE  AND PHAMEDSTOP.OU_CODE=? )   StockQty,  "
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            sSqlString = sSqlString & "  ( SELECT NVL(SUM(PHAMEDSTOP.ITN_LOOSE),0) FROM PHAMEDSTOP WHERE PHAMEDSTOP.IT_CODE=MEDDESC.IT_CODE AND PHAMEDSTOP.OU_CODE=? ) StockLooseQty,  "
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            ' This subquery sums the stock value of the row's item in the store. For example,
            ' rows of 10 x 2.5 and 4 x 5 for the item give 45.
            sSqlString = sSqlString & "  ( SELECT NVL(SUM(PHAMEDSTOP.ITN_QTY*PHAMEDSTOP.ITN_PRATE),0) FROM PHAMEDSTOP WHERE PHAMEDSTOP.IT_CODE=MEDDESC.IT_CODE AND PHAMEDSTOP.OU_CODE=? ) StockValue,  "
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            ' Master strip and pack sizes map null or zero to 1, as in the batch list.
            sSqlString = sSqlString & "  DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP, "
            sSqlString = sSqlString & "  DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITN_LPRATE,0) ITN_LPRATE , "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITN_MRP,0)    ITN_MRP, "
            sSqlString = sSqlString & "  NVL(MEDDESC.ITC_PURTYPE,'N') ITC_PURTYPE, "
            ' Unlike the batch list, a null break quantity stays 0 here instead of becoming 1, and
            ' MRP and original MRP default to 0.
            sSqlString = sSqlString & "  NVL(MEDDESC.ITC_MRPTYPE,'N') ITC_MRPTYPE,PHAMEDDETL.OU_CODE,NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,NVL(ITN_BREAKQTY,0) ITN_BREAKQTY,NVL(MCC_BATCHRQD,'Y') MCC_BATCHRQD,NVL(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP,nvl(MEDDESC.ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL "
            sSqlString = sSqlString & "  FROM MEDCATEGORY,MEDDESC,MEDGROUP,PHAMEDDETL "
            sSqlString = sSqlString & "  WHERE MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sSqlString = sSqlString & "  AND MEDGROUP.MG_CODE=MEDDESC.MG_CODE "
            sSqlString = sSqlString & "  AND PHAMEDDETL.IT_CODE=MEDDESC.IT_CODE "

            ' Each optional filter adds its marker and parameter together in text order: the three
            ' outlet sums, then item, outlet, group, category. For example, with only McCode
            ' given, the bound values are OuCode four times followed by McCode.
            If ItCode.Length > 0 Then
                sSqlString = sSqlString & "  AND PHAMEDDETL.IT_CODE=? "
                oCommand.Parameters.AddWithValue("?", ItCode)
            End If

            ' The outlet filter is always applied, and it sits between the item and group filters
            ' so that parameter order keeps matching the text.
            sSqlString = sSqlString & "  AND PHAMEDDETL.OU_CODE=? "
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))

            If MgCode.Length > 0 Then
                sSqlString = sSqlString & "  AND MEDDESC.MG_CODE=? "
                oCommand.Parameters.AddWithValue("?", MgCode)
            End If

            If McCode.Length > 0 Then
                sSqlString = sSqlString & "  AND MEDDESC.MC_CODE=? "
                oCommand.Parameters.AddWithValue("?", McCode)
            End If

            oCommand.CommandText = sSqlString


            Using odr As OleDbDataReader = oCommand.ExecuteReader
                dtData.Load(odr)
            End Using
            Return dtData
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This method returns without calling Close, so disposing the connection here is what
            ' closes it.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row, one-column table holding the earliest ITD_MONDATE in MONPHACLOSESTOCK for
    ''' the outlet. MIN without GROUP BY always yields a single row, whose value is DBNull when the
    ''' outlet has no closing rows. The column has no alias, so Oracle names it after the
    ''' expression.
    ''' </summary>
    Public Function CheckMonthlyProcessDate(ByVal OuCode As String) As DataTable
        Dim dtData As New DataTable
        Dim oAppSetting As AppSettings = New AppSettings()
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = oAppSetting.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection
            sSqlString = " SELECT MIN(ITD_MONDATE) "
            sSqlString = sSqlString & "  FROM MONPHACLOSESTOCK "
            sSqlString = sSqlString & " WHERE OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))

            oCommand.CommandText = sSqlString


            Using odr As OleDbDataReader = oCommand.ExecuteReader
                dtData.Load(odr)
            End Using
            Return dtData
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the PHAMEDSTOP rows of one item in one outlet with supplier and tax names, unit
    ''' labels, fixed Saved 1 and Removed 0 flags, and the PHAMEDSTOCK quantities of the same
    ''' document line. Supplier and tax are inner joins, so rows whose supplier or tax code has no
    ''' match are left out.
    ''' </summary>
    Public Function GetOpeningStock(ByVal ItemCode As String, ByVal OuCode As String) As DataTable
        Dim dtData As New DataTable
        Dim oAppSetting As AppSettings = New AppSettings()
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = oAppSetting.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection

            sSqlString = " SELECT PHAMEDSTOP.SU_CODE SupplierCode, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_BATCHNO BatchNo, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITD_EXPDATE ExpDate, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITN_QTY Qty, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITN_LOOSE Loose, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_PURTYPE RateUnitID , "
            ' Purchase and MRP unit codes B, N and P map to Box, No and Pack; any other code gives
            ' a null label, while the raw code stays in RateUnitID or MrpUnitID.
            sSqlString = sSqlString & "      ( CASE PHAMEDSTOP.ITC_PURTYPE "
            sSqlString = sSqlString & "           WHEN 'B'  THEN 'Box' "
            sSqlString = sSqlString & "           WHEN 'N'  THEN 'No' "
            sSqlString = sSqlString & "           WHEN 'P'  THEN 'Pack' "
            sSqlString = sSqlString & "        END      ) RateUnit,        "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITN_PRATE Rate, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_MRPTYPE MrpUnitID , "
            sSqlString = sSqlString & "       ( CASE PHAMEDSTOP.ITC_MRPTYPE "
            sSqlString = sSqlString & "         WHEN 'B'  THEN 'Box' "
            sSqlString = sSqlString & "         WHEN 'N'  THEN 'No' "
            sSqlString = sSqlString & "         WHEN 'P'  THEN 'Pack' "
            sSqlString = sSqlString & "         END )  MrpUnit,   "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITN_MRP Mrp, "
            sSqlString = sSqlString & "       PHAMEDSTOP.TX_CODE TaxId, "
            sSqlString = sSqlString & "       DECODE(NVL(PHAMEDSTOP.ITN_STRIP,1),0,1,NVL(PHAMEDSTOP.ITN_STRIP,1)) ITN_STRIP, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_DOCNO, "
            sSqlString = sSqlString & "       DECODE(NVL(PHAMEDSTOP.ITN_PACK,1),0,1,NVL(PHAMEDSTOP.ITN_PACK,1)) ITN_PACK, "
            sSqlString = sSqlString & "       PHAMEDSTOP.IT_CODE , "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITD_DOCDT, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_DOCTYPE, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_SLNO, "
            sSqlString = sSqlString & "       PHAMEDSTOP.ITC_FLAG, "
            sSqlString = sSqlString & "       NVL(PHAMEDSTOP.MCC_BATCHRQD,'Y') MCC_BATCHRQD, "
            sSqlString = sSqlString & "       PHAMEDSTOP.OU_CODE OU_CODE, "
            sSqlString = sSqlString & "       PHAMEDSTOP.PHC_MHCODE MH_CODE, "
            sSqlString = sSqlString & "       PHAMEDSTOP.PSC_STCODE ST_CODE, "
            sSqlString = sSqlString & "       SUPPLIER.SUC_NAME Supplier, "
            sSqlString = sSqlString & "       TAX.TXC_DESC Tax, 1 Saved, 0 Removed,"
            ' STOCKQTY reads the PHAMEDSTOCK quantity of the same item, document number, serial
            ' and type in the outlet, or 0 when there is none. As a scalar subquery it must match
            ' at most one stock row; more than one makes Oracle raise an error, which lands in the
            ' Catch and yields Nothing.
            sSqlString = sSqlString & "   NVL((     SELECT PHAMEDSTOCK.ITN_QTY FROM PHAMEDSTOCK "
            sSqlString = sSqlString & "          WHERE PHAMEDSTOCK.IT_CODE=PHAMEDSTOP.IT_CODE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_DOCNO=PHAMEDSTOP.ITC_DOCNO "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_SLNO=PHAMEDSTOP.ITC_SLNO "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_DOCTYPE=PHAMEDSTOP.ITC_DOCTYPE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.IT_CODE = ?  AND PHAMEDSTOCK.OU_CODE = ? "
            ' Eight markers are bound in all, an item and outlet pair for each of the three
            ' subqueries and for the outer WHERE, added in the order they appear in the text.
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            sSqlString = sSqlString & "   ),0) STOCKQTY, "

            sSqlString = sSqlString & "   NVL((     SELECT PHAMEDSTOCK.ITN_LOOSE FROM PHAMEDSTOCK "
            sSqlString = sSqlString & "          WHERE PHAMEDSTOCK.IT_CODE=PHAMEDSTOP.IT_CODE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_DOCNO=PHAMEDSTOP.ITC_DOCNO "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_SLNO=PHAMEDSTOP.ITC_SLNO "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_DOCTYPE=PHAMEDSTOP.ITC_DOCTYPE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.IT_CODE = ?  AND PHAMEDSTOCK.OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            sSqlString = sSqlString & "   ),0) STOCKLOOSEQTY, "

            ' CHANGE counts stock rows for the same document line whose quantity and loose
            ' quantity both equal the opening values: 1 when the stock still matches, 0 when it
            ' differs or is absent. For example, opening 10 and 0 against stock 7 and 0 gives
            ' STOCKQTY 7 and CHANGE 0.
            sSqlString = sSqlString & "   NVL((     SELECT COUNT(*) FROM PHAMEDSTOCK "
            sSqlString = sSqlString & "          WHERE PHAMEDSTOCK.IT_CODE=PHAMEDSTOP.IT_CODE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_DOCNO=PHAMEDSTOP.ITC_DOCNO "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_SLNO=PHAMEDSTOP.ITC_SLNO "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITC_DOCTYPE=PHAMEDSTOP.ITC_DOCTYPE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITN_LOOSE=PHAMEDSTOP.ITN_LOOSE "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.ITN_QTY=PHAMEDSTOP.ITN_QTY "
            sSqlString = sSqlString & "            AND PHAMEDSTOCK.IT_CODE = ?  AND PHAMEDSTOCK.OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            sSqlString = sSqlString & "   ),0) CHANGE,PHAMEDSTOP.ITN_ORIGINALMRP OrgMrp "
            sSqlString = sSqlString & "   FROM PHAMEDSTOP,SUPPLIER,TAX "
            sSqlString = sSqlString & "  WHERE PHAMEDSTOP.SU_CODE=SUPPLIER.SU_CODE "
            sSqlString = sSqlString & "    AND PHAMEDSTOP.TX_CODE=TAX.TX_CODE "
            sSqlString = sSqlString & "    AND PHAMEDSTOP.IT_CODE = ? AND PHAMEDSTOP.OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            oCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            oCommand.CommandText = sSqlString

            Using odr As OleDbDataReader = oCommand.ExecuteReader
                dtData.Load(odr)
            End Using
            Return dtData
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
