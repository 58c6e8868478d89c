' Reads pharmacy store data for goods-receipt work through OleDb queries: the next GRN number,
' item and per-store stock details, store-return headers and lines, a supplier's open purchase
' orders with their outstanding lines, and order approvers when a store requires approval. Every
' public method uses the shared _sqlCon and _OleDbCommand in one sequence: set the connection
' string, open, clear parameters, build the SQL while adding '?' parameters, execute, then dispose
' both in Finally. OleDb binds parameters by position, so each AddWithValue must run in the same
' order as its '?' in the text. Errors are logged through _appSetting.SaveTextToFile and the
' method returns Nothing instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Partial Public Class PharmacyStoreDAL
#Region "Get GRN NO"

    ''' <summary>
    ''' Gets the next GRN number by calling the database function GEN_GRNNO with the store code in a
    ''' one-row select from DUAL. StCode is untyped, and a Nothing argument is bound as an empty
    ''' string.
    ''' </summary>
    Public Function getGrnNo(StCode) As String

        Dim sQuery As String = ""
        Dim strGRNNO As String
        Dim dt As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " select GEN_GRNNO(?) from dual "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(StCode, ""))
            Me._OleDbCommand.CommandText = sQuery

            Dim grnNo
            ' ExecuteScalar returns an Object, which the next line converts implicitly to String.
            ' A failed conversion is caught below like any other error, and the method returns
            ' Nothing.
            grnNo = Me._OleDbCommand.ExecuteScalar

            strGRNNO = grnNo


            Return strGRNNO
        Catch ex As Exception
            ' The log entry combines the declaring type, method name, exception message and the
            ' current request's raw URL, so it reads HttpContext.Current. The caller gets only the
            ' Nothing result.
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The shared command and connection are disposed after every call, whether it
            ' succeeded or failed. That is why each method starts by assigning the connection
            ' string and opening the connection again.
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "Get stock details of item"
    ''' <summary>
    ''' Returns the active item master row (ITC_STATUS = 'Y') for one item code, with its category
    ''' and tax descriptions.
    ''' </summary>
    Public Function GetStockDetailsItemDetails(ItemCode As String) As DataTable

        Dim sQuery As String = ""


        Dim StockDetails As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " SELECT MEDDESC.IT_CODE, "
            sQuery += "       MEDDESC.ITC_DESC, "
            sQuery += "       MEDDESC.MC_CODE, "
            sQuery += "       MEDDESC.ITN_MRP, "
            sQuery += "       MEDDESC.ITN_LPRATE, "
            sQuery += "       MEDDESC.TX_CODE, "
            sQuery += "       MEDCATEGORY.MCC_DESC, "
            sQuery += "       TAX.TXC_DESC "
            sQuery += "  FROM MEDDESC, MEDCATEGORY, TAX "
            ' The (+) marks make MEDCATEGORY and TAX Oracle outer joins. An item with no matching
            ' category or tax code still comes back, with MCC_DESC or TXC_DESC null.
            sQuery += " WHERE     MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE(+) "
            sQuery += "       AND MEDDESC.TX_CODE = TAX.TX_CODE(+) "
            sQuery += "       AND ITC_STATUS = 'Y' "
            sQuery += "       AND IT_CODE = ? "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))

            Me._OleDbCommand.CommandText = sQuery

            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                StockDetails.Load(dr)
            End Using

            Return StockDetails
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "Get Stock Details of Item Store"
    ''' <summary>
    ''' Lists the quantity on hand of one item in each store under the given hospital code, only
    ''' where the quantity is above zero, ordered by store code.
    ''' </summary>
    Public Function GetStockDetailsOfItemStore(ItemCode As String, HoCode As String) As DataTable

        Dim sQuery As String = ""

        Dim StockDetails As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " SELECT PSTMEDDETL.IT_CODE, "
            sQuery += "         PSTMEDDETL.ST_CODE, "
            sQuery += "         PSTMEDDETL.ITN_QOH, "
            sQuery += "         PSC_DESC "
            sQuery += "    FROM PSTMEDDETL, PSTPARAM "
            sQuery += "   WHERE     PSTMEDDETL.IT_CODE = ? "
            ' Each parameter is added right after the text holding its '?', which keeps item code
            ' first and hospital code second, as in the query.
            Me._OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sQuery += "         AND PSTMEDDETL.PSC_MHCODE = ? "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            ' The outer join is written from PSTPARAM, but the filters on PSTMEDDETL columns
            ' remove any store without a stock row. Only stores that hold the item come back.
            sQuery += "         AND PSTPARAM.ST_CODE = PSTMEDDETL.ST_CODE(+) "
            sQuery += "         AND PSTMEDDETL.ITN_QOH > 0 "
            sQuery += "ORDER BY PSTMEDDETL.ST_CODE "


            Me._OleDbCommand.CommandText = sQuery

            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                StockDetails.Load(dr)
            End Using

            Return StockDetails
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "Get Store Return Details"
    ''' <summary>
    ''' Reads a store-return header by serial number and store, limited to type 'S'. It adds the
    ''' outlet description and the hospital description, reached through the outlet's hospital code.
    ''' </summary>
    Public Function GetStoreReturnMaster(St_Code As String, smcslno As String) As DataTable

        Dim sQuery As String = ""

        Dim dtStoreReturn As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()


            sQuery = "   SELECT STORERETMAST.OU_CODE, "
            sQuery += "         STORERETMAST.SMC_RETURBY, "
            sQuery += "       do_code, "
            sQuery += "         STORERETMAST.SMC_RECVDBY, "
            sQuery += "         STORERETMAST.SMN_AMOUNT, "
            sQuery += "         STORERETMAST.SMC_CANCEL, "
            sQuery += "         STORERETMAST.US_CODE, "
            sQuery += "       STORERETMAST.SMC_SLNO, "
            sQuery += "       STORERETMAST.SMD_DATE, "
            sQuery += "       STORERETMAST.SM_NO, "
            sQuery += "         STORERETMAST.SMC_FINYEAR, "
            sQuery += "       storeretmast.smc_mark, "
            sQuery += "       storeretmast.smc_type, "
            sQuery += "       storeretmast.ouc_stock, "
            sQuery += "       storeretmast.st_code, "
            sQuery += "       storeretmast.smc_mhcode,OUTLET.OUC_DESC,MULTIHOSPITAL.MHC_DESC,STORERETMAST.SMC_ENTREMARKS "
            sQuery += "  FROM STORERETMAST, OUTLET,MULTIHOSPITAL "
            sQuery += " WHERE    STORERETMAST.OU_CODE = OUTLET.OU_CODE AND  STORERETMAST.SMC_SLNO = ? "
            ' Binding order is the serial number, then the store code, matching the two
            ' placeholders.
            Me._OleDbCommand.Parameters.AddWithValue("?", If(smcslno, ""))
            sQuery += "AND OUTLET.OUC_MHCODE=MULTIHOSPITAL.MH_CODE"
            sQuery += "       AND storeretmast.smc_type = 'S' "
            sQuery += "       AND STORERETMAST.ST_CODE = ? "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(St_Code, ""))

            Me._OleDbCommand.CommandText = sQuery

            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                dtStoreReturn.Load(dr)
            End Using

            Return dtStoreReturn
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "Get Store Return Details for Cancel"
    ''' <summary>
    ''' Returns the lines of one store return under the column aliases of item-entry rows (ITN_QTY,
    ''' ITN_RATE, ITN_TOTAMNT, ITC_BATCH and so on), plus a constant 'N' for ITC_UNIT. The lines are
    ''' joined to item, category and store parameters, and to the source issue where one exists.
    ''' </summary>
    Public Function GetStoreReturnDetailsForCancel(St_Code As String, slNo As String) As DataTable

        Dim sQuery As String = ""

        Dim dtDetails As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " SELECT MEDCATEGORY.MC_CODE, "
            sQuery += "       meddesc.itc_desc ITC_DESC, "
            sQuery += "       sismedmast.si_no SI_NO, "
            sQuery += "       STORERETDETL.ITC_BATCHNO ITC_BATCH, "
            sQuery += "       MEDCATEGORY.MCC_ALIAS MCC_ALIAS, "
            sQuery += "       MEDCATEGORY.MCC_BATCHRQD, "
            sQuery += "       SISMEDMAST.SID_DATE SI_DATE, "
            sQuery += "       STORERETDETL.ITD_EXPDATE ITD_EXPDT,  "
            sQuery += "       STORERETDETL.SDN_QTY ITN_QTY, "
            sQuery += "      'N' ITC_UNIT, "
            sQuery += "      STORERETDETL.ITN_PRATE ITN_RATE, "
            sQuery += "       STORERETDETL.SDN_AMOUNT ITN_TOTAMNT,     "
            sQuery += "       STORERETDETL.ITN_MRP ITN_MRP, "
            sQuery += "     STORERETDETL.ITC_MRPTYPE ITC_MRPTYPE, "
            sQuery += "     STORERETDETL.ITN_PACK ITN_PACK, "
            sQuery += "     STORERETDETL.ITN_STRIP ITN_STRIP, "
            sQuery += "     PSTPARAM.PSC_SIAMT PSC_SIAMT    "
            sQuery += "  FROM STORERETDETL, "
            sQuery += "       MEDCATEGORY, "
            sQuery += "       MEDDESC, "
            sQuery += "       sismedmast, "
            sQuery += "       PSTPARAM "
            sQuery += " WHERE     (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            sQuery += "       AND (MEDDESC.IT_CODE = STORERETDETL.IT_CODE) "
            ' Outer join on sismedmast: a return line with no matching issue serial still appears,
            ' with SI_NO and SI_DATE null.
            sQuery += "       AND storeretdetl.sic_slno = sismedmast.sic_slno(+) "
            sQuery += "  AND  PSTPARAM.ST_CODE =  STORERETDETL.ST_CODE "
            sQuery += "       AND ( (STORERETDETL.SMC_SLNO = ?)) "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(slNo, ""))
            sQuery += "       AND STORERETDETL.sdc_mhcode = ? and STORERETDETL.ST_CODE=? "
            ' Four placeholders bind in this order: return serial, session HoCode, store code,
            ' then HoCode again for PSTPARAM. A missing session value is bound as an empty string.
            Me._OleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            Me._OleDbCommand.Parameters.AddWithValue("?", If(St_Code, ""))
            sQuery += "       AND PSTPARAM.PSC_MHCODE = ?"
            Me._OleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))

            Me._OleDbCommand.CommandText = sQuery

            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                dtDetails.Load(dr)
            End Using

            Return dtDetails
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "GetPendingPurchaseOrderForGRN"
    ''' <summary>
    ''' Lists a supplier's purchase orders for one store in the session hospital that are not
    ''' cancelled, rejected or closed. Each row carries the effective expected delivery date and a
    ''' validity status.
    ''' </summary>
    Public Function GetPendingPurchaseOrderForGRN(StoreCode As String, Optional ByVal MfCode As String = "", Optional ByVal SupplierCode As String = "") As DataTable

        Dim sQuery As String = ""

        Dim dtWorkList As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " SELECT PORDMAST.PO_NO, "
            sQuery += "       PORDMAST.POD_DATE, "

            ' Pod_Edd takes the delivery date from the order's header-level follow-up row
            ' (Poc_Itcode null) with the highest item serial. If there is no such row, NVL falls
            ' back to the date on PORDMAST. The scalar subquery needs that highest serial to match
            ' a single row.
            sQuery += "  Nvl((Select Pod_Deldate From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno "
            sQuery += "And Pon_Itemslno = (Select Max(Pon_Itemslno) From Po_Followupdetl "
            sQuery += "Where Poc_Slno = Pordmast.Poc_Slno And Poc_Itcode Is Null)), Pordmast.Pod_Edd) Pod_Edd,"

            sQuery += "       PORDMAST.SU_CODE, "
            sQuery += "       PORDMAST.POC_CLOSE, "
            sQuery += "       PORDMAST.POC_SLNO, "
            sQuery += "       NVL (PO_APPR_USR, '') PO_APPR_USR, "
            sQuery += "       supplier.SUC_NAME, NVL(PORDMAST.POC_IGSTBILL,'N')POC_IGSTBILL,"
            ' Expiry is built from days left = TRUNC(validity) - TRUNC(today): a negative value
            ' gives 'Expired', zero gives 'N', and a positive value gives the count. A null
            ' validity maps to 0, so it also gives 'N', because Oracle treats '' as null and
            ' DECODE matches nulls. Example: valid until three days from today gives 3, and valid
            ' until yesterday gives 'Expired'.
            sQuery += "        DECODE ( SIGN ( DECODE (NVL (POD_VALIDUPTO, ''), '', 0, TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE))), -1, 'Expired', 0, 'N', TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE)) Expiry "
            sQuery += "  FROM PORDMAST, supplier "
            sQuery += "  WHERE     (PORDMAST.SU_CODE = ?) "
            ' Binding order is supplier code, then session HoCode, then store code.
            Me._OleDbCommand.Parameters.AddWithValue("?", If(SupplierCode, ""))
            ' NVL to 'N' makes a null flag count as open, so orders whose cancel, reject or close
            ' flags are unset are kept.
            sQuery += "       AND NVL(poc_cancel,'N') ='N' "
            sQuery += "   AND  NVL(POC_REJECTED,'N')='N'  "
            sQuery += "       AND NVL(poc_close,'N') ='N' "
            sQuery += "       AND supplier.su_code = PORDMAST.SU_CODE  and PORDMAST.POC_MHCODE=?"
            Me._OleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            sQuery += "       AND st_code = ? "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            sQuery += " ORDER BY PO_NO,POD_DATE     "

            Me._OleDbCommand.CommandText = sQuery

            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                dtWorkList.Load(dr)
            End Using

            Return dtWorkList
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "GetPendingPurchaseOrderItemsByPocSlNo"
    ''' <summary>
    ''' Returns the outstanding lines of one or more purchase orders for a store in the session
    ''' hospital. Each line carries item, tax and category data, with balances expressed in the
    ''' order's unit.
    ''' </summary>
    Public Function GetPendingPurchaseOrderItemsByPocSlNo(StoreCode As String, PocSlno As String) As DataTable

        Dim sQuery As String = ""


        Dim dtWorkList As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " SELECT PORDDETL.PO_NO,  PORDDETL.POD_DATE, "
            sQuery += "         PORDDETL.POC_SLNO,  PORDDETL.IT_CODE, "
            sQuery += "         PORDDETL.PDN_QTY,    PORDDETL.PDN_FREE, "
            sQuery += "         PORDDETL.PDN_RATE,  PORDDETL.PDN_MRP, "
            sQuery += "         PORDDETL.PDN_DISPER,PORDDETL.PDN_VALUE, "
            sQuery += "         PORDDETL.PDN_DISAMT, PORDDETL.PDN_SUPQTY, "
            sQuery += "         PORDDETL.PDN_SUPFRQTY, PORDDETL.POC_CANCEL, "
            sQuery += "         PORDDETL.TX_CODE, MEDDESC.TX_CODE, "
            sQuery += "         MEDDESC.ITN_LPRATE, MEDDESC.ITN_MRPACK, "
            sQuery += "         MEDDESC.ITN_MRP, "
            ' Pack and strip come from the order line unless it holds null or zero, in which case
            ' the item master values are used.
            sQuery += "          DECODE (NVL (porddetl.poN_pack, 0), "
            sQuery += "                 0, meddesc.itn_pack, porddetl.poN_pack) itn_pack, "

            sQuery += "         DECODE (NVL (porddetl.ITN_strip, 0), "
            sQuery += "           0, meddesc.ITN_strip, porddetl.itN_strip) ITN_strip, "

            sQuery += "         MEDDESC.ITc_mrptype,  MEDDESC.ITc_purtype, "
            sQuery += "         MEDDESC.ITc_fretype,   NVL (TAX.TXN_PURPER, 0) TXN_PURPER, "
            ' TXN_MRPPER is the tax's MRP percentage only when TXC_purtaxcalforMRP holds a value
            ' other than 'N'. Otherwise it is 0.
            sQuery += "         DECODE (NVL (TAX.TXC_purtaxcalforMRP, 'N'), "
            sQuery += "                 'N', 0, NVL (TAX.txn_mrpper, 0))TXN_MRPPER, "
            sQuery += "         TAX.TX_CODE, medcategory.mcc_batchrqd, "
            sQuery += "         MEDDESC.ITN_ORIGINALMRP, PORDDETL.ITc_purtype, "
            sQuery += "         PORDDETL.ITc_fretype, NVL (itn_margin, 0) itn_margin, "
            sQuery += "         ITC_MRPLESS_STOCKVAL, ITC_MARGINREQUIRED, "
            sQuery += "         NVL (PON_ACTQTY, 0) PON_ACTQTY,  NVL (PON_ACTFREE, 0) PON_ACTFREE, "
            sQuery += "         PORDDETL.pdn_originalmrp, NVL (PORDDETL.poc_taxonmrp, 'N') poc_taxonmrp, "
            ' bal_QTY is the ordered quantity minus the supplied quantity, converted by purchase
            ' type. Type 'N' (or null) uses the supplied quantity as is, 'B' divides it by pack
            ' and strip, and 'P' divides it by strip only; a null or zero divisor counts as 1.
            ' Example: type 'B', PDN_QTY 10, pack 10, strip 10 and PDN_SUPQTY 300 give 10 -
            ' 300/10/10 = 7. Any other type gives null.
            sQuery += "         (PORDDETL.PDN_QTY   - DECODE ( "
            sQuery += "               NVL (PORDDETL.ITC_PURTYPE, 'N'), "
            sQuery += "               'N', PORDDETL.PDN_SUPQTY, "
            sQuery += "               'B', PORDDETL.PDN_SUPQTY "
            sQuery += "                    / DECODE (NVL (PORDDETL.PON_PACK, 1), "
            sQuery += "                              0, 1, "
            sQuery += "                              PORDDETL.PON_PACK) "
            sQuery += "                    / DECODE (NVL (PORDDETL.ITN_STRIP, 1), "
            sQuery += "                              0, 1, "
            sQuery += "                              PORDDETL.ITN_STRIP), "
            sQuery += "               'P', PORDDETL.PDN_SUPQTY "
            sQuery += "                    / DECODE (NVL (PORDDETL.ITN_STRIP, 1), "
            sQuery += "                              0, 1, "
            sQuery += "                              PORDDETL.ITN_STRIP))) "
            sQuery += "            bal_QTY, "
            ' bal_FREE applies the same conversion to the free quantity, using ITC_FRETYPE and
            ' PDN_SUPFRQTY.
            sQuery += "         (PORDDETL.PDN_FREE "
            sQuery += "          - DECODE ( "
            sQuery += "               NVL (PORDDETL.ITC_FRETYPE, 'N'), "
            sQuery += "               'N', PORDDETL.PDN_SUPFRQTY, "
            sQuery += "               'B', PORDDETL.PDN_SUPFRQTY "
            sQuery += "                    / DECODE (NVL (PORDDETL.PON_PACK, 0), "
            sQuery += "                              0, 1, "
            sQuery += "                              PORDDETL.PON_PACK) "
            sQuery += "                    / DECODE (NVL (PORDDETL.ITN_STRIP, 1), "
            sQuery += "                              0, 1, "
            sQuery += "                              PORDDETL.ITN_STRIP), "
            sQuery += "               'P', PORDDETL.PDN_SUPFRQTY "
            sQuery += "                    / DECODE (NVL (PORDDETL.ITN_STRIP, 1), "
            sQuery += "                              0, 1, "
            sQuery += "                              PORDDETL.ITN_STRIP))) "
            sQuery += "            bal_FREE, "
            ' SEL, NEWDT and SEARCHTEXT are computed columns: a constant 'N', the order date as
            ' DD/MM/YYYY text, and an empty string.
            sQuery += "         'N' SEL, "
            sQuery += "         TO_CHAR (POD_DATE, 'DD/MM/YYYY') NEWDT, "
            sQuery += "         ITC_DESC, "
            sQuery += "         '' SEARCHTEXT "
            sQuery += "    FROM PORDDETL, "
            sQuery += "         MEDDESC, "
            sQuery += "         TAX, "
            sQuery += "         medcategory "
            sQuery += "   WHERE     (MEDDESC.IT_CODE = PORDDETL.IT_CODE) "
            sQuery += "         AND (TAX.TX_CODE = PORDDETL.TX_CODE) "
            sQuery += "         AND (meddesc.mc_code = medcategory.mc_code) "
            sQuery += "          And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sQuery += "         AND PORDDETL.POC_MHCODE=? AND PORDDETL.ST_CODE=? "
            ' Session HoCode and store code are bound before the list helper runs, because their
            ' placeholders come before the IN list in the text.
            Me._OleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            Me._OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            ' The helper writes one '?' for each order serial and binds each value in turn.
            ' PocSlno must be joined with "','", so A','B gives two placeholders.
            sQuery += "         AND ( (PORDDETL.POC_SLNO IN (" & AddQuoteCommaInListParameters(PocSlno) & ")) "
            ' A line is kept while its actual quantity or actual free quantity exceeds what was
            ' supplied, with nulls counted as 0. This test compares raw values, without the pack
            ' and strip conversion used for the balances.
            sQuery += "              AND (NVL (PORDDETL.PoN_actQTY, 0) > NVL (PORDDETL.PDN_SUPQTY, 0) "
            sQuery += "                   OR NVL (PORDDETL.PoN_actFREE, 0) > "
            sQuery += "                         NVL (PORDDETL.PDN_SUPFRQTY, 0))) "
            sQuery += "ORDER BY POC_SLNO, PDN_ORDER ASC "

            Me._OleDbCommand.CommandText = sQuery

            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                dtWorkList.Load(dr)
            End Using

            Return dtWorkList
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the approver, order number and serial for the listed purchase orders when the
    ''' store's psc_po_approval flag is 'Y'. When the flag holds anything else, or the store has no
    ''' PSTPARAM row, the Try ends without a Return. The function then returns Nothing, the same
    ''' result as an error.
    ''' </summary>
    Public Function CheckParameterForPOApproval(StoreCode As String, PocSlno As String) As DataTable
        Dim sQuery As String = ""
        Dim Sqlstr As String
        Dim dtWorkList As New DataTable
        Try

            Me._sqlCon.ConnectionString = _appSetting.GetConnectionString
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            Me._OleDbCommand.Parameters.Clear()

            sQuery = " SELECT NVL (psc_po_approval, 'N') "
            sQuery += "  FROM pstparam "
            sQuery += " WHERE st_code = ? "
            Me._OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            Me._OleDbCommand.CommandText = sQuery
            ' ExecuteScalar returns Nothing when no row exists. VB string comparison treats
            ' Nothing as empty, so that case fails the 'Y' test.
            Sqlstr = Me._OleDbCommand.ExecuteScalar
            If Sqlstr = "Y" Then

                ' Clearing drops the first query's store-code parameter. Without this, the second
                ' query's first '?' would bind that leftover value.
                Me._OleDbCommand.Parameters.Clear()
                sQuery = " SELECT PORDMAST.PO_APPR_USR, PORDMAST.PO_NO,PORDMAST.POC_SLNO "
                sQuery += "  FROM PORDMAST "
                sQuery += " WHERE PORDMAST.POC_SLNO IN "
                sQuery += "          (" & AddQuoteCommaInListParameters(PocSlno) & ") "
                sQuery += "       AND PORDMAST.ST_CODE = ? "
                ' Binding order here is the list values, then store code, then session HoCode,
                ' matching the placeholders in the text.
                Me._OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
                sQuery += "       AND PORDMAST.POC_MHCODE = ? "
                Me._OleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))

                Me._OleDbCommand.CommandText = sQuery

                Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader
                    dtWorkList.Load(dr)
                End Using

                Return dtWorkList
            End If
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Turns a string of values joined by "','" into a list of '?' placeholders, adding one
    ''' parameter per value to the shared command in order. Example: P1','P2','P3 splits into three
    ''' items and returns ?,?,?. A null or empty input still yields one item, the empty string, and
    ''' so one placeholder. Call it where its placeholders fall in the query, since it appends to
    ''' any parameters already added.
    ''' </summary>
    Private Function AddQuoteCommaInListParameters(values As String) As String
        Dim items As String() = If(values, "").Split(New String() {"','"}, StringSplitOptions.None)
        Dim placeholders As String = ""
        For i As Integer = 0 To items.Length - 1
            If i > 0 Then placeholders &= ","
            placeholders &= "?"
            Me._OleDbCommand.Parameters.AddWithValue("?", items(i))
        Next
        Return placeholders
    End Function
End Class
