' Saves, lists, shows and cancels damaged-medicine entries, and reads an outlet's
' store-requisition settings and a count of its pending store requisitions. SaveDamageMedicine
' writes one PHADAMAST header and one PHADADETL row per item in a single transaction. The serial
' number the database generates for that header is the DMC_SLNO that GetDamageItemItemDetails and
' CancelDamageEntry later take, and it is also left in session under "_dmcSlno". Most queries are
' scoped to the outlet code held in the ASP.NET session, and several add the session HoCode when
' GetHospitalSettings().CentralHospital is True. Every method opens its own connection from
' AppSettings and disposes it in Finally. On an exception each one logs through SaveTextToFile and
' returns False or Nothing instead of rethrowing.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class IndentDAL
#Region "DamageMedicineUI"
    ''' <summary>
    ''' Returns True only after the header and every detail row are committed together; any
    ''' exception rolls everything back and returns False. _Dmno is written as DM_NO on the header
    ''' and on each detail row, and GrantAmount becomes the header's DMN_AMOUNT. The DMC_SLNO that
    ''' links header and details always comes from the database serial function, never from the
    ''' caller.
    ''' </summary>
    Public Function SaveDamageMedicine(ByVal _ObjDamageMedicne As DamageMedicineDto, ByVal _Dmno As String, ByVal _Desc As String,
                                    ByVal GrantAmount As Double) As Boolean
        Dim OlecmdSav As New OleDbCommand
        Dim oleDb As New OleDbConnection
        Dim appSetting As New AppSettings
        Dim value As Integer = 1
        Dim DmcNo As String = ""
        Dim Qry As String
        Dim Finyr As String = ""
        Dim ExpDate As String = ""
        Dim txcode As String
        Dim tran As OleDbTransaction
        Dim BatchNo As String = ""
        Dim UpperLimit As Double
        Dim Indentqty As Double
        Dim IndentStoreCode As String
        Dim IndentOutletcode As String
        Dim Reprate As Double
        Dim resultstring As String
        Try
            oleDb.ConnectionString = appSetting.GetConnectionString()
            oleDb.Open()
            OlecmdSav.Connection = oleDb
            ' The transaction starts before the serial number is fetched, so the serial query, the
            ' header insert and all detail inserts run on one transaction that commits or rolls
            ' back as a unit.
            tran = oleDb.BeginTransaction()
            OlecmdSav.Transaction = tran

            ' In central-hospital mode the serial function gets the session HoCode as a second
            ' argument; otherwise it gets only the current year.
            If GetHospitalSettings().CentralHospital = True Then
                Qry = "Select GEN_PHADAMAGE_SLNO( '" & "" & Date.Now.Year & "', '" & HttpContext.Current.Session("HoCode") & "') From Dual"
            Else
                Qry = "Select GEN_PHADAMAGE_SLNO( '" & "" & Date.Now.Year & "') From Dual"
            End If

            OlecmdSav.CommandText = Qry
            ' The same DmcNo is written into the header and into every detail row, which is what
            ' joins them later. Storing it in session lets the caller read the new number after a
            ' successful save.
            DmcNo = OlecmdSav.ExecuteScalar()
            HttpContext.Current.Session("_dmcSlno") = DmcNo
            ' Financial years run April to March. January through March belong to the year that
            ' started the previous April. In February of a year ending in 25 this gives "2425",
            ' and in July of that year it gives "2526". Str puts a leading space before a positive
            ' number, and Right(...,2) drops it.
            If Date.Now.Month <= 3 Then
                Finyr = Right(Str((Date.Now.Year - 1)), 2) & Right(Str((Date.Now.Year)), 2)
            Else
                Finyr = Right(Str((Date.Now.Year)), 2) & Right(Str((Date.Now.Year + 1)), 2)
            End If

            ' The column list and the value list must stay aligned. DMC_MHCODE is added only in
            ' central mode, and the HoCode value appended below matches it.
            Qry = "Insert into  PHADAMAST "
            Qry = Qry & "   (OU_CODE,  "
            Qry = Qry & "    DM_NO, DMC_SLNO, DMD_DATE, DMC_DESCRIPTION, DMN_AMOUNT,  "
            Qry = Qry & "    DMC_CANCEL, US_CODE, DMC_FINYEAR, DMD_CANDATE  "

            If GetHospitalSettings().CentralHospital = True Then
                Qry = Qry & " , DMC_MHCODE ) "
            Else
                Qry = Qry & " ) "
            End If



            Qry = Qry & " Values "
            ' The two ? placeholders are bound by position, not by name, so the parameters below
            ' must stay in the order DM_NO, then description. DMD_DATE comes from the database
            ' clock. DMC_CANCEL starts as 'N' and DMD_CANDATE as NULL until CancelDamageEntry
            ' changes them.
            Qry = Qry & "   ('" & HttpContext.Current.Session("IndentOutletcode") & "', ?, '" & DmcNo & "', sysdate, ?,  "

            Qry = Qry & "    " & GrantAmount & ", 'N', '" & HttpContext.Current.Session("UserCode") & "', '" & Finyr & "', NULL  "

            If GetHospitalSettings().CentralHospital = True Then
                Qry = Qry & "    , '" & HttpContext.Current.Session("HoCode") & "') "
            Else
                Qry = Qry & " ) "
            End If


            OlecmdSav.CommandText = Qry
            OlecmdSav.Parameters.AddWithValue("DM_NO", If(_Dmno, ""))
            OlecmdSav.Parameters.AddWithValue("DMC_DESCRIPTION", If(_Desc, ""))
            OlecmdSav.ExecuteNonQuery()
            ' The same command object is reused for every later query, so leftover parameters
            ' would shift the positional binding of the next statement.
            OlecmdSav.Parameters.Clear()

            ' For each item, the loop fetches its category flags and sales-tax percent, adjusts
            ' its MRP, then copies the matching stock row into PHADADETL together with the item's
            ' quantities.
            For Each Item As DamageMedicineItemList In _ObjDamageMedicne.DamageMedicne

                Qry = "select  MEDCATEGORY.MCC_STOCKABLE from medcategory where mc_code = ? "
                OlecmdSav.CommandText = Qry
                OlecmdSav.Parameters.AddWithValue("mc_code", Convert.ToString(Item.McCode))
                ' The stockable and batch-required flags of the item's category are stored on the
                ' item, then written to the detail row as strings.
                Item.MccStockable = OlecmdSav.ExecuteScalar
                OlecmdSav.Parameters.Clear()
                Qry = "select   MEDCATEGORY.mcc_batchrqd from medcategory where mc_code = ?"
                OlecmdSav.CommandText = Qry
                OlecmdSav.Parameters.AddWithValue("mc_code", Convert.ToString(Item.McCode))
                Item.Mcc_batchrqd = OlecmdSav.ExecuteScalar
                OlecmdSav.Parameters.Clear()
                Qry = "select  nvl(TAX.TXN_SALPER,0) TXN_SALPER from tax where  tax.tx_code = ?"
                OlecmdSav.CommandText = Qry
                OlecmdSav.Parameters.AddWithValue("tx_code", Convert.ToString(Item.TxCode))
                ' NVL makes a tax row with a null percent yield 0, so that item's MRP is left
                ' untouched below.
                Item.Txn_Salper = OlecmdSav.ExecuteScalar
                OlecmdSav.Parameters.Clear()

                ' The outlet's stock flag is the same on every iteration. It is written verbatim
                ' as OUC_STOCK on each detail row.
                Qry = "select  ouc_stock from outlet where ou_code = '" & HttpContext.Current.Session("IndentOutletCode") & "'"
                OlecmdSav.CommandText = Qry
                resultstring = OlecmdSav.ExecuteScalar()
                ' The item object passed in is changed here. Example: ItnMrp 100 with Txn_Salper
                ' 12 becomes 112, and that tax-inclusive value stays on the DTO after the method
                ' returns. ITN_ACTMRP still receives the stock row's itn_originalmrp.
                If Item.Txn_Salper > 0 Then
                    Item.ItnMrp = Item.ItnMrp + ((Item.ItnMrp * Item.Txn_Salper) / 100)
                End If

                ' This is an INSERT ... SELECT from phamedstock keyed by item, doc type, doc no,
                ' serial, batch and outlet. If no stock row matches, zero rows are inserted and no
                ' error is raised. If several rows match, each one produces a detail row.
                Qry = " Insert into PHADADETL "
                Qry = Qry & "   (OU_CODE,  "
                Qry = Qry & "    OUC_STOCK, DM_NO, DMC_SLNO, DMD_DATE, IT_CODE,  "
                Qry = Qry & "    ITC_DOCNO, ITD_DOCDT, ITC_DOCTYPE, ITN_PRATE, ITC_PURTYPE,  "
                Qry = Qry & "    ITN_MRP, ITN_ACTMRP, ITC_MRPTYPE, ITN_STRIP, ITN_PACK,  "
                Qry = Qry & "    ITC_SLNO, MCC_STOCKABLE, MCC_BATCHRQD, ITC_BATCHNO, ITD_EXPDATE,  "
                Qry = Qry & "    DAN_QTY,  DAN_AMOUNT, DMC_CANCEL, SU_CODE,  "
                Qry = Qry & "    TX_CODE, TXN_SALPER,  "
                Qry = Qry & "    PHC_ITC_BREAKABLE, PHN_ITN_BREAKQTY  "



                If GetHospitalSettings().CentralHospital = True Then
                    Qry = Qry & "  , DDC_MHCODE) "
                Else
                    Qry = Qry & " )"
                End If


                ' There are fifteen positional placeholders, in this order: DM_NO, IT_CODE,
                ' ITN_MRP, the two category flags, DAN_QTY, DAN_AMOUNT, TXN_SALPER, breakable,
                ' break quantity, then the five WHERE keys. The AddWithValue calls below follow
                ' exactly this order.
                Qry = Qry & "  select   '" & HttpContext.Current.Session("IndentOutletCode") & "' , '" & resultstring & "' , ? , '" & DmcNo & "'  ,  "
                Qry = Qry & " sysdate , ? ,ITC_DOCNO   , itd_docdt , itc_doctype, itn_prate,itc_purtype, "
                Qry = Qry & " ? , "

                Qry = Qry & " itn_originalmrp , itc_mrptype, itn_strip , itn_pack,  itc_slno , ? , ?,"
                Qry = Qry & " itc_batchno , itd_expdate, ?  , ? , 'N' ,  "
                Qry = Qry & "su_code, tx_code , ? , ?,? "

                ' In central mode the HoCode literal fills the DDC_MHCODE column that was added to
                ' the column list above. Otherwise neither the column nor the value appears.
                If GetHospitalSettings().CentralHospital = True Then
                    Qry = Qry & " ,  '" & HttpContext.Current.Session("HoCode") & "'"
                End If

                Qry = Qry & " from  phamedstock  where phamedstock.it_code = ?"
                Qry = Qry & " and phamedstock.ITC_DOCTYPE = ?   and phamedstock.ITC_DOCNO = ?"
                Qry = Qry & " and phamedstock.ITC_SLNO = ?  and phamedstock.ITC_BATCHNO = ?"
                Qry = Qry & " and   ou_code = '" & HttpContext.Current.Session("IndentOutletCode") & "'"

                OlecmdSav.CommandText = Qry
                OlecmdSav.Parameters.AddWithValue("DM_NO", If(_Dmno, ""))
                OlecmdSav.Parameters.AddWithValue("IT_CODE", Convert.ToString(Item.Itcode))
                OlecmdSav.Parameters.AddWithValue("ITN_MRP", Item.ItnMrp)
                OlecmdSav.Parameters.AddWithValue("MCC_STOCKABLE", Convert.ToString(Item.MccStockable))
                OlecmdSav.Parameters.AddWithValue("MCC_BATCHRQD", Convert.ToString(Item.Mcc_batchrqd))
                OlecmdSav.Parameters.AddWithValue("DAN_QTY", Item.PhyQty)
                OlecmdSav.Parameters.AddWithValue("DAN_AMOUNT", Item.ItAmount)
                OlecmdSav.Parameters.AddWithValue("TXN_SALPER", Item.Txn_Salper)
                OlecmdSav.Parameters.AddWithValue("PHC_ITC_BREAKABLE", Convert.ToString(Item.Breakable))
                OlecmdSav.Parameters.AddWithValue("PHN_ITN_BREAKQTY", Item.BreakQty)
                OlecmdSav.Parameters.AddWithValue("W_IT_CODE", Convert.ToString(Item.Itcode))
                OlecmdSav.Parameters.AddWithValue("W_ITC_DOCTYPE", Convert.ToString(Item.Doctype))
                OlecmdSav.Parameters.AddWithValue("W_ITC_DOCNO", Convert.ToString(Item.Docno))
                OlecmdSav.Parameters.AddWithValue("W_ITC_SLNO", Convert.ToString(Item.ItcSlno))
                OlecmdSav.Parameters.AddWithValue("W_ITC_BATCHNO", Convert.ToString(Item.ItcBatchNo))
                OlecmdSav.ExecuteNonQuery()
                OlecmdSav.Parameters.Clear()

            Next
            ' The commit happens only after every item is inserted, so one failing item also
            ' discards the header.
            tran.Commit()
            Return True
        Catch ex As Exception
            ' The message is kept in the class-level erstring for callers, since this method
            ' itself returns only a Boolean.
            erstring = ex.Message
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' tran is still Nothing when opening the connection or beginning the transaction
            ' failed, so there is nothing to roll back in that case.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            Return False
        Finally
            OlecmdSav.Dispose()
            oleDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the session outlet's uncancelled damage headers, numbered newest first, with the
    ''' creator's name. Fdate and Tdate cover whole days, from 00:00:00 of Fdate to 23:59:59 of
    ''' Tdate, and their time parts are ignored. Returns Nothing on error.
    ''' </summary>
    Public Function GetDamageMedicneHistory(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal DocId As String = "") As DataTable
        Dim datatable1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim olecmdsearch As New OleDbCommand
        Dim oleDbCon As New OleDbConnection
        Dim result As DataTable
        Dim strsearch As String = ""
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            olecmdsearch.Connection = oleDbCon
            strsearch = "SELECT ROW_NUMBER () "
            strsearch = strsearch & "          OVER (PARTITION BY 1 ORDER BY phadamast.dmd_date DESC) "
            strsearch = strsearch & "          slno, "
            strsearch = strsearch & "       dm_no, "
            strsearch = strsearch & "       dmc_slno, "
            strsearch = strsearch & "       TO_CHAR (dmd_date, 'dd/mm/yyyy') dmd_date ,    initcap(users.usc_name) usc_name   "
            strsearch = strsearch & "  FROM phadamast , users  "
            strsearch = strsearch & " WHERE phadamast.dmd_date >= "
            ' Both dates are formatted with InvariantCulture as dd/MM/yyyy so the text always
            ' matches the To_Date mask, whatever the server culture.
            strsearch = strsearch & "          To_Date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss')"
            strsearch = strsearch & "       AND phadamast.dmd_date <= "
            strsearch = strsearch & "              To_Date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' NVL treats a null cancel flag as not cancelled. Entries that CancelDamageEntry
            ' flagged 'Y' are left out.
            strsearch = strsearch & "       AND NVL (phadamast.dmc_cancel, 'N') = 'N' "
            strsearch = strsearch & "       AND phadamast.ou_code = "
            strsearch = strsearch & "              '" & HttpContext.Current.Session("IndentOutletCode") & "' "
            ' The default empty DocId adds no DM_NO filter. When DocId is given, this ? is the
            ' only placeholder in the query.
            If DocId <> "" Then
                strsearch = strsearch & "       AND phadamast.dm_no = ? "
                olecmdsearch.Parameters.AddWithValue("dm_no", DocId)
            End If
            ' This is an inner join to users, so a header whose us_code has no user row is not
            ' returned.
            strsearch = strsearch & " and  phadamast.us_code = users.us_code "
            olecmdsearch.CommandText = strsearch
            Using dt_reader As OleDbDataReader = olecmdsearch.ExecuteReader
                datatable1.Load(dt_reader)
            End Using
            result = datatable1
            Return result
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
            Return result
        Finally
            olecmdsearch.Dispose()
            oleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail rows of one damage entry by DMC_SLNO, joined to meddesc and the header
    ''' and outer-joined to phamedstock for quantity on hand and rate. Rows are numbered by item
    ''' description. Cancelled entries are not filtered out. The many '' and ' ' literals give the
    ''' table fixed column names whose values are blank in every row. Returns Nothing on error.
    ''' </summary>
    Public Function GetDamageItemItemDetails(ByVal Dmc_slno As String) As DataTable
        Dim datatable1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim olecmdsearch As New OleDbCommand
        Dim oleDbCon As New OleDbConnection
        Dim result As DataTable
        Dim strsearch As String = ""
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            olecmdsearch.Connection = oleDbCon
            strsearch = strsearch & "SELECT  ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY meddesc.itc_desc ASC) slno  ,  MEDDESC.IT_CODE, "
            strsearch = strsearch & "       INITCAP (meddesc.itc_desc) item, "
            strsearch = strsearch & "       ROUND (PHADADETL.DAN_QTY, 2) issueqty, "
            strsearch = strsearch & "       PHADADETL.ITC_BATCHNO batch, "
            ' qoh and rate are null for a detail row that has no matching stock row, because of
            ' the outer join.
            strsearch = strsearch & "  round(PHAMEDSTOCK.ITN_QTY , 2 ) qoh,  "
            strsearch = strsearch & "       ROUND (phamedstock.Itn_Prate, 2) rate, "
            ' ROUND with no digits gives a whole number here, while totalamount below keeps two
            ' decimals.
            strsearch = strsearch & "  round (phadadetl.dan_amount)  amount , "
            strsearch = strsearch & "       '' qohloose, "
            strsearch = strsearch & "       ' ' ItemSlno, "
            strsearch = strsearch & "       ' ' DbSerialNo, "
            strsearch = strsearch & "       ' ' MedCode, "
            strsearch = strsearch & "       '' breakable, "
            strsearch = strsearch & "       '' breakqty, "
            strsearch = strsearch & "       '' itnstrip, "
            strsearch = strsearch & "       '' itnpack, "
            strsearch = strsearch & "       '' doctype, "
            strsearch = strsearch & "       '' docno, "
            strsearch = strsearch & "       '' itcslno, "
            strsearch = strsearch & "       '' mrptype, "
            strsearch = strsearch & "       '' itnmrp, "
            strsearch = strsearch & "       '' mccode, "
            strsearch = strsearch & "       '' txcode, "
            strsearch = strsearch & "       phadadetl.it_code itemcode,  to_char ( phadadetl.dmd_date  , 'dd/mm/yyyy') dmd_date , phadadetl.dm_no  ,phadadetl.itd_expdate  ,  "
            ' DECODE maps purchase-type codes N, B and P to words; any other code yields null. The
            ' type and purtype columns carry the same value.
            strsearch = strsearch & "       PHADAMAST.DMC_DESCRIPTION ,DECODE (phadadetl.itc_purtype,  'N', 'No',  'B', 'Box',  'P', 'Pack') type , meddesc.itc_alias  itemalias, phadadetl.dan_amount amount   , round(phadamast.dmn_amount,2) totalamount ,  "
            strsearch = strsearch & " decode (phadadetl.itc_purtype ,'N' , 'No' , 'B' , 'Box' , 'P', 'Pack')  purtype,'' CSSD "
            strsearch = strsearch & "  FROM phadadetl, "
            strsearch = strsearch & "       meddesc,    "
            strsearch = strsearch & "       phadamast  "
            strsearch = strsearch & "  , phamedstock "
            strsearch = strsearch & " WHERE     meddesc.it_code = phadadetl.it_code "
            strsearch = strsearch & "       AND phadadetl.dmc_slno = ?      "
            ' This is the only placeholder in the query, so adding it before the rest of the text
            ' is built does not affect binding.
            olecmdsearch.Parameters.AddWithValue("dmc_slno", If(Dmc_slno, ""))

            ' Every phamedstock condition carries (+), including ou_code. In Oracle's old
            ' outer-join syntax, dropping (+) from any one of them would turn this into an inner
            ' join, and items without a stock row would disappear.
            strsearch = strsearch & "    and phamedstock.It_Code(+) = phadadetl.It_Code  "
            strsearch = strsearch & "       AND phadamast.dmc_slno = phadadetl.dmc_slno "
            strsearch = strsearch & "    and phamedstock.itc_doctype (+)= phadadetl.itc_doctype and "
            strsearch = strsearch & "           PHAMEDSTOCK.ITC_SLNO (+)= PHADADETL.ITC_SLNO and "
            strsearch = strsearch & "           phadadetl.itc_docno =  PHAMEDSTOCK.ITC_DOCNO (+) "

            strsearch = strsearch & " and   phamedstock.ou_code(+) =PHADADETL.ou_code "
            olecmdsearch.CommandText = strsearch
            Using dt_reader As OleDbDataReader = olecmdsearch.ExecuteReader
                datatable1.Load(dt_reader)
            End Using
            result = datatable1
            Return result
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
            Return result
        Finally
            olecmdsearch.Dispose()
            oleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks all detail rows of the entry and then its header as cancelled, and stamps the cancel
    ''' date, in one transaction; nothing is deleted. An unknown serial updates zero rows and still
    ''' returns True.
    ''' </summary>
    Public Function CancelDamageEntry(ByVal dmc_slno As String) As Boolean
        Dim OlecmdSav As New OleDbCommand
        Dim oleDb As New OleDbConnection
        Dim appSetting As New AppSettings
        Dim value As Integer = 1
        Dim itdSlno As String = ""
        Dim Qry As String
        Dim phmSlno As String = ""
        Dim Finyr As String = ""
        Dim txcode As String
        Dim tran As OleDbTransaction
        Dim BatchNo As String = ""
        Dim Index As Integer
        Dim UpperLimit As Double
        Dim Indentqty As Double
        Dim documentno As String
        Dim DeptCode As String
        Dim IndentStoreCode As String
        Dim IndentOutletcode As String
        Dim Itc_Docno As Double
        Dim Txn_Docno As Double
        Dim Reprate As Double
        Dim resultstring As String
        Dim closingstock As Double
        Dim Cpindentamount As Double
        Try
            oleDb.ConnectionString = appSetting.GetConnectionString()
            oleDb.Open()
            OlecmdSav.Connection = oleDb
            tran = oleDb.BeginTransaction
            OlecmdSav.Transaction = tran

            ' Both updates share one transaction, so either both tables are flagged 'Y' or neither
            ' is.
            Qry = "  UPDATE PHADADETL SET DMC_CANCEL = 'Y'   WHERE DMC_SLNO = ?"
            OlecmdSav.CommandText = Qry
            OlecmdSav.Parameters.AddWithValue("DMC_SLNO", If(dmc_slno, ""))
            OlecmdSav.ExecuteNonQuery()
            OlecmdSav.Parameters.Clear()

            Qry = " UPDATE PHADAMAST SET DMC_CANCEL = 'Y', dmd_candate = sysdate WHERE DMC_SLNO = ?  "

            OlecmdSav.CommandText = Qry
            OlecmdSav.Parameters.AddWithValue("DMC_SLNO", If(dmc_slno, ""))
            OlecmdSav.ExecuteNonQuery()
            OlecmdSav.Parameters.Clear()
            tran.Commit()
            Return True
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            Return False
        Finally
            OlecmdSav.Dispose()
            oleDb.Dispose()
        End Try
    End Function

#End Region
#Region "CheckForStoreReqPendingList"
    ''' <summary>
    ''' Returns the session outlet's ouc_multireq and OUN_STREREQDAYS values. In central mode the
    ''' outlet must also carry the session HoCode. If no outlet matches, the table has zero rows; on
    ''' error the method returns Nothing.
    ''' </summary>
    Public Function CheckForStoreReqPendingList() As DataTable
        Dim datatable1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim olecmdsearch As New OleDbCommand
        Dim oleDbCon As New OleDbConnection
        Dim result As DataTable
        Dim strsearch As String = ""
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            olecmdsearch.Connection = oleDbCon

            strsearch = "select  outlet.ouc_multireq  , outlet.OUN_STREREQDAYS  from outlet  where ou_code = '" & HttpContext.Current.Session("IndentOutletCode") & "'  "
            If GetHospitalSettings().CentralHospital = True Then
                strsearch = strsearch & " and  ouc_mhcode = '" & HttpContext.Current.Session("HoCode") & "'"
            End If

            olecmdsearch.CommandText = strsearch
            Using dt_reader As OleDbDataReader = olecmdsearch.ExecuteReader
                datatable1.Load(dt_reader)
            End Using
            result = datatable1
            Return result
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
            Return result
        Finally
            olecmdsearch.Dispose()
            oleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table whose countval counts the session outlet's store-requisition headers
    ''' that are unmarked, uncancelled, have ouc_stock 'Y' and are dated up to _Chkdate. Each
    ''' counted header's serial must also appear on at least one unmarked, uncancelled detail row of
    ''' the same outlet.
    ''' </summary>
    Public Function CheckForStoreReqPendingListDetails(ByVal _Chkdate As Date, ByVal _DaysVal As Integer) As DataTable
        Dim datatable1 As New DataTable
        Dim objAppSettings As New AppSettings
        Dim olecmdsearch As New OleDbCommand
        Dim oleDbCon As New OleDbConnection
        Dim result As DataTable
        Dim strsearch As String = ""
        Dim StrHfil As String = ""
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            olecmdsearch.Connection = oleDbCon

            StrHfil = "  select  count(sismedmast.sic_slno) countval from sismedmast where   "

            ' _DaysVal only chooses between < and <= against 23:59:59 of _Chkdate. A header
            ' stamped exactly 23:59:59 on that day is counted only when _DaysVal is non-zero. Its
            ' size has no other effect on the query.
            If _DaysVal = 0 Then
                StrHfil = StrHfil & "sismedmast.sid_date < To_Date('" & _Chkdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                StrHfil = StrHfil & "sismedmast.sid_date <= To_Date('" & _Chkdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            StrHfil = StrHfil & " and nvl(sismedmast.sic_mark,'N') = 'N'  and  nvl(sismedmast.sic_cancel,'N') ='N'  and  sismedmast.ouc_stock = 'Y'"
            StrHfil = StrHfil & " and  ou_code = '" & HttpContext.Current.Session("IndentOutletCode") & "'"

            ' The subquery checks only that the serial appears among the outlet's open detail
            ' rows; it is not otherwise correlated with the header row.
            StrHfil = StrHfil & " AND sismedmast.sic_slno IN "
            StrHfil = StrHfil & "                (SELECT sic_slno "
            StrHfil = StrHfil & "   FROM sismeddetl "
            StrHfil = StrHfil & "   WHERE     NVL (sic_cancel, 'N') = 'N' "
            StrHfil = StrHfil & " AND   nvl(SIC_MARK,'N') = 'N' "
            StrHfil = StrHfil & " AND OU_CODE = '" & HttpContext.Current.Session("IndentOutletcode") & "') "

            olecmdsearch.CommandText = StrHfil
            Using dt_reader As OleDbDataReader = olecmdsearch.ExecuteReader
                datatable1.Load(dt_reader)
            End Using
            result = datatable1
            Return result
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
            Return result
        Finally
            olecmdsearch.Dispose()
            oleDbCon.Dispose()
        End Try
    End Function
#End Region


End Class
