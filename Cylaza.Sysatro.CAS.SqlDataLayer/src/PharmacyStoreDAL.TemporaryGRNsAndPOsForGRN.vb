' Reads purchase and goods-receipt data for a pharmacy store from an Oracle database through OLE
' DB. The methods cover purchase claims in a date range, hospital currency settings, open
' temporary GRN headers and their lines, open purchase orders and their lines, and the store's PO
' approval flag. Every method goes through the same cycle on the shared _sqlCon and _OleDbCommand
' fields: set the connection string, open, attach the command, clear its parameters, build SQL
' whose ? placeholders are bound in the order they appear, load the result, and dispose both
' objects in Finally. The GRC_SLNO and POC_SLNO columns returned by the header queries are the
' keys that the detail methods accept as comma-separated lists. On any exception a method logs the
' error with the current request URL and returns Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.AppSettings.Utility

Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Returns purchase claim headers joined to supplier names for one store, covering whole days
    ''' from DateFrm at 00:00:00 through DateTo at 23:59:59. The newest claim number comes first.
    ''' </summary>
    Public Function GetPurchaseClaimList(ByVal StoreCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal sFilter As String = "") As DataTable
        Dim strsql As String = ""
        Dim dtList As DataTable = New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strsql = "   SELECT purclaimast.PC_NO, "
            strsql += "         SUPPLIER.SUC_NAME, "
            strsql += "         purclaimast.PCN_AMOUNT, "
            strsql += "         purclaimast.pcc_cacr, "
            strsql += "         purclaimast.PCC_CANCEL, "
            strsql += "         (pcd_date)pcd_date, "
            strsql += "         purclaimast.PCC_SLNO "
            strsql += "    FROM purclaimast, SUPPLIER "
            strsql += "   WHERE (SUPPLIER.SU_CODE = purclaimast.SU_CODE) "
            ' InvariantCulture makes "/" come out literally, so the text always matches the
            ' 'dd/MM/yyyy' mask given to TO_DATE, whatever culture the server runs under.
            strsql += "         AND purclaimast.PCD_DATE >=TO_DATE ('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strsql += "         AND purclaimast.PCD_DATE <= TO_DATE ( '" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strsql += "         AND purclaimast.st_code = ? "
            ' Appending "" turns a Nothing store code into an empty string, so the only ? in the
            ' statement always has a bound value.
            _OleDbCommand.Parameters.AddWithValue("?", StoreCode & "")

            ' sFilter is appended as raw SQL after the store condition and before ORDER BY. It has
            ' to supply its own leading AND/OR, and it cannot use ? placeholders, because no
            ' parameters are added for it.
            If Len(Trim(sFilter)) > 0 Then
                strsql = strsql & " " & sFilter
            End If

            strsql += " ORDER BY purclaimast.PC_NO desc,PCD_DATE desc"

            ' Execute the select statement
            _OleDbCommand.CommandText = strsql

            ' DataTable.Load reads every row, and the Using block closes the reader before the
            ' connection is disposed in Finally.
            Using dtrList As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtList.Load(dtrList)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure, while an empty table means no claims matched, so callers
            ' must test for Nothing before reading rows.
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Has no WHERE clause, so the table holds CURRANCY and COINNOTATION from every HOSPITAL row.
    ''' </summary>
    Public Function GetCurrency() As DataTable
        Dim strsql As String = ""
        Dim dtList As DataTable = New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            strsql = " SELECT HOSPITAL.CURRANCY,HOSPITAL.COINNOTATION FROM HOSPITAL"


            ' Execute the select statement
            _OleDbCommand.CommandText = strsql


            Using dtrList As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtList.Load(dtrList)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists GRN headers that are neither closed nor cancelled, each with its supplier name and GST
    ''' flags. Supplier, store and manufacturer filters are optional, and each one applies only when
    ''' it is not blank after trimming.
    ''' </summary>
    Public Function GetTemporaryGRNs(Optional ByVal Supplier As String = "", Optional ByVal Store As String = "", Optional ByVal Manfactr As String = "") As DataTable
        Dim strsql As String = ""
        Dim dtList As DataTable = New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strsql = "SELECT  GRNMAST.GRC_SLNO,    "
            strsql += "GRNMAST.GR_NO,    "
            ' NVL makes a null IGST or GST-supplier flag read as 'N', so callers see only 'Y' or
            ' 'N' for a null.
            strsql += "GRNMAST.GRD_DATE,    nvl(GRNMAST.GRC_IGSTBILL,'N') GRC_IGSTBILL, nvl(GRNMAST.GRC_GSTSUPPLIER,'N') GRC_GSTSUPPLIER, "
            strsql += "GRNMAST.SU_CODE,    "
            strsql += "GRNMAST.US_CODE ,supplier.SUC_NAME "
            strsql += "FROM GRNMAST ,supplier  "
            strsql += "WHERE   "
            ' Each non-blank filter appends "column = ? AND" and adds its parameter at once, which
            ' keeps the bindings in placeholder order. For example, Supplier "S1", a blank Store
            ' and Manfactr "M1" bind S1 and then M1. The trailing AND is always completed by the
            ' fixed conditions that follow.
            If Len(Trim(Supplier)) > 0 Then
                strsql += "GRNMAST.SU_CODE = ? AND "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(Supplier))
            End If
            If Len(Trim(Store)) > 0 Then
                strsql += "GRNMAST.ST_CODE = ? AND "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(Store))
            End If
            If Len(Trim(Manfactr)) > 0 Then
                strsql += "GRNMAST.GRC_MFCODE = ? AND "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(Manfactr))
            End If
            ' A null GRC_CLOSED or GRC_CANCEL counts as 'N', so such headers are treated as open.
            strsql += "nvl(GRNMAST.GRC_CLOSED,'N') = 'N'  AND "
            strsql += "nvl(GRNMAST.GRC_CANCEL,'N') = 'N'  AND "
            strsql += "supplier.su_code = GRNMAST.SU_CODE            "
            ' Sorts by select-list position, first GRD_DATE (third) and then GR_NO (second).
            ' Inserting columns ahead of them changes the sort.
            strsql += "order by 3,2  "

            ' Execute the select statement
            _OleDbCommand.CommandText = strsql

            Using dtrList As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtList.Load(dtrList)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns GRN lines for one or more GRN serial numbers, joined with item, tax and header GST
    ''' data. Each line carries Bal_Qty and Bal_FREE, the amount still unmarked in purchase units.
    ''' </summary>
    Public Function GetDetailedTMPgrn(Optional ByVal TempGrnSlno As String = "", Optional ByVal savedstatus As String = "") As DataTable
        Dim strsql As String = ""
        Dim dtList As DataTable = New DataTable
        ' Holds one "?" per serial number so the IN list can be built with matching parameters.
        Dim slnoParams As New List(Of String)

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strsql = "SELECT  GRNDETL.IT_CODE , GRNMAST.GRN_AMOUNT, "
            strsql += "        GRNDETL.ITN_PACK ,  "
            strsql += "        GRNDETL.TX_CODE GRNTX_CODE ,         "
            strsql += "        MEDDESC.ITC_DESC ,  MEDDESC.ITC_ALIAS,       "
            ' These scalar subqueries yield null when no UOM or category row matches, and Oracle
            ' raises an error if more than one does.
            strsql += " MEDDESC.UN_CODE,  (SELECT UNC_ALIAS FROM UOM WHERE MEDDESC.UN_CODE = UOM.UN_CODE )  UNC_ALIAS,  "
            strsql += "   (select MEDCATEGORY.MCC_BATCHRQD from MEDCATEGORY where MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) MCC_BATCHRQD, "
            strsql += "        MEDDESC.TX_CODE MEDESCTX_CODE ,        "
            strsql += "        TAX.TXN_PURPER ,        "
            strsql += "        TAX.TXN_SALPER ,  TXN_MRPPER,  TXC_FREEQTYTAX,      "
            strsql += "        TAX.TXC_DESC ,  TAX.TXC_ALIAS,       "
            strsql += "        GRNDETL.GRC_TYPE ,          "
            strsql += "        GRNDETL.ITN_STRIP ,       "
            strsql += "        GRNDETL.ITC_BATCHNO ,   "
            strsql += "        GRNDETL.ITD_EXPDATE ,  "
            strsql += "        GRNDETL.GRC_DOCNO ,   "
            strsql += "        GRNDETL.GRD_DATE ,    "
            strsql += "        GRNDETL.GRD_DOCDT ,        "
            strsql += "        GRNDETL.GRN_QTY ,         "
            strsql += "        GRNDETL.GRN_FREE ,          "
            strsql += "        GRNDETL.GRN_RATE ,           "
            strsql += "        GRNDETL.GRN_TAXPER ,       "
            strsql += "        GRNDETL.ITN_MRP ,        "
            strsql += "        GRNDETL.GRN_TAXAMT ,     "
            strsql += "        GRNDETL.GRC_CANCEL ,    "
            strsql += "        GRNDETL.GRC_SLNO ,   "
            strsql += "        GRNDETL.GRN_MRKQTY ,  "
            strsql += "        GRNDETL.GRN_MRKFREE ,     "
            strsql += "        GRNDETL.ITC_MRPTYPE ,        "
            strsql += "        GRNDETL.ITC_PURTYPE ,      "
            strsql += "        GRNDETL.ITC_FRETYPE ,      "
            strsql += "        GRNDETL.MCC_BATCHRQD,  nvl(GRNDETL.GRC_OFFERITEM,'N') GRC_OFFERITEM, "
            strsql += "        grndetl.ITC_SLNO, "
            strsql += "        grndetl.grn_actqty , "
            strsql += "        grndetl.grn_actfree ,  "
            strsql += "        grnmast.gr_no, nvl(grnmast.GRC_IGSTBILL,'N') GRC_IGSTBILL, grnmast.GRN_IGSTAMT, grnmast.GRN_CGSTAMT, grnmast.GRN_SGSTAMT, nvl(grnmast.GRC_GSTSUPPLIER,'N') GRC_GSTSUPPLIER, "
            strsql += "        grndetl.grn_disamt, grndetl.GDN_IGSTAMT, grndetl.GDN_IGSTPER, grndetl.GDN_CGSTAMT, grndetl.GDN_CGSTPER, grndetl.GDN_SGSTAMT, grndetl.GDN_SGSTPER, "
            strsql += "        grndetl.grn_disper,PDN_BARCODE, "
            strsql += "        nvl(itn_margin,0) itn_margin , "
            strsql += "        ITC_MRPLESS_STOCKVAL,  ITC_MARGINREQUIRED,  "
            strsql += "        GRNDETL.ITN_ORIGINALMRP GRNITN_ORIGINALMRP, MEDDESC.ITN_ORIGINALMRP MEDDESCITN_ORIGINALMRP, "
            strsql += "        NVL(GRNDETL.grc_taxonmrp,'N') grc_taxonmrp,MEDDESC.ITC_HSNCODE ,"
            ' Bal_Qty is GRN_QTY minus the marked quantity converted by ITC_PURTYPE. 'N' or null
            ' subtracts GRN_MRKQTY as it is, 'B' divides it by pack and then by strip, and 'P'
            ' divides it by strip, with a null or zero pack or strip treated as 1. Any other type
            ' makes DECODE return null, so Bal_Qty is null. For example, qty 10, type 'B', pack
            ' 10, strip 10 and mrkqty 200 give 10 - 2 = 8.
            strsql += "        ((grndetl.grn_qty)  - DECODE(NVL((grndetl.itc_purtype),'N'),'N', (grndetl.grn_mrkqty), 'B', (grndetl.grn_mrkqty)/DECODE(NVL((grndetl.itn_pack),1),0,1,(grndetl.itn_pack)) / DECODE(NVL((grndetl.itn_strip),1),0,1, (grndetl.itn_strip)),'P', (grndetl.grn_mrkqty)/DECODE(NVL((grndetl.itn_strip),1),0,1,(grndetl.itn_strip)))) Bal_Qty,"
            ' Bal_FREE applies the same conversion to GRN_FREE and GRN_MRKFREE, driven by
            ' ITC_FRETYPE.
            strsql += "        ((grndetl.grn_free) - DECODE(NVL((grndetl.itc_fretype),'N'),'N', (grndetl.grn_mrkfree), 'B', (grndetl.grn_mrkfree)/DECODE(NVL((grndetl.itn_pack),1),0,1,(grndetl.itn_pack)) / DECODE(NVL((grndetl.itn_strip),1),0,1, (grndetl.itn_strip)),'P', (grndetl.grn_mrkfree)/DECODE(NVL((grndetl.itn_strip),1),0,1,(grndetl.itn_strip)))) Bal_FREE "
            strsql += "    FROM GRNDETL ,         "
            strsql += "        MEDDESC ,           "
            strsql += "        TAX   , "
            strsql += "        grnmast   "
            strsql += "    WHERE ( MEDDESC.IT_CODE = GRNDETL.IT_CODE )  "
            strsql += "        and  ( TAX.TX_CODE = GRNDETL.TX_CODE )  "
            ' Splits the list on commas and binds each piece as its own parameter. For example,
            ' "12,15" produces "?,?" bound to "12" and "15". Pieces are not trimmed. An empty
            ' string yields a single empty parameter, which Oracle reads as NULL, so nothing
            ' matches.
            For Each slno As String In Trim(TempGrnSlno).Split(","c)
                slnoParams.Add("?")
                _OleDbCommand.Parameters.AddWithValue("?", slno)
            Next
            strsql += "        and  ( ( GRNDETL.GRC_SLNO in (" & String.Join(",", slnoParams) & ") ) )    "
            strsql += "        and  ( grndetl.grc_slno = grnmast.grc_slno) "
            ' Unless savedstatus is "S", only lines whose actual quantity or free quantity exceeds
            ' the marked amount are kept. "S" returns every line of the listed GRNs.
            If savedstatus <> "S" Then
                'Either one should be more than qty or free
                strsql += "        and (grndetl.grn_actqty > grndetl.grn_mrkqty or  "
                strsql += "                grndetl.grn_actfree > grndetl.grn_mrkfree) "
            End If
            ' Orders lines by GRN serial, then item, type and document number, so the lines of
            ' each GRN are grouped together.
            strsql = strsql & "    order by grndetl.grc_slno,  "
            strsql = strsql & "                grndetl.it_code,  "
            strsql = strsql & "                grndetl.grc_type,  "
            strsql = strsql & "                grndetl.grc_docno "


            ' Execute the select statement
            _OleDbCommand.CommandText = strsql

            Using dtrList As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtList.Load(dtrList)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs two statements on the shared command. First it reads the store's PO approval flag, then
    ''' it lists open, unrejected, uncancelled purchase orders for the supplier and store. sMode
    ''' "PO" selects ordinary orders, and any other value selects work orders.
    ''' </summary>
    Public Function GRNloadPurchaseOrders(Optional ByVal Supplier As String = "", Optional ByVal Store As String = "", Optional ByVal Manfactr As String = "", Optional ByVal sMode As String = "PO") As DataTable

        Dim strsql As String = ""
        Dim dtrList As OleDbDataReader
        Dim dtList As DataTable = New DataTable
        Dim RequireApproval As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strsql = "SELECT PSC_PO_APPROVAL FROM PSTPARAM WHERE PSTPARAM.ST_CODE =  ?"
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Store))

            _OleDbCommand.CommandText = strsql

            ' Concatenating with "" turns a missing row or null into an empty string. The approval
            ' filter below then applies only when the flag is exactly "Y".
            RequireApproval = _OleDbCommand.ExecuteScalar & ""

            ' Clears the store parameter from the approval query so that it is not bound into the
            ' PO query's placeholders.
            _OleDbCommand.Parameters.Clear()

            ' The union binds five values in this order: Supplier and Store for the first branch,
            ' then Manfactr, Supplier and Store for the second. Any new condition must add its
            ' parameter at the point where its ? appears.
            strsql = "SELECT PORDMAST.PO_NO , "
            strsql &= "  PORDMAST.POD_DATE , "
            strsql &= "  PORDMAST.SU_CODE , "
            strsql &= "  PORDMAST.POC_CLOSE , "
            strsql &= "  PORDMAST.POC_SLNO , "
            strsql &= "  NVL(PO_APPR_USR,'') PO_APPR_USR, "
            strsql &= "  supplier.SUC_NAME, nvl(PORDMAST.POC_IGSTBILL,'N') POC_IGSTBILL, nvl(PORDMAST.POC_GSTSUPPLIER,'N') POC_GSTSUPPLIER "
            strsql &= "FROM PORDMAST , "
            strsql &= "  supplier "
            strsql &= "WHERE ( PORDMAST.SU_CODE = ? ) "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Supplier))
            strsql &= "AND nvl(poc_cancel,'N')='N' "
            If RequireApproval = "Y" Then
                strsql &= "AND PORDMAST.PO_APPR_USR IS NOT NULL "
            End If
            strsql &= "AND nvl(poc_close,'N')='N' "
            ' This branch takes only orders with no manufacturer code. The second branch needs
            ' mf_code to equal a value, so no row can appear in both, and UNION ALL adds no
            ' duplicates.
            strsql &= "AND mf_code             IS NULL AND nvl(POC_REJECTED,'N')='N' "
            strsql &= "AND supplier.su_code     = PORDMAST.SU_CODE "
            strsql &= "AND st_code              = ? "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Store))
            ' The same mode test is repeated in each branch, so both halves of the union return
            ' the same kind of order.
            If sMode = "PO" Then
                strsql &= "And Nvl(Poc_Workorder,'N') = 'N' "
            Else
                strsql &= "And Nvl(Poc_Workorder,'N') = 'Y' "
            End If
            strsql &= "UNION ALL "
            strsql &= "SELECT PORDMAST.PO_NO , "
            strsql &= "  PORDMAST.POD_DATE , "
            strsql &= "  PORDMAST.SU_CODE , "
            strsql &= "  PORDMAST.POC_CLOSE , "
            strsql &= "  PORDMAST.POC_SLNO , "
            strsql &= "  NVL(PO_APPR_USR,'') PO_APPR_USR, "
            strsql &= "  supplier.SUC_NAME, nvl(PORDMAST.POC_IGSTBILL,'N') POC_IGSTBILL, nvl(PORDMAST.POC_GSTSUPPLIER,'N') POC_GSTSUPPLIER "
            strsql &= "FROM PORDMAST , "
            strsql &= "  supplier "
            ' A blank Manfactr trims to "", which Oracle treats as NULL. mf_code = NULL is never
            ' true, so this branch then returns no rows.
            strsql &= "WHERE ( PORDMAST.mf_code = ? ) and ( PORDMAST.SU_CODE = ? ) "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Manfactr))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Supplier))
            strsql &= "AND nvl(poc_cancel,'N')='N'  "
            If RequireApproval = "Y" Then
                strsql &= "AND PORDMAST.PO_APPR_USR IS NOT NULL "
            End If
            strsql &= "AND supplier.su_code     = PORDMAST.SU_CODE "
            strsql &= "AND nvl(poc_close,'N')='N' AND nvl(POC_REJECTED,'N')='N' "
            strsql &= "AND st_code              = ? "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Store))
            If sMode = "PO" Then
                strsql &= "And Nvl(Poc_Workorder,'N') = 'N' "
            Else
                strsql &= "And Nvl(Poc_Workorder,'N') = 'Y' "
            End If
            ' ORDER BY 2 applies to the whole union and sorts by POD_DATE, the second selected
            ' column.
            strsql &= "ORDER BY 2"


            ' Execute the select statement
            _OleDbCommand.CommandText = strsql

            dtrList = _OleDbCommand.ExecuteReader()
            Using dtrList
                dtList.Load(dtrList)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns uncancelled lines of the given purchase orders that still have quantity or free
    ''' quantity to supply. Pack, strip and unit types fall back to the item master when the order
    ''' line leaves them empty.
    ''' </summary>
    Public Function GetDetailedPOs(Optional ByVal PoSlno As String = "") As DataTable
        Dim strsql As String = ""
        Dim dtList As DataTable = New DataTable
        Dim slnoParams As New List(Of String)

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strsql = "   SELECT PORDDETL.PO_NO,    "
            strsql += "         PORDDETL.POD_DATE,    "
            strsql += "         PORDDETL.POC_SLNO,    "
            strsql += "         PORDDETL.IT_CODE,    "
            strsql += "          PORDDETL.PDN_QTY,    "
            strsql += "         PORDDETL.PDN_FREE,       "
            strsql += "         PORDDETL.PDN_RATE,    "
            strsql += "            PORDDETL.PDN_MRP,    "
            strsql += "         PORDDETL.PDN_DISPER,    "
            strsql += "         PORDDETL.PDN_VALUE,    "
            strsql += "         PORDDETL.PDN_DISAMT,    "
            strsql += "          PORDDETL.PDN_SUPQTY,    "
            strsql += "         PORDDETL.PDN_SUPFRQTY,       "
            strsql += "         PORDDETL.POC_CANCEL,  "
            strsql += "            PORDDETL.TX_CODE, "
            strsql += "         MEDDESC.TX_CODE,    "
            strsql += "         MEDDESC.ITN_LPRATE,     "
            strsql += "         MEDDESC.ITN_MRPACK,    "
            strsql += "         MEDDESC.ITN_MRP,    "
            ' When the order line's pack is null or 0, the item master's pack is used, and the
            ' strip follows the same rule.
            strsql += "         decode(nvl(porddetl.poN_pack,0), 0, meddesc.itn_pack,porddetl.poN_pack)   itn_pack, "
            strsql += "         decode(nvl(porddetl.ITN_strip,0),0, meddesc.ITN_strip,porddetl.itN_strip) ITN_strip, "
            strsql += "         MEDDESC.ITc_mrptype,        "
            ' Oracle treats '' as NULL and DECODE matches NULL to NULL, so a null purchase or free
            ' type falls back to the item master value.
            strsql += "       DECODE(NVL(porddetl.ITc_purtype,''),'', meddesc.ITc_purtype,porddetl.ITc_purtype) ITc_purtype,       "
            strsql += "         DECODE(NVL(porddetl.ITc_fretype,''),'', meddesc.ITc_fretype,porddetl.ITc_fretype) ITc_fretype,        "
            strsql += "         nvl(TAX.TXN_PURPER,0)  TXN_PURPER, "
            ' TXN_MRPPER is 0 unless TXC_purtaxcalforMRP holds a value other than null or 'N'.
            strsql += "           decode(nvl(TAX.TXC_purtaxcalforMRP,'N'),'N',0,nvl(TAX.txn_mrpper,0)) TXN_MRPPER, "
            strsql += "         TAX.TX_CODE  , "
            strsql += "            medcategory.mcc_batchrqd, "
            strsql += "            MEDDESC.ITN_ORIGINALMRP, "
            strsql += "            PORDDETL.ITc_purtype,        "
            strsql += "         PORDDETL.ITc_fretype, "
            strsql += "            nvl(itn_margin,0) itn_margin, "
            strsql += "            ITC_MRPLESS_STOCKVAL,  ITC_MARGINREQUIRED,nvl(PON_ACTQTY,0) PON_ACTQTY,nvl(PON_ACTFREE,0) PON_ACTFREE, "
            strsql += "            PORDDETL.pdn_originalmrp, "
            strsql += "            nvl(PORDDETL.poc_taxonmrp,'N') poc_taxonmrp, "
            ' bal_QTY uses the order line's raw PON_PACK and ITN_STRIP, not the fallback columns
            ' above. 'B' divides PDN_SUPQTY by pack and strip, 'P' by strip only, and 'N' or null
            ' subtracts it as it is. For example, PDN_QTY 5, type 'P', strip 10 and PDN_SUPQTY 20
            ' give 5 - 2 = 3.
            strsql += "            (PORDDETL.PDN_QTY -  DECODE(NVL(PORDDETL.ITC_PURTYPE,'N'),'N', PORDDETL.PDN_SUPQTY, 'B', "
            strsql += "         PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.PON_PACK,1),0,1,PORDDETL.PON_PACK) / "
            strsql += "         DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P',  "
            strsql += "         PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) bal_QTY  , "
            strsql += "            (PORDDETL.PDN_FREE -  DECODE(NVL(PORDDETL.ITC_FRETYPE,'N'),'N', PORDDETL.PDN_SUPFRQTY, 'B', "
            strsql += "         PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.PON_PACK,0),0,1,PORDDETL.PON_PACK) / "
            strsql += "         DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P',  "
            strsql += "         PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) bal_FREE    , "
            ' SEL, NEWDT and SEARCHTEXT are constant or formatted columns, added so the returned
            ' table already has them for every row.
            strsql += "            'N' SEL        , "
            strsql += "            TO_CHAR(POD_DATE,'DD/MM/YYYY') NEWDT, "
            strsql += "            ITC_DESC, "
            strsql += "            '' SEARCHTEXT "
            strsql += "    FROM PORDDETL,    "
            strsql += "         MEDDESC,    "
            strsql += "         TAX  ,  "
            strsql += "            medcategory "
            strsql += "   WHERE ( MEDDESC.IT_CODE = PORDDETL.IT_CODE ) and    "
            strsql += "         ( TAX.TX_CODE = PORDDETL.TX_CODE )    "
            strsql += "          And Nvl(Porddetl.Poc_Cancel,'N') = 'N' and "
            strsql += "            ( meddesc.mc_code = medcategory.mc_code) and  "
            ' Binds each comma-separated PO serial number as a separate parameter, in the same way
            ' as the GRN detail query.
            For Each slno As String In Trim(PoSlno).Split(","c)
                slnoParams.Add("?")
                _OleDbCommand.Parameters.AddWithValue("?", slno)
            Next
            strsql += "         ( ( PORDDETL.POC_SLNO in  (" & String.Join(",", slnoParams) & ") ) AND   "
            ' Nulls count as 0, so a line is kept when its actual quantity or free quantity is
            ' greater than what has already been supplied.
            strsql += "         (nvl(PORDDETL.PoN_actQTY,0) > nvl(PORDDETL.PDN_SUPQTY,0) OR   "
            strsql += "         nvl(PORDDETL.PoN_actFREE,0) > nvl(PORDDETL.PDN_SUPFRQTY,0)) )     "
            ' Groups lines by purchase order and keeps each order's line sequence through
            ' PDN_ORDER.
            strsql += "ORDER BY POC_SLNO ,PDN_ORDER         ASC     "


            ' Execute the select statement
            _OleDbCommand.CommandText = strsql

            Using dtrList As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtList.Load(dtrList)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ' Returns whether purchase order approval is required for the store
    Public Function ConfirmApprovalRequired(Optional ByVal Store As String = "") As Object
        ' The result is the flag value 'Y' or 'N', with a null flag read as 'N'. It is Nothing
        ' both when the store has no PSTPARAM row and when the query fails.
        Dim strsql As String = ""
        Dim dtList As DataTable = New DataTable
        Dim objStatus
        objStatus = New Object

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' Reads the same flag that GRNloadPurchaseOrders uses to decide whether only approved
            ' orders are listed.
            strsql = " select nvl(psc_po_approval,'N') from pstparam where st_code =?  "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Store))

            ' Execute the select statement
            _OleDbCommand.CommandText = strsql
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches.
            objStatus = _OleDbCommand.ExecuteScalar()

            Return objStatus

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Clean up
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
