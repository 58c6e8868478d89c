' Looks up pharmacy items, their stock batches, the working bill date and new bill numbers from an
' Oracle database through OLE DB. Each method opens its own connection from AppSettings and
' disposes it in Finally. Queries are built as strings with positional ? markers. Each optional
' filter appends its SQL fragment and binds its value straight after, so marker order and
' parameter order stay in step. GetMedicineList feeds an item search of at most 50 rows, and
' GetMedicineByBatch and GetItemWiseMedicineByBatch list unexpired batches of one item, earliest
' expiry first; on any error a method logs the exception with the request URL and returns Nothing
' instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyDAL
#Region "Pharmacy Item Search"

    ''' <summary>
    ''' Get list of medicine in combobox for pharmacy screens based on user entered text.
    ''' </summary>
    Public Function GetMedicineList(ByVal MhCode As String, ByVal OuCode As String, ByVal isZeroStock As String, Optional ByVal schemecode As String = "", Optional ByVal categoryCode As String = "", Optional ByVal OrgItCode As String = "", Optional ByVal ip As String = "", Optional ByVal Searchval As String = "", Optional ByVal cmCode As String = "", Optional ByVal sGenericDisplay As String = "") As DataTable
        ' Builds one query for the item search box. It finds active items held at the outlet whose
        ' description contains the search text, adds category, unit, tax and optional scheme
        ' details, then sorts the rows and keeps the first 50.
        Dim ac As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim dr As OleDbDataReader
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = ac.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The search is wrapped in an outer select because Oracle assigns Rownum before Order
            ' By at the same level. Filtering Rownum <= 50 outside keeps the first 50 rows of the
            ' sorted list, not 50 unordered rows.
            strQuery = "select * from ("
            strQuery = strQuery & "Select Meddesc.It_Code,Meddesc.Itc_Desc,Meddesc.Mc_Code,Medcategory.Mcc_Alias, "
            ' Stock merges whole units (Itn_Qoh) and loose units (Itn_Losse) into one number. With
            ' no loose part, Qoh is used as is. A whole Qoh of 12 with loose 5 is joined as text
            ' into 12.5. A fractional Qoh of 12.3 with loose 5 is added as 12.3 + 0.5 = 12.8.
            strQuery = strQuery & "Decode(Nvl(Phameddetl.Itn_Losse,0),0,Phameddetl.Itn_Qoh,Decode(Nvl(Phameddetl.Itn_Qoh,0) - "
            strQuery = strQuery & " Trunc(Nvl(Phameddetl.Itn_Qoh,0)),0,Nvl(Phameddetl.Itn_Qoh,0)||'.'||Phameddetl.Itn_Losse, "
            strQuery = strQuery & " To_Number(Nvl(Phameddetl.Itn_Qoh,0))+ To_Number(0||'.'||Phameddetl.Itn_Losse))) Stock, "
            strQuery = strQuery & "Nvl(Meddesc.Itc_Defsaletype,'N') Itc_Defsaletype, Nvl(Meddesc.Itc_Hazardous,'N') Itc_Hazardous,"
            strQuery = strQuery & "Nvl(Meddesc.Itc_Highvalue,'N') Itc_Highvalue,Nvl(Meddesc.Itc_Highrisk,'N') Itc_Highrisk,"
            strQuery = strQuery & "Nvl(Itc_Controlleddrug,'N') Itc_Controlleddrug, Uom.Unc_Alias,"
            strQuery = strQuery & "Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd,Nvl(Meddesc.Itc_Breakable,'N') Itc_Breakable,"
            strQuery = strQuery & "Nvl(Meddesc.Itn_Breakqty,1) Itn_Breakqty,Nvl(Medcategory.Mcc_Stockable,'N') Mcc_Stockable, "
            strQuery = strQuery & "Nvl(Meddesc.Itn_Gendisper,0) Itn_Gendisper,Nvl(Meddesc.Itn_Mrp,0) Itn_Mrp, "
            strQuery = strQuery & "Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp,Tax.Txc_Desc,Tax.Tx_Code,Nvl(Tax.Txn_Salper,0) Txn_Salper,Nvl(Tax.TXN_CESSPER,0) TXN_CESSPER, "
            strQuery = strQuery & "Nvl(Itn_Sgstper,0) Itn_Sgstper,Nvl(Itn_Cgstper,0) Itn_Cgstper,Nvl(Itn_Reminlvl,0) Itn_Reminlvl,Nvl(Meddesc.Itc_Drgcode,'') Itc_Drgcode,nvl(Meddesc.ITN_PACK,'0')ITN_PACK,nvl(Meddesc.ITN_STRIP,'0')ITN_STRIP, "

            ' Scheme columns come from an outer-joined Schememedicine only when a scheme code is
            ' given. Otherwise constant placeholders keep the same column names, so the result has
            ' one shape either way.
            If schemecode <> "" Then
                If ip = "" Then
                    strQuery = strQuery & "Nvl(Schememedicine.Sc_Status,'N') Sc_Status,Nvl(Schememedicine.Sc_Code,'') Sc_Code, "
                    strQuery = strQuery & "Nvl(Schememedicine.Ins_Approvalreq,'N') Ins_Approvalreq "
                Else
                    ' When ip is not empty, Smc_Ipappovalreq decides approval if present, falling
                    ' back to Ins_Approvalreq and then 'N'.
                    strQuery = strQuery & "Nvl(Schememedicine.Sc_Status,'N') Sc_Status,Nvl(Schememedicine.Sc_Code,'') Sc_Code, "
                    strQuery = strQuery & "Nvl(Smc_Ipappovalreq,Nvl(Schememedicine.Ins_Approvalreq,'N')) Ins_Approvalreq "
                End If
            Else
                strQuery = strQuery & "'N' Sc_Status,'' Sc_Code,'N' Ins_Approvalreq "
            End If
            ' With sGenericDisplay "Y" the CMC_DESC column needs medgencomb in the From list and
            ' the cm_code join below. These three blocks must change together or the query breaks.
            If sGenericDisplay = "Y" Then
                strQuery = strQuery & ",medgencomb.CMC_DESC "
            End If
            strQuery = strQuery & "From Meddesc,Phameddetl,Medcategory,Uom,Tax "
            If schemecode <> "" Then strQuery = strQuery & ",Schememedicine "
            If sGenericDisplay = "Y" Then
                strQuery = strQuery & ",medgencomb "
            End If
            strQuery = strQuery & "Where Meddesc.It_Code = Phameddetl.It_Code "
            If sGenericDisplay = "Y" Then
                strQuery = strQuery & "And Meddesc.cm_code = medgencomb.cm_code "
            End If
            ' Tax is outer-joined, so items with no tax code still appear. Category and unit are
            ' inner joins, so an item lacking either is dropped. Only items with Itc_Status 'Y'
            ' that have a Phameddetl row for the outlet are listed.
            strQuery = strQuery & "And Meddesc.Tx_Code = Tax.Tx_Code(+) And Meddesc.Mc_Code = Medcategory.Mc_Code And Meddesc.Un_Code = Uom.Un_Code And Meddesc.Itc_Status = 'Y' And Phameddetl.Ou_Code = ? "
            ' OLE DB binds ? markers by position, not by name. Each AddWithValue here sits right
            ' after the fragment holding its marker, and any new filter must keep that pairing.
            ' Appending "" turns Nothing into an empty string.
            cmd.Parameters.AddWithValue("OuCode", OuCode & "")
            If categoryCode <> "" Then
                strQuery = strQuery & "And Meddesc.Mc_Code = ? "
                cmd.Parameters.AddWithValue("categoryCode", categoryCode)
            End If
            If cmCode <> "" Then
                strQuery = strQuery & "And Meddesc.Cm_Code = ? "
                cmd.Parameters.AddWithValue("cmCode", cmCode.Trim)
            End If
            If OrgItCode <> "" Then
                ' Keeps only items whose Cm_Code equals the Cm_Code of the item OrgItCode.
                strQuery = strQuery & "And Meddesc.Cm_Code In (Select Cm_Code From Meddesc Where It_Code = ?) "
                cmd.Parameters.AddWithValue("OrgItCode", OrgItCode)
            End If
            ' With isZeroStock "N", items of stockable categories need merged stock above zero.
            ' Non-stockable categories evaluate to 1 and always pass. Any other value of
            ' isZeroStock adds no stock filter.
            If isZeroStock = "N" Then
                strQuery = strQuery & "And Decode(Nvl(Medcategory.Mcc_Stockable,'N'),'Y',(Decode(Nvl(Phameddetl.Itn_Losse,0),0,Phameddetl.Itn_Qoh,Decode(Nvl(Phameddetl.Itn_Qoh,0) - Trunc(Nvl(Phameddetl.Itn_Qoh,0)),0,Nvl(Phameddetl.Itn_Qoh,0)||'.'||Phameddetl.Itn_Losse, "
                strQuery = strQuery & " To_Number(Nvl(Phameddetl.Itn_Qoh,0))+ To_Number(0||'.'||Phameddetl.Itn_Losse)))),1) > 0 "
            End If
            If schemecode <> "" Then
                ' Every Schememedicine condition carries (+), including the bound scheme and Mh
                ' codes, so the join stays outer. Items outside the scheme still return, and Nvl
                ' turns their missing Sc_Status into 'N'.
                strQuery = strQuery & "And Phameddetl.It_Code = Schememedicine.It_Code(+) And Schememedicine.Sc_Code(+) = ? And Schememedicine.Scc_Mhcode(+)=? "
                cmd.Parameters.AddWithValue("schemecode", schemecode)
                cmd.Parameters.AddWithValue("MhCode", MhCode & "")
            End If
            ' The Like pattern is assembled in SQL around the bound value, so the user's text
            ' never becomes part of the query text.
            strQuery = strQuery & "And Meddesc.Itc_Desc Like '%' || ? || '%' "
            cmd.Parameters.AddWithValue("Searchval", Searchval & "")
            If Searchval.Trim <> "" Then
                ' A non-blank search ranks rows by where the text first occurs in the description,
                ' then alphabetically. For "PARA", a name starting with it (position 1) sorts
                ' before one containing it at position 3. The text is bound a second time because
                ' each ? needs its own parameter.
                strQuery = strQuery & "      Order By instr(Meddesc.Itc_Desc,?),Meddesc.Itc_Desc Asc"
                cmd.Parameters.AddWithValue("SearchvalOrder", Searchval)
            Else
                strQuery = strQuery & "      Order By Meddesc.Itc_Desc Asc"
            End If
            strQuery = strQuery & "  ) where Rownum <= 50 "
            cmd.CommandText = strQuery
            ' The reader is read fully into the DataTable and closed by Using before the
            ' connection is closed.
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            con.Close()
            Return dt

        Catch ex As Exception
            ' Logs class, method, message and the current web request's raw URL, then returns
            ' Nothing. Callers must test for Nothing rather than for an empty table.
            ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection closes it even when an exception skipped the Close call
            ' above.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Following function is used to get list of medicine based on batch available for particular pharmacy
    ''' </summary>
    Public Function GetMedicineByBatch(ByVal oucode As String, ByVal itemcode As String, Optional ByVal Searchval As String = "", Optional ByVal batchno As String = "", Optional ByVal doctype As String = "", Optional ByVal docno As String = "", Optional ByVal itcslno As String = "", Optional ByVal saletype As String = "", Optional ByVal barCode As String = "") As DataTable
        ' Lists batches at an outlet for one item, or for a scanned barcode. Each stock row is
        ' joined with its item, category, two tax rows and the outlet's Phaparam row, earliest
        ' expiry first.
        Dim ac As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim dr As OleDbDataReader
        Dim strQuery As String = ""
        Dim dtRes As New DataTable
        Try
            con.ConnectionString = ac.GetConnectionString
            con.Open()
            cmd.Connection = con

            strQuery = "Select Meddesc.It_Code,Meddesc.Itc_Desc,Phamedstock.Itc_Batchno, "
            strQuery = strQuery & "Nvl(Phamedstock.Pdn_Barcode,'') Pdn_Barcode, "
            strQuery = strQuery & "To_Char(Phamedstock.Itd_Expdate,'dd/MM/yyyy') Itd_Expdate , "
            strQuery = strQuery & "Nvl(Phamedstock.Itc_Mrptype,'N') Itc_Mrptype, "
            strQuery = strQuery & "Nvl(Meddesc.Itc_Defsaletype,'N') Itc_Saletype, "
            strQuery = strQuery & "Nvl(Phamedstock.Itn_Mrp,0) Itn_Mrp, "
            strQuery = strQuery & "Nvl(Meddesc.Itn_Strip,'0') Itn_Strip, "
            strQuery = strQuery & "Nvl(Meddesc.Itn_Pack,'0') Itn_Pack, "
            strQuery = strQuery & "Nvl(Phamedstock.Tx_Code,'') Tx_Code, "
            strQuery = strQuery & "Nvl(Tax.Txc_Desc,'') Txc_Desc, "
            strQuery = strQuery & "Nvl(Tax.Txn_Salper,0) Txn_Salper,"
            strQuery = strQuery & "Nvl(Tax.TXN_CESSPER,0) Cessperc, "
            strQuery = strQuery & "Nvl(Meddesc.Tx_Code,'') MedTx_Code, "
            ' The Med* tax columns come from the item master's tax code (alias A). Tx_Code,
            ' Txc_Desc and Txn_Salper above come from the batch's own code. Both joins are outer,
            ' so a missing code still returns the batch.
            strQuery = strQuery & "Nvl(A.Txc_Desc,'') MedTxc_Desc, "
            strQuery = strQuery & "Nvl(A.Txn_Salper,0) MedTxn_Salper, "
            strQuery = strQuery & "Nvl(Phamedstock.Itc_Docno,'') Itc_Docno, "
            strQuery = strQuery & "To_Char(Phamedstock.Itd_Docdt,'dd/mm/yyyy') Itd_Docdt, "
            strQuery = strQuery & "Nvl(Phamedstock.Itc_Doctype,'') Itc_Doctype, "
            strQuery = strQuery & "Nvl(Phamedstock.Itc_Slno,'') Itc_Slno, "
            strQuery = strQuery & "Nvl(Phamedstock.Itn_Prate,0) Itn_Prate, "
            strQuery = strQuery & "Nvl(Phamedstock.Itc_Purtype,0) Itc_Purtype, "
            strQuery = strQuery & "Nvl(Phamedstock.Su_Code,'') Su_Code, "
            strQuery = strQuery & "Phamedstock.It_Code, "
            strQuery = strQuery & "Phamedstock.Ou_Code, "
            strQuery = strQuery & "Floor(Nvl(Phamedstock.Itn_Loose,'0')) Itn_Loose, "
            ' Qty uses the same whole-plus-loose merge as the item search, then Floor drops the
            ' loose fraction. For example, Itn_Qty 12 with Itn_Loose 5 gives 12.5, then 12.
            strQuery = strQuery & "Floor(Decode(Nvl(Phamedstock.Itn_Loose,0),0,Phamedstock.Itn_Qty,Decode(Nvl(Phamedstock.Itn_Qty,0) - Trunc(Nvl(Phamedstock.Itn_Qty,0)),0,Nvl(Phamedstock.Itn_Qty,0) || '.' ||Phamedstock.Itn_Loose, "
            strQuery = strQuery & "To_Number(Nvl(Phamedstock.Itn_Qty,0)) + To_Number(0 || '.' || Phamedstock.Itn_Loose)))) Qty, "

            strQuery = strQuery & "Floor(Nvl(Phamedstock.Itn_Qty,0))Itn_Qty , "

            ' Priority is the constant 0 in every row.
            strQuery = strQuery & "0 Priority, Nvl(Phamedstock.Itn_Originalmrp,'0') Itn_Originalmrp, "
            strQuery = strQuery & "Nvl(Phaparam.Psn_Cess,0) Psn_Cess, "

            strQuery = strQuery & "Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd, Nvl(Meddesc.Itc_Breakable,'N') Itc_Breakable,"
            strQuery = strQuery & "Nvl(Meddesc.Itn_Breakqty,1) Itn_Breakqty, Nvl(Medcategory.Mcc_Stockable,'N') Mcc_Stockable, "
            strQuery = strQuery & "Nvl(Meddesc.Itn_Gendisper,0) Itn_Gendisper, Nvl(Itn_Sgstper,0) Itn_Sgstper,"
            ' Medtype concatenates one letter per flag set to 'Y': H hazardous, V high value, R
            ' high risk, C controlled. An item that is both hazardous and controlled gives "HC".
            strQuery = strQuery & "Nvl(Itn_Cgstper,0) Itn_Cgstper, Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || "
            strQuery = strQuery & "Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype, "

            ' The reorder level comes from a scalar subquery on Phameddetl for the same item and
            ' outlet. Oracle raises an error if that subquery finds more than one row.
            strQuery = strQuery & "(Select Nvl(Itn_Reminlvl,0) From Phameddetl Where It_Code = Meddesc.It_Code And Ou_Code = Phamedstock.Ou_Code) Itn_Reminlvl, "

            strQuery = strQuery & "Meddesc.Mc_Code,Medcategory.Mcc_Alias "
            strQuery = strQuery & "From Phamedstock,Phaparam,Tax,Meddesc,Tax A,Medcategory "
            strQuery = strQuery & "Where Phamedstock.Tx_Code = Tax.Tx_Code(+) And Meddesc.Tx_Code = A.Tx_Code(+) "

            strQuery = strQuery & "And Meddesc.It_Code = Phamedstock.It_Code And Meddesc.Mc_Code = Medcategory.Mc_Code "
            strQuery = strQuery & " And Phamedstock.Ou_Code = ? "
            cmd.Parameters.AddWithValue("oucode", oucode & "")

            ' The item code marker is left out when a barcode is given. The barcode gets its own
            ' marker further down, added in order, so marker count and parameter order still agree.
            If barCode = "" Then
                strQuery = strQuery & "And Phamedstock.It_Code = ? "
                cmd.Parameters.AddWithValue("itemcode", itemcode & "")
            End If

            ' A batch qualifies only while its expiry date minus the grace days is on or after
            ' today. For example, expiry on the 10th with 3 grace days is last listed on the 7th.
            ' Today is formatted with the invariant culture so the text always fits the dd/MM/yyyy
            ' mask passed to To_Date.
            strQuery = strQuery & " And Phamedstock.Itd_Expdate-Nvl(Phn_Salesexpirygraceday,0) >= To_Date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', "
            strQuery = strQuery & " 'dd/MM/yyyy') "

            ' Phaparam is tied to the outlet only through this bound code and supplies Psn_Cess.
            strQuery = strQuery & "And Phaparam.Ou_Code = ? "
            cmd.Parameters.AddWithValue("PhaparamOucode", oucode & "")

            ' The batch must hold at least one sale unit of the item's default sale type. 'B'
            ' needs Itn_Pack × Itn_Strip (pack 10, strip 15 gives 150), and 'P' needs Itn_Strip
            ' (15). Any other type compares against 0, so only the quantity's sign matters.
            strQuery = strQuery & "And Nvl(Phamedstock.Itn_Qty,0) >= Decode(Nvl(Meddesc.Itc_Defsaletype,'N'),'B', "
            strQuery = strQuery & "(Select Nvl(Meddesc.Itn_Pack,0) * Nvl(Meddesc.Itn_Strip,0) From Meddesc "
            strQuery = strQuery & "Where Meddesc.It_Code=Phamedstock.It_Code), "
            strQuery = strQuery & "'P',(Select Nvl(Meddesc.Itn_Strip,0) "
            strQuery = strQuery & "From Meddesc Where Meddesc.It_Code=Phamedstock.It_Code),0) "

            ' Batch number is a substring match, with the text bound as a value.
            If batchno <> "" Then
                strQuery = strQuery & "And Phamedstock.Itc_Batchno Like '%' || ? || '%' "
                cmd.Parameters.AddWithValue("batchno", batchno)
            End If
            ' Document number, document type and serial number are exact matches, each added and
            ' bound only when given.
            If docno <> "" Then
                strQuery = strQuery & "And Phamedstock.Itc_Docno = ?"
                cmd.Parameters.AddWithValue("docno", docno)
            End If
            If doctype <> "" Then
                strQuery = strQuery & "And Phamedstock.Itc_Doctype = ?"
                cmd.Parameters.AddWithValue("doctype", doctype)
            End If
            If itcslno <> "" Then
                strQuery = strQuery & "And Phamedstock.Itc_Slno = ?"
                cmd.Parameters.AddWithValue("itcslno", itcslno)
            End If
            ' The barcode column is numeric: a scan of digits is bound and compared as a number, so
            ' leading zeros do not matter, and a scan with any other character matches no batch.
            If barCode <> "" Then
                ' "And 1 = 0" adds no marker and no parameter, so the binding order above is
                ' unaffected.
                If barCode Like "*[!0-9]*" Then
                    strQuery = strQuery & "And 1 = 0 "
                Else
                    strQuery = strQuery & "And Phamedstock.Pdn_Barcode = ? "
                    cmd.Parameters.AddWithValue("barCode", barCode)
                End If
            End If
            ' Earliest expiry comes first, so the first row is the batch closest to expiry, with
            ' ties broken by batch number.
            strQuery = strQuery & "Order By Phamedstock.Itd_Expdate Asc,Phamedstock.Itc_Batchno Asc"

            cmd.CommandText = strQuery
            dr = cmd.ExecuteReader
            Using dr
                dtRes.Load(dr)
            End Using
            con.Close()
            Return dtRes

        Catch ex As Exception
            ' Same logging as the item search. Nothing tells the caller the lookup failed.
            ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Itemwise Batches on the basis of sale type
    ''' </summary>
    Public Function GetItemWiseMedicineByBatch(ByVal oucode As String, ByVal itemcode As String, Optional ByVal saleType As String = "", Optional ByVal Searchval As String = "", Optional ByVal batchno As String = "", Optional ByVal doctype As String = "", Optional ByVal docno As String = "", Optional ByVal itcslno As String = "") As DataTable
        ' Lists unexpired batches of one item at an outlet using a caller-chosen sale type rather
        ' than the item's default. It returns batch, tax and cost columns but none of the
        ' item-master or category columns that GetMedicineByBatch adds.
        Dim ac As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim dr As OleDbDataReader
        Dim strQuery As String = ""
        Dim dtRes As New DataTable
        Try
            con.ConnectionString = ac.GetConnectionString
            con.Open()
            cmd.Connection = con

            strQuery = "  SELECT PHAMEDSTOCK.ITC_BATCHNO,nvl(PHAMEDSTOCK.PDN_BARCODE,'')PDN_BARCODE,    "
            strQuery = strQuery & "    TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'dd/mm/yyyy') ITD_EXPDATE ,"
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITC_MRPTYPE,'N')ITC_MRPTYPE,    "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITN_MRP,0)ITN_MRP,    "
            ' Strip and pack sizes here are read from the batch row in Phamedstock, not from the
            ' item master as in GetMedicineByBatch.
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITN_STRIP,'0')ITN_STRIP,    "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITN_PACK,'0')ITN_PACK,    "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.TX_CODE,'') TX_CODE,    "
            strQuery = strQuery & "         nvl(TAX.TXN_SALPER,0) TXN_SALPER, nvl(TAX.TXN_CESSPER,0) TXN_CESSPER,   "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITC_DOCNO,'')ITC_DOCNO,    "
            strQuery = strQuery & "         TO_CHAR(PHAMEDSTOCK.ITD_DOCDT,'dd/mm/yyyy') ITD_DOCDT ,"
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITC_DOCTYPE,'')ITC_DOCTYPE,     "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITC_SLNO,'')ITC_SLNO,    "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITN_PRATE,0)ITN_PRATE,    "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.ITC_PURTYPE,0)ITC_PURTYPE,    "
            strQuery = strQuery & "         nvl(PHAMEDSTOCK.SU_CODE,'')SU_CODE,    "
            strQuery = strQuery & "         PHAMEDSTOCK.IT_CODE,    "
            strQuery = strQuery & "         PHAMEDSTOCK.OU_CODE,    "
            strQuery = strQuery & "         floor(nvl(PHAMEDSTOCK.ITN_LOOSE,'0')) ITN_LOOSE, "
            strQuery = strQuery & "           floor(decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0,nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE)))) qty, "
            strQuery = strQuery & "        floor(nvl(PHAMEDSTOCK.ITN_QTY,0))ITN_QTY  , "

            strQuery = strQuery & "            0 PRIORITY, "
            strQuery = strQuery & "            NVL(PHAMEDSTOCK.ITN_ORIGINALMRP,'0') ITN_ORIGINALMRP, "
            strQuery = strQuery & "            nvl(PHAPARAM.PSN_CESS,0)PSN_CESS  "

            strQuery = strQuery & "    FROM PHAMEDSTOCK,PHAPARAM,    "
            strQuery = strQuery & "         TAX   "
            ' Tax is an inner join here, so a batch whose tax code has no Tax row is not returned.
            strQuery = strQuery & "   WHERE ( PHAMEDSTOCK.TX_CODE = TAX.TX_CODE ) and   "

            ' Markers appear in the order outlet, item, then outlet again for Phaparam, followed
            ' by the optional filters. The bindings are added in exactly that order.
            strQuery = strQuery & "          phamedstock.ou_code=? and "
            cmd.Parameters.AddWithValue("oucode", oucode & "")
            strQuery = strQuery & "          phamedstock.it_code =? and "
            cmd.Parameters.AddWithValue("itemcode", itemcode & "")
            strQuery = strQuery & "          PHAPARAM.OU_CODE =?  "
            cmd.Parameters.AddWithValue("PhaparamOucode", oucode & "")
            ' Applies the same grace-day expiry rule, with the same invariant-culture date, as
            ' GetMedicineByBatch.
            strQuery = strQuery & "          AND  phamedstock.itd_expdate-Nvl(Phn_Salesexpirygraceday,0) >=TO_DATE ('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "

            If batchno <> "" Then
                strQuery = strQuery & "AND (PHAMEDSTOCK.ITC_BATCHNO LIKE '%' || ? || '%')"
                cmd.Parameters.AddWithValue("batchno", batchno)
            End If
            If docno <> "" Then
                strQuery = strQuery & "AND PHAMEDSTOCK.ITC_DOCNO =?"
                cmd.Parameters.AddWithValue("docno", docno)
            End If
            If doctype <> "" Then
                strQuery = strQuery & "AND PHAMEDSTOCK.ITC_DOCTYPE =?"
                cmd.Parameters.AddWithValue("doctype", doctype)
            End If
            If itcslno <> "" Then
                strQuery = strQuery & "AND PHAMEDSTOCK.ITC_SLNO =?"
                cmd.Parameters.AddWithValue("itcslno", itcslno)
            End If

            ' saleType 'B' requires a full pack × strip quantity and 'P' a full strip. Any other
            ' non-empty value requires at least one whole or one loose unit. An empty saleType
            ' adds no quantity filter, so batches without stock are listed as well.
            If saleType <> "" Then
                If saleType = "B" Then
                    strQuery = strQuery & "AND nvl(PHAMEDSTOCK.ITN_QTY,0)>=(SELECT NVL(MEDDESC.ITN_PACK,0) * NVL(MEDDESC.ITN_STRIP,0) FROM MEDDESC WHERE MEDDESC.IT_CODE=PHAMEDSTOCK.IT_CODE ) "
                ElseIf saleType = "P" Then
                    strQuery = strQuery & "AND nvl(PHAMEDSTOCK.ITN_QTY,0)>=(SELECT  NVL(MEDDESC.ITN_STRIP,0) FROM MEDDESC WHERE MEDDESC.IT_CODE=PHAMEDSTOCK.IT_CODE ) "
                Else
                    strQuery = strQuery & " and  (FLOOR( PHAMEDSTOCK.ITN_QTY ) > 0 or  FLOOR( PHAMEDSTOCK.ITN_LOOSE ) > 0)  "
                End If
            End If

            ' Sorts earliest expiry first, then by batch number, matching GetMedicineByBatch.
            strQuery = strQuery & " ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC, PHAMEDSTOCK.ITC_BATCHNO asc"
            cmd.CommandText = strQuery
            dr = cmd.ExecuteReader
            Using dr
                dtRes.Load(dr)
            End Using
            con.Close()
            Return dtRes

        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Global Bill Date
    ''' </summary>
    Public Function GetBillDate(ByVal oucode As String, ByVal mhcode As String) As String
        ' Returns the pharmacy's working date for the outlet and Mh code as dd/mm/yyyy text. If no
        ' date is stored, it falls back to the database's current date.
        Dim ac As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strQuery As String = ""
        Dim dtResult As New DataTable
        Dim strRes As String = ""
        Try
            con.ConnectionString = ac.GetConnectionString
            con.Open()
            cmd.Connection = con
            strQuery = " Select TO_CHAR(PHD_WDATE,'dd/mm/yyyy') PHD_WDATE FROM PHARMACY "
            strQuery = strQuery + "where OU_CODE= ? and PRC_MHCODE =?"
            cmd.Parameters.AddWithValue("oucode", oucode & "")
            cmd.Parameters.AddWithValue("mhcode", mhcode & "")

            cmd.CommandText = strQuery
            ' Appending "" turns a missing row or a null date into an empty string, and that empty
            ' result triggers the fallback below.
            strRes = cmd.ExecuteScalar & ""
            If strRes = "" Then
                strQuery = " select to_char(sysdate,'dd/MM/yyyy') from dual  "
                ' The fallback query has no markers, so the two bound parameters are cleared
                ' before the command is reused.
                cmd.Parameters.Clear()
                cmd.CommandText = strQuery
                strRes = cmd.ExecuteScalar
            End If
            Return strRes
        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure Nothing is returned, which callers can tell apart from a date string.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Pharmacy Bill Number
    ''' </summary>
    Public Function GeneratePharmacyBillNo(ByVal v_rpccacr As String, ByVal v_patient As String, ByVal oucode As String, ByVal v_billno As String) As String
        ' Gets a bill number from the database function gen_pha_billno, passing the four arguments
        ' in the order bound below. It returns the result as text, an empty string when the
        ' function yields null, or Nothing on error.
        Dim ac As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strQuery As String = ""
        Dim tran As OleDbTransaction
        Dim Record As String = ""
        Try
            con.ConnectionString = ac.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The command is attached to the transaction because OLE DB refuses to run a command
            ' on a connection with a pending transaction unless the command's Transaction property
            ' is set.
            tran = con.BeginTransaction
            cmd.Transaction = tran
            ' The function is called through Select ... From Dual so that ExecuteScalar reads its
            ' single value. The four bound values must follow the function's argument order.
            strQuery = "SELECT gen_pha_billno(?,?,?,?) FROM DUAL"
            cmd.Parameters.AddWithValue("v_rpccacr", v_rpccacr & "")
            cmd.Parameters.AddWithValue("v_patient", v_patient & "")
            cmd.Parameters.AddWithValue("oucode", oucode & "")
            cmd.Parameters.AddWithValue("v_billno", v_billno & "")
            cmd.CommandText = strQuery
            Record = cmd.ExecuteScalar & ""
            Return Record
        Catch ex As Exception
            ' Logs in the same way as the other methods and returns Nothing, so an empty string
            ' and Nothing mean different outcomes to the caller.
            ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

End Class
