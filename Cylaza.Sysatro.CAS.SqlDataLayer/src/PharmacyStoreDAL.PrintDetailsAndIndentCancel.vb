' Reads and updates pharmacy store data over OLE DB: item lookup by store, rack search,
' purchase-order and return or issue print data, indent cancellation, supplier-inform flags and a
' monthly-process date check. Each method sets a connection string from the app settings and opens
' the connection. It binds positional "?" parameters in the order the placeholders appear in the
' SQL, then either loads a reader into a DataTable or runs a non-query, and disposes the command
' and connection in Finally. Several methods reuse the class-level _sqlCon, and GetRacklist and
' the two print methods also reuse _OleDbCommand, so each of these resets and reopens them on
' every call. Errors are logged through SaveTextToFile and turned into Nothing, False or 3 rather
' than rethrown. Most log calls and CancelIndent read HttpContext.Current, so these calls assume
' they run inside a web request.
Imports System.Data.OleDb
Imports FentaVo.Mediware.CAS.Core
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Global declaration "

#End Region

    ''' <summary>
    ''' Returns the item only when its status is 'Y', its category is stockable and it has a
    ''' medstore row for the given store, with the category batch flag forced to 'N' when null; any
    ''' error gives Nothing.
    ''' </summary>
    Public Function GetMedicineByItemCode(ByVal itCode As String, ByVal stcode As String) As DataTable

        Dim ocmd As New OleDbCommand
        Dim con As New OleDbConnection
        ' A local AppSettings and a local connection are used here instead of the class-level
        ' _appSetting and _sqlCon, so this method does not disturb the shared connection.
        Dim _appSetting As New AppSettings()
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try

            con.ConnectionString = _appSetting.GetConnectionString()
            con.Open()
            ocmd.Connection = con

            sSql = "   SELECT MEDDESC.ITC_DESC, " & _
               "         MEDDESC.IT_CODE, " & _
               "         MEDDESC.ITC_ALIAS, " & _
               "         MEDCATEGORY.MCC_STOCKABLE, " & _
               "        MEDCATEGORY.MC_CODE, " & _
               "        MEDCATEGORY.MCC_ALIAS, " & _
               "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD " & _
               "    FROM MEDDESC, " & _
               "         MEDCATEGORY " & _
               "   WHERE (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) " & _
               "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            ' OLE DB binds "?" by position, not by name, so the item code must be added before the
            ' store code to match this text.
            sSql = sSql + "         AND Meddesc.It_Code = ? " & _
                  "         AND MEDDESC.it_code IN (SELECT medstore.it_code " & _
                  "                                   FROM medstore " & _
                  "                                  WHERE medstore.st_code = ?)  "
            ocmd.CommandText = sSql
            ocmd.Parameters.AddWithValue("?", If(itCode, String.Empty))
            ' The store code is trimmed, so " S01 " is sent as "S01"; a Nothing item code is sent
            ' as an empty string.
            ocmd.Parameters.AddWithValue("?", stcode.Trim)


            Using dr As OleDbDataReader = ocmd.ExecuteReader()

                dt.Load(dr)
                ' Returning inside Using still disposes the reader, and Finally still disposes the
                ' command and connection.
                Return dt

            End Using

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Searches active racks case-insensitively by description or alias, using the shared _sqlCon
    ''' and _OleDbCommand.
    ''' </summary>
    Public Function GetRacklist(Optional ByVal SearchVal As String = "") As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            ' The command object is shared by the class, so parameters left from an earlier call
            ' must be removed before new ones are bound.
            _OleDbCommand.Parameters.Clear()

            ' At most the first 50 matching racks by description are returned.
            ' A null status counts as inactive.
            sSql = " select RK_CODE,RKC_DESC FROM PSRACKMAST WHERE NVL(RKC_STATUS,'N')='Y'  "
            ' A blank or whitespace-only search value (and Nothing, since Trim and Len treat it as
            ' empty) skips the filter and lists all active racks.
            If Len(Trim(SearchVal)) > 0 Then
                sSql = sSql & "AND (upper(RKC_DESC) like ? or upper(RKC_ALIAS) like ? )"
                ' The same pattern fills both placeholders; for example, " top " becomes "%TOP%",
                ' which matches a description "Top Shelf" or an alias "ATOP".
                _OleDbCommand.Parameters.AddWithValue("?", "%" & Trim(SearchVal).ToUpper & "%")
                _OleDbCommand.Parameters.AddWithValue("?", "%" & Trim(SearchVal).ToUpper & "%")
            End If
            sSql = sSql & " order by RKC_DESC "
            ' Oracle assigns ROWNUM before ORDER BY, so the sorted query is wrapped first and the
            ' limit then applies to the alphabetical order rather than to arbitrary rows.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = sSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores the inform-supplier value on the purchase order with the given serial and returns
    ''' True whenever the update runs, even if no row matched, because the affected-row count is not
    ''' checked.
    ''' </summary>
    Public Function SaveInformToSupplier(ByVal Slno As String, ByVal sInform As String) As Boolean
        ' This local command shadows the class-level _OleDbCommand, but the connection used is
        ' still the shared _sqlCon.
        Dim _OleDbCommand As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sSql = "UPDATE PORDMAST SET POC_INFORMSUPPLIER=? where POC_SLNO=?"
            _OleDbCommand.CommandText = sSql
            ' The SET value is bound before the WHERE serial because the placeholders appear in
            ' that order.
            _OleDbCommand.Parameters.AddWithValue("?", If(sInform, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(Slno, String.Empty))
            _OleDbCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks an indent detail line as cancelled by writing the cancelled quantity, the database
    ''' time, the session user and the remarks. It returns True even when no row matched.
    ''' </summary>
    Public Function CancelIndent(ByVal incslno As String, ByVal itemcode As String, ByVal nQty As Double, ByVal incCanremarks As String) As Boolean
        Dim ocmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            ocmd.Connection = _sqlCon

            sSql = "UPDATE indentdetl set INN_CANQTY=?, " & _
                  "IND_CANDATE=sysdate, " & _
                  "INC_CANUSCODE=?, "
            sSql = sSql & "Inc_Canremarks = ? "
            sSql = sSql & " where inc_slno=? and it_code=? and INC_MHCODE=?"
            ocmd.CommandText = sSql
            ocmd.Parameters.AddWithValue("?", nQty)
            ' A missing "UserCode" session entry converts to Nothing and is then sent as an empty
            ' string.
            ocmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), String.Empty))
            ' Remarks are cut to their first 100 characters, so a 150-character remark is stored
            ' as its first 100.
            ocmd.Parameters.AddWithValue("?", Left(incCanremarks, 100))
            ocmd.Parameters.AddWithValue("?", If(incslno, String.Empty))
            ocmd.Parameters.AddWithValue("?", If(itemcode, String.Empty))
            ' Adding the session "HoCode" value to the key means the same serial and item under a
            ' different INC_MHCODE is left unchanged.
            ocmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), String.Empty))
            ocmd.ExecuteNonQuery()
            con.Close()

            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the purchase orders behind one purchase serial, ordered by PO_NO; the declared type is
    ''' Object but the value is a DataTable, or Nothing on error.
    ''' </summary>
    Public Function GetPODetailsfromPOPrint(ByVal PUCSlNo As String) As Object
        Dim sSql As String = ""
        Dim _OleDbCommand As New OleDbCommand
        Dim con As New OleDbConnection
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Each branch formats the order date as dd/MM/yyyy text, so Poddate comes back as a
            ' string, not a date.
            sSql = "SELECT * FROM ( SELECT DISTINCT pordmast.po_no, "
            sSql = sSql & "  TO_CHAR(pordmast.pod_date,'dd/MM/yyyy')Poddate, "
            sSql = sSql & "  purdetl.it_code, "
            sSql = sSql & "  purdetl.pdc_type "
            sSql = sSql & " FROM Pordmast , "
            sSql = sSql & "  Purdetl, "
            sSql = sSql & "  Grndetl, "
            sSql = sSql & "  purmast "
            ' Type 'G' purchase lines reach the order indirectly: the purchase line points to a
            ' goods-receipt serial, and the receipt's document number is the order serial.
            sSql = sSql & " WHERE Grndetl.Grc_Docno = Pordmast.Poc_Slno "
            sSql = sSql & " AND purmast.puc_Slno    =purdetl.puc_Slno "
            sSql = sSql & " AND purdetl.pdc_type    ='G' "
            sSql = sSql & " AND Purdetl.Pdc_Docno   = Grndetl.Grc_Slno "
            sSql = sSql & " AND purmast. puc_Slno   =? "
            ' UNION ALL keeps rows that both branches return; DISTINCT removes duplicates only
            ' within each branch.
            sSql = sSql & " UNION ALL "
            sSql = sSql & " SELECT DISTINCT pordmast.po_no, "
            sSql = sSql & "  TO_CHAR(pordmast.pod_date,'dd/MM/yyyy')Poddate, "
            sSql = sSql & "  purdetl.it_code, "
            sSql = sSql & "  purdetl.pdc_type "
            sSql = sSql & " FROM Pordmast, "
            sSql = sSql & "  Purdetl "
            sSql = sSql & " WHERE Poc_Slno       = Purdetl.Pdc_Docno "
            ' Type 'P' purchase lines point straight at the order serial.
            sSql = sSql & " AND purdetl.pdc_type ='P' "
            sSql = sSql & " AND purdetl. puc_Slno=?) ORDER BY PO_NO "
            _OleDbCommand.CommandText = sSql
            ' The first placeholder belongs to the goods-receipt branch and the second to the
            ' direct-order branch; both take the same serial.
            _OleDbCommand.Parameters.AddWithValue("?", If(PUCSlNo, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(PUCSlNo, String.Empty))
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()

                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when the last processed date is on or after TranDate, 1 when it is earlier and 3
    ''' on any error. "S" reads store tables keyed by St_Code, and "O" reads outlet tables keyed by
    ''' Ou_Code.
    ''' </summary>
    Public Function CheckMonthlyProcessExists(ByVal StCode As String, ByVal TranDate As Date, Optional ByVal sType As String = "") As Integer

        Dim ocmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim _appSetting As New AppSettings()
        Dim dtPro As New DataTable

        Dim sSql As String = ""
        Dim dt As Date
        Dim dStr As String

        Try
            con.ConnectionString = _appSetting.GetConnectionString()
            con.Open()
            ocmd.Connection = con

            ' With any other sType, including the default empty string, no query text is set and
            ' the call ends in the Catch, returning 3.
            If sType = "S" Then
                'Retrieve Last Processing Date From Monpstclosestock
                sSql = "Select Max(Itd_Mondate) Process_Date,Max(Itd_Mondate) Next_Processing From Monpstclosestock Where St_Code = ? "
                ocmd.Parameters.AddWithValue("?", If(StCode, String.Empty))
            ElseIf sType = "O" Then
                'Retrieve Last Processing Date From Monphaclosestock
                sSql = "Select Max(Itd_Mondate) Process_Date,Max(Itd_Mondate) Next_Processing From Monphaclosestock Where Ou_Code = ? "
                ocmd.Parameters.AddWithValue("?", If(StCode, String.Empty))
            End If

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()

                dtPro.Load(dr)
            End Using

            'Process Date isnot available(Means run first time)
            If IsDBNull(dtPro.Rows(0)("Process_Date")) = True Then

                ' Parameters are cleared so the code bound for the first query is not sent again
                ' ahead of the fallback's placeholders.
                ocmd.Parameters.Clear()
                If sType = "S" Then
                    'Retrieve Store Start Date 
                    sSql = "Select Psd_Stdate As Process_Date From Pstparam Where St_Code = ? "
                    ocmd.Parameters.AddWithValue("?", If(StCode, String.Empty))

                ElseIf sType = "O" Then
                    'Retrieve Pharmacy Open - 1 for first time
                    sSql = "Select Max(Process_Date) Process_Date From ( " & _
                           "Select Oud_Opendate Process_Date From Outlet Where Nvl(Outlet.Ouc_Stock,'N')='Y' And Ouc_Type <> 'P' And Ou_Code = ? " & _
                           "Union All " & _
                           "Select Phd_Open - 1 Process_Date From Pharmacy Where Ou_Code = ?) "
                    ' The outer Max takes the later of the outlet open date (stock-holding,
                    ' non-'P' outlets only) and the pharmacy open date minus one day. For example,
                    ' an outlet opened 10/04 and a pharmacy opened 05/04 give 04/04 and 10/04, so
                    ' 10/04 is used.
                    ocmd.Parameters.AddWithValue("?", If(StCode, String.Empty))
                    ocmd.Parameters.AddWithValue("?", If(StCode, String.Empty))

                End If

                ' A fresh table is needed because Load into the old one would merge columns and
                ' rows from the first query.
                dtPro = New DataTable
                ocmd.CommandText = sSql
                Using dr As OleDbDataReader = ocmd.ExecuteReader()
                    dtPro.Load(dr)
                End Using
            End If

            ' If the fallback finds no row, Rows(0) throws; if it finds a null date, CDate throws.
            ' Either way the method returns 3.
            dt = CDate(dtPro.Rows(0)("Process_Date"))
            ' Formatting with the invariant culture fixes the day-month order regardless of server
            ' locale, and dStr carries no time of day; the result of ConvertToDate is not checked.
            dStr = dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            'Convert to Date
            Dim blnRes As Boolean = _genFun.ConvertToDate(dStr, dt, "dd/MM/yyyy")

            ' For example, a processed date of 31/03 gives 0 for a TranDate of 31/03 and gives 1
            ' for a TranDate of 01/04.
            If dt >= TranDate Then
                Return 0
            Else
                Return 1
            End If

        Catch ex As Exception

            ' This log line does not read HttpContext, so the error path here works without a
            ' request context.
            _appSetting.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return 3

        Finally
            ocmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per credit-note detail line for the given serial, ordered by item code.
    ''' Inner joins to supplier, item and store parameters drop any line that lacks a match in those
    ''' tables.
    ''' </summary>
    Public Function GetReturnStatementForPrint(ByVal CrSlno As String) As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            ' Decode turns purchase type 'P' into 'Pack' and 'B' into 'Box', and anything else,
            ' null included, into 'No'. GST rates come back as text such as "9%". Null credit,
            ' replacement and rejection quantities become 0, and Rpamt and Billno are fixed
            ' columns not read from any table.
            sSql = "Select Crc_Billno,Crd_Billdt,Crnotemast.Cr_Slno,Cr_No, Crnotemast.Crd_Date,Crn_Cramt,Crn_Repamt,Crn_Rejamt, " & _
                   "Crn_Othamt,Crnotemast.Crc_Cancel,Crc_Finyear,Crnotemast.Us_Code, Crnotemast.St_Code,Itc_Batchno," & _
                   "Crnotedetl.Itd_Expdate, Decode(Crnotedetl.Itc_Purtype,'P','Pack','B','Box','No') Itc_Purtype, " & _
                   "Pdn_Rate, Crnotedetl.Tx_Code, Crnotedetl.Itc_Mrptype,Crnotedetl.Itn_Mrp, " & _
                   "Crc_Docslno,Crc_Type,Crc_Docno,Crc_Doctype, " & _
                   "Crc_Itcslno,Crc_Itcdocno,Crnotedetl.It_Code, Crnotedetl.Itn_Strip,Crnotedetl.Itn_Pack,Crnotedetl.Itc_Slno, " & _
                   "Pdn_Qty,Pdn_Free,Pdn_Taxper,Pdn_Taxamt,0.0 Rpamt, Nvl(Crn_Qty,0)Crn_Qty,Nvl(Rpn_Qty,0)Rpn_Qty,Nvl(Rjn_Qty,0)Rjn_Qty, " & _
                   "Crnotemast.Su_Code,Pdn_Barcode,Crnotedetl.Itn_Originalmrp, " & _
                   "Crnotedetl.Cdn_Sgstper ||'%' Cdn_Sgstper, " & _
                   "Crnotedetl.Cdn_Cgstper ||'%' Cdn_Cgstper, " & _
                   "Crnotedetl.Cdn_Igstper ||'%' Cdn_Igstper, " & _
                   "Supplier.Suc_Name,Supplier.Suc_Add1,Supplier.Suc_Add2, " & _
                   "Supplier.Suc_Add3,Supplier.Suc_Add4,Supplier.Suc_Phone, " & _
                   "Supplier.Suc_Gstin,Supplier.Suc_Stcode,Meddesc.Itc_Desc, " & _
                   "Initcap(Pstparam.Psc_Desc) Storename,Meddesc.Itc_Hsncode,''Billno " & _
                   "From Crnotemast,Crnotedetl,Supplier,Meddesc,Pstparam " & _
                   "Where Crnotemast.Cr_Slno = Crnotedetl.Cr_Slno " & _
                   "And Supplier.Su_Code = Crnotemast.Su_Code " & _
                   "And Meddesc.It_Code = Crnotedetl.It_Code " & _
                    "And Pstparam.St_Code=Crnotedetl.St_Code " & _
                   "And Crnotemast.Cr_Slno = ? " & _
                   "Order By Crnotedetl.It_Code Asc "
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("?", If(CrSlno, String.Empty))
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the issue lines for one issue serial with requisition, category, rack, manufacturer
    ''' and tax data. When _sFrom is "REQUEST", M1 is the requested item and M2 the issued item,
    ''' linked through STRMEDISSUEDETL; otherwise M1 and M2 are both the issued item.
    ''' </summary>
    Public Function GetStoreIssueDetailsPrint(ByVal SicSlno As String, Optional ByVal _sFrom As String = "") As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sSql = "  SELECT 'Y' Issued, " & _
                   "    MEDCATEGORY.MCC_DESC MEDCAT, " & _
                   "    M1.ITC_DESC ITEMNAME, " & _
                   "    M1.ITC_ALIAS, " & _
                   "    M1.ITC_PURTYPE, " & _
                   "    M2.ITC_DESC ISSITEM, " & _
                   "    M2.ITC_ALIAS ISSITALIAS,M2.ITC_HSNCODE, " & _
                   "    STRMEDDETL.SRN_QTY REQQTY, " & _
                   "    SISMEDDETL.ITC_BATCHNO BATCHNO, " & _
                   "    SISMEDDETL.ITD_EXPDATE EXPDATE, " & _
                   "    SISMEDDETL.SIN_QTY ISSUEDQTY, " & _
                   "    (SISMEDDETL.SIN_STQOH - SISMEDDETL.SIN_QTY ) BALQTY, " & _
                   "       (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY) BALREQQTY, " & _
                   "    SISMEDDETL.ITN_MRP MRP, " & _
                   "    (SISMEDDETL.ITN_MRP*SISMEDDETL.SIN_QTY)AMOUNT, " & _
                   "    STRMEDMAST.SRD_DATE REQDATE, " & _
                   "    STRMEDMAST.SR_NO INDENTNO,STRMEDMAST.SRC_REQUEST REQBY, " & _
                   "    NVL(SISMEDDETL.SIC_UOMTYPE,'N') SIC_UOMTYPE, " & _
                   "    NVL(SISMEDDETL.SIN_UOMQTY,SISMEDDETL.SIN_QTY) SIN_UOMQTY, " & _
                   "    NVL(STRMEDDETL.SRC_UOMTYPE,'N') SRC_UOMTYPE, " & _
                   "    NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY) SRN_UOMQTY, " & _
                   "    MEDCATEGORY.MCC_BATCHRQD MCC_BATCHRQD,nvl(SISMEDDETL.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP,  " & _
                   "    PSRACKMAST.RKC_DESC,MEDMANUF.MFC_DESC,nvl(SISMEDDETL.ITN_PRATE,0) ITN_PRATE,SISMEDDETL.tx_code,TAX.TXN_PURPER,TAX.TXN_SALPER, " & _
                   "    decode(SISMEDDETL.ITC_DOCTYPE,'P',(select nvl(PDN_RATE,0) || '@' || nvl(PDN_DISAMT,0) || '@' || nvl(PDN_DISPER,0) || '@' || nvl(PDN_FREE,0) || '@' ||  nvl(PDN_TAXPER,0) || '@' ||  nvl(PDN_SGSTPER,0) || '@' ||  nvl(PDN_CGSTPER,0) || '@' || nvl(PDN_IGSTPER,0)" & _
                   "    from purdetl where PUC_SLNO=SISMEDDETL.ITC_DOCNO  and IT_CODE=SISMEDDETL.IT_CODE and ITC_SLNO=SISMEDDETL.ITC_SLNO )," & _
                   "    'G',(select nvl(GRN_RATE,0) || '@' || nvl(GRN_DISAMT,0) || '@' || nvl(GRN_DISPER,0) || '@' ||" & _
                   "nvl(GRN_FREE,0) || '@' ||  nvl(GRN_TAXPER,0)  || '@' ||  nvl(GDN_SGSTPER,0) || '@' ||  nvl(GDN_CGSTPER,0)  || '@' || nvl(GDN_IGSTPER,0) from " & _
                   "    grndetl where GRC_SLNO=SISMEDDETL.ITC_DOCNO  and IT_CODE=SISMEDDETL.IT_CODE and ITC_SLNO=SISMEDDETL.ITC_SLNO )," & _
                   "NVL(ITN_PRATE,0)" & _
                   "      || '@'" & _
                   "      || 0" & _
                   "      || '@'" & _
                   "      || 0" & _
                   "      || '@'" & _
                   "      || 0" & _
                   "      || '@'" & _
                   "      || NVL(TAX.TXN_PURPER,0)" & _
                   "      || '@'" & _
                   "      || NVL(M1.ITN_SGSTPER,0)" & _
                   "      || '@'" & _
                   "      || NVL(M1.ITN_CGSTPER,0)" & _
                   "      || '@'" & _
                   "      || 0) PurRate,SISMEDMAST.SIC_FINYEAR FinYear " & _
                   "  FROM SISMEDMAST, " & _
                   "    SISMEDDETL, " & _
                   "    MEDDESC M1, " & _
                   "    MEDDESC M2, " & _
                   "    STRMEDMAST, " & _
                   "    STRMEDDETL, " & _
                   "    MEDCATEGORY, "
            ' The FROM list and the WHERE fragments below must change together: STRMEDISSUEDETL is
            ' listed only in "REQUEST" mode, where it is also joined.
            If _sFrom = "REQUEST" Then
                sSql = sSql & "    STRMEDISSUEDETL, "
            End If
            ' The (+) outer joins keep issues that have no requisition header or line in the
            ' default mode; "REQUEST" mode adds plain conditions on those tables that make them
            ' required.
            sSql = sSql & "    PSTMEDDETL, " & _
                         "    PSRACKMAST ,MEDMANUF,TAX " & _
                         "  WHERE SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO " & _
                         "  AND SISMEDMAST.SR_NO      =STRMEDMAST.SRC_SLNO(+) " & _
                         "  AND STRMEDMAST.SRC_SLNO   =STRMEDDETL.SRC_SLNO(+) "
            If _sFrom = "REQUEST" Then
                sSql = sSql & "  AND M1.IT_CODE          = STRMEDISSUEDETL.IT_CODE " & _
                              "  AND M2.IT_CODE          = STRMEDISSUEDETL.SMC_ISSITCODE "
            Else
                sSql = sSql & "  AND M1.IT_CODE          = SISMEDDETL.IT_CODE " & _
                              "  AND M2.IT_CODE          = SISMEDDETL.IT_CODE "
            End If
            sSql = sSql & "  AND M1.MC_CODE          =MEDCATEGORY.MC_CODE " & _
                          "  AND SISMEDDETL.tx_code  =TAX.tx_code(+) " & _
                          "  AND SISMEDMAST.SIC_SLNO=? "
            ' The first parameter is added right after its placeholder is appended, and the
            ' "REQUEST" placeholder comes later in the text. Any reordering of fragments must keep
            ' AddWithValue calls in text order.
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, String.Empty))
            If _sFrom = "REQUEST" Then
                sSql = sSql & "  AND strmeddetl.src_slno = " & _
                              "    (SELECT sr_no FROM SISMEDMAST WHERE SIC_SLNO=? " & _
                              "    ) " & _
                              "  AND strmeddetl.IT_CODE           =STRMEDISSUEDETL.IT_CODE " & _
                              "  AND STRMEDISSUEDETL.SIC_SLNO     =SISMEDDETL.SIC_SLNO " & _
                              "  AND STRMEDISSUEDETL.src_slno     =SISMEDMAST.sr_no " & _
                              "  AND STRMEDISSUEDETL.SMC_ISSITCODE=SISMEDDETL.IT_CODE "
                _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, String.Empty))
            End If
            ' PSTMEDDETL is an inner join on item and store, so only items with a store detail row
            ' appear; rack and manufacturer are outer joins and come back null when absent.
            sSql = sSql & "  AND SISMEDDETL.IT_CODE           = PSTMEDDETL.IT_CODE " & _
                          "  AND SISMEDDETL.ST_CODE           = PSTMEDDETL.ST_CODE " & _
                          "  AND PSTMEDDETl.RK_CODE           = PSRACKMAST.RK_CODE(+) " & _
                    " AND  M1.MF_CODE=MEDMANUF.MF_CODE (+) "

            ' The shared command is executed only after every fragment and parameter is in place,
            ' and Finally disposes it with the shared connection.
            _OleDbCommand.CommandText = sSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
