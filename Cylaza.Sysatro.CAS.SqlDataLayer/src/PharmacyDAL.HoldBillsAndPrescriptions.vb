' Reads pharmacy billing data from an Oracle database through OLE DB: store stock totals, active
' tax rates, held bills with their item lines, doctors' medicine prescriptions, other advices and
' medicines by generic combination. Every method builds a connection from AppSettings and appends
' SQL text with '?' markers, adding each parameter in the same order the markers appear. It then
' loads the reader into a DataTable, or reads one scalar, and disposes command and connection in
' Finally. On any exception a method logs its name, the message and the request URL through
' SaveTextToFile and returns Nothing, so callers must tell Nothing apart from an empty table. The
' Pbn_Slno values listed by GetHoldBillDetails are the keys LoadHoldBillDetails takes.
Imports System.Data.OleDb
Partial Public Class PharmacyDAL


    ''' <summary>
    ''' Returns the total quantity on hand of one item across the Pstmeddetl rows of the current
    ''' session's store, as a string, or Nothing if the query fails.
    ''' </summary>
    Public Function GetStockInStore(ByVal itCode As String) As String
        Dim AppSet As New AppSettings()
        Dim dt As DataTable
        Dim con As OleDbConnection
        Dim cmd As New OleDbCommand()
        Dim sSql As String
        con = New OleDbConnection()
        sSql = ""
        dt = New DataTable
        Dim sCount As String = ""

        Try

            con.ConnectionString = AppSet.GetConnectionString()
            con.Open()

            cmd.Connection = con
            ' Nvl makes a null Itn_Qoh count as zero inside the sum, but Sum over no matching rows
            ' is still null in SQL, not 0.
            sSql = "Select Sum(Nvl(Pstmeddetl.Itn_Qoh,0)) From Pstmeddetl "


            sSql = sSql & "Where Pstmeddetl.It_Code = ? And Psc_Mhcode = ? "
            ' OLE DB binds '?' markers by position, not by name, so the item code must be added
            ' before the store code to match the WHERE clause order.
            cmd.Parameters.AddWithValue("?", itCode & "")
            ' The store filter comes from the "HoCode" session value, so this method needs a live
            ' web request with that session entry set; the caller cannot pass a different store.
            cmd.Parameters.AddWithValue("?", CStr(Web.HttpContext.Current.Session("HoCode") & ""))
            cmd.CommandText = sSql
            ' ExecuteScalar takes the first column of the first row, which here is the single
            ' aggregate value.
            sCount = CStr(cmd.ExecuteScalar() & "")
            Return sCount
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return above as well, so the command and connection are
            ' released on both the success and the error path.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#Region "Load New Hold Bill in Manual Billing"

    ''' <summary>
    ''' Returns the active tax codes with sale and cess percentages, optionally narrowed to
    ''' descriptions containing SearchVal, for picking a tax on a held bill.
    ''' </summary>
    Public Function GetTax(Optional ByVal SearchVal As String = "") As DataTable
        Dim appSetting As New AppSettings()
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        Dim strQry As String = ""
        con = New OleDbConnection()
        cmd = New OleDbCommand()
        Dim dt As New DataTable
        Try
            con.ConnectionString = appSetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Only rows with txc_status 'Y' are listed; a null cess percentage comes back as 0,
            ' and Slno is just the Oracle rownum of each returned row.
            strQry = "SELECT rownum Slno, TX_CODE ,TXC_DESC,TXN_SALPER,TXC_STATUS,nvl(TXN_CESSPER,0) TXN_CESSPER FROM TAX  where txc_status='Y' "
            ' A blank or all-space SearchVal adds no filter and no parameter. Otherwise both sides
            ' are uppercased, so "gst" and "GST" both match a description such as "Gst 12%"
            ' anywhere in the text.
            If SearchVal.Trim() <> "" Then
                strQry += " AND upper(TXC_DESC) like ('%' || ? || '%')"
                cmd.Parameters.AddWithValue("?", SearchVal.ToUpper().Trim())
            End If
            cmd.CommandText = strQry
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As System.Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists held bills of one unit, filtered by patient number or, failing that, by patient name;
    ''' each row carries the Pbn_Slno that LoadHoldBillDetails needs to reopen the bill.
    ''' </summary>
    Public Function GetHoldBillDetails(ByVal ouCode As String, Optional ByVal ptNo As String = "", Optional ByVal sPatname As String = "") As DataTable
        Dim AppSetting As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        Dim strQry As String = ""
        con = New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = AppSetting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Slno numbers the held bills from the highest Pbn_Slno down. Ptage skips zero or missing parts, so 5 years,
            ' 0 months and 3 days gives "5Y 3D " with a trailing space. Gender is null for any
            ' code other than M, F, O or T. Salutation is outer joined here, so bills without one
            ' still appear.
            strQry = "Select Row_Number() Over (Order By Pbn_Slno Desc) Slno, Pbn_Slno," & _
                       "Bmd_Date,Pt_No,Salutation.Sac_Alias,Initcap(Hoc_Ptname) Ptname, Nvl(Bmc_Loadd1,'') Address1,Nvl(Bmc_Loadd2,'') Address2, " & _
                       "Decode(Ptc_Sex,'M','Male','F','Female','O','Other','T','Transgender') Gender," & _
                        "Decode(Nvl(Bmn_Yearage,0),0,'',Bmn_Yearage || 'Y ' ) || " & _
                        " Decode(Nvl(Bmn_Monthage,0),0,'',Bmn_Monthage || 'M ') || " & _
                        "Decode(Nvl(Bmn_Dayage,0),0,'',Bmn_Dayage || 'D ') As Ptage " & _
                    "From Pbillmast_Hold, Salutation " & _
                    "Where Pbillmast_Hold.Sa_Code = Salutation.Sa_Code(+) And Pbillmast_Hold.Ou_Code = ? "
            ' The unit code is always the first bound parameter, matching the first '?' in the
            ' base query.
            cmd.Parameters.AddWithValue("?", ouCode & "")

            ' A non-empty ptNo wins and sPatname is then ignored entirely, so passing both filters
            ' only by patient number.
            If ptNo <> "" Then
                strQry += " And Pbillmast_Hold.Pt_No = ? "
                cmd.Parameters.AddWithValue("?", ptNo)
            Else
                ' The name test is an exact uppercase equality, not a substring match: "john"
                ' finds "JOHN" but not "JOHN DOE". With both filters empty, every held bill of the
                ' unit is returned.
                If sPatname <> "" Then
                    strQry += " And upper(Pbillmast_Hold.HOC_PTNAME) = ? "
                    cmd.Parameters.AddWithValue("?", sPatname.ToUpper)
                End If
            End If
            cmd.CommandText = strQry
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As System.Exception
            AppSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per item line of a single held bill, with the bill's master fields repeated
    ''' on every row, ordered by Itn_Slno so the lines come back in their saved order.
    ''' </summary>
    Public Function LoadHoldBillDetails(ByVal pbnSlno As String) As DataTable
        Dim AppSet As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As OleDbConnection
        Dim strSqlQry As String = ""
        con = New OleDbConnection
        Dim dt As New DataTable
        Try
            con.ConnectionString = AppSet.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Lines, medicine, salutation and medicine category are inner joins, so a bill with no
            ' lines, no salutation, or an item without a category returns no rows. All other
            ' lookups are outer joins and give nulls. Medtype joins one letter per flag set to
            ' 'Y', so a hazardous controlled drug gives "HC". Line breaks are stripped from the
            ' GSTIN, Itn_Breakqty defaults to 1, and the flags default to 'N'.
            strSqlQry = "Select Pbillmast_Hold.Ou_Code,  " & _
                       " Pbillmast_Hold.Pc_Cntrcode,  " & _
                       " Pbillmast_Hold.Bmd_Date,  " & _
                       " Pbillmast_Hold.Bmc_Cacr,  " & _
                       " Pbillmast_Hold.Bmc_Ipop,  " & _
                       " Pbillmast_Hold.Pt_No,  " & _
                       " Pbillmast_Hold.Hoc_Ptname,  " & _
                       " Pbillmast_Hold.Cu_Code,  " & _
                       " Customer.Cuc_Name,replace(replace(Customer.cuc_gstin,chr(10),''),chr(13),'') CUC_GSTIN,nvl(Customer.CUC_APPLYIGST,'N') CUC_APPLYIGST,  " & _
                       " Pbillmast_Hold.Do_Code,  " & _
                       " Doctor.Doc_Name,  " & _
                       " Pbillmast_Hold.Us_Code,  " & _
                       " Pbillmast_Hold.Sa_Code,  " & _
                       " Salutation.Sac_Alias,  " & _
                       " Pbillmast_Hold.Da_Code,  " & _
                       " Discountauthority.Dac_Desc,  " & _
                       " Pbillmast_Hold.Bmn_Advamount,  " & _
                       " Pbillmast_Hold.Ins_Slno,  " & _
                       " Pbillmast_Hold.Bmc_Insclame,  " & _
                       " Pbillmast_Hold.Co_Code,  " & _
                       " Commonmedicinemast.Coc_Desc,  " & _
                       " Pbillmast_Hold.Bmn_Yearage,  " & _
                       " Pbillmast_Hold.Bmn_Monthage,  " & _
                       " Pbillmast_Hold.Bmn_Dayage,  " & _
                       " Pbillmast_Hold.Bmc_Remark,  " & _
                       " Pbillmast_Hold.Mh_Code,  " & _
                       " Pbillmast_Hold.Bmc_Refdocode,  " & _
                       " Refdoctor.Doc_Name Refdoctorname,  " & _
                       " Pbillmast_Hold.Bmc_Mobileno,  " & _
                       " Pbillmast_Hold.Bmc_Loadd1,  " & _
                       " Pbillmast_Hold.Bmc_Loadd2,  " & _
                       " Pbillmast_Hold.Dc_Code,  " & _
                       " Discountcategory.Dcc_Desc,  " & _
                       " Pbillmast_Hold.Ca_Code,  " & _
                       " Creditauthauthority.Cac_Desc,  " & _
                       " Pbillmast_Hold.Bmc_Ptcode,  " & _
                       " Pattype.Ptc_Desc,  " & _
                       " Pbillmast_Hold.Ptc_Sex,  " & _
                       " Pbillmast_Hold.Bmn_Billtocken,  " & _
                       " Pbillmast_Hold.Ins_Phapprovalcode,  " & _
                       " Pbillmast_Hold.Bmc_Empcode,  " & _
                       " Pbillmast_Hold.Sc_Code,  " & _
                       " Schememast.Scc_Desc,  " & _
                       " Pbilldetl_Hold.It_Code ,  " & _
                       " Meddesc.Itc_Desc,  " & _
                       " Pbilldetl_Hold.Bdn_Qty ,  " & _
                       " Pbilldetl_Hold.Bdn_Loose ,  " & _
                       " Pbilldetl_Hold.Rpc_Scheme ,  " & _
                       " Pbilldetl_Hold.Bmn_Disamt ,  " & _
                       " Pbilldetl_Hold.Bmn_Disper ,  " & _
                       " Pbilldetl_Hold.Rpn_Copaymentper ,  " & _
                       " Pbilldetl_Hold.Rpn_Copayment ,  " & _
                       " Pbilldetl_Hold.Pdn_Barcode ,  " & _
                       " Pbilldetl_Hold.Pbn_Slno ,  " & _
                       " Pbilldetl_Hold.Itn_Slno ,  " & _
                       " Pbilldetl_Hold.Pbc_Ipoppakage,  " & _
                       " Pbilldetl_Hold.Bdc_Saletype,  " & _
                       " Pbilldetl_Hold.Dr_Slno,  " & _
                       " Pbilldetl_Hold.Ins_Phdtlapprovalcode,  " & _
                       " Pbilldetl_Hold.Ins_Medappreq,  " & _
                       " Medcategory.Mc_Code,  " & _
                       " Medcategory.Mcc_Alias,  " & _
                       " Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','')  " & _
                       " || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','')  " & _
                       " || Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','')  " & _
                       " || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','')" & _
                       " Medtype,  " & _
                       " Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd,  " & _
                       " Nvl(Meddesc.Itc_Breakable,'N') Itc_Breakable,  " & _
                       " Nvl(Meddesc.Itn_Breakqty,1) Itn_Breakqty,  " & _
                       " Nvl(Medcategory.Mcc_Stockable,'N') Mcc_Stockable,  " & _
                       " Nvl(Meddesc.Itn_Gendisper,0) Itn_Gendisper,  " & _
                       " Nvl(Meddesc.Itn_Mrp,0) Itn_Mrp,  " & _
                       " Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp,  " & _
                       " Tax.Txc_Desc,  " & _
                       " Tax.Tx_Code,  " & _
                       " Nvl(Tax.Txn_Salper,0) Txn_Salper, Nvl(Tax.TXN_CESSPER,0) Cessperc,  " & _
                       " Nvl(Meddesc.Itn_Sgstper,0) Itn_Sgstper,  " & _
                       " Nvl(Meddesc.Itn_Cgstper,0) Itn_Cgstper  " & _
                       " From Pbillmast_Hold,Pbilldetl_Hold,Meddesc,Salutation,  " & _
                       " Doctor,Medcategory,Tax,Refdoctor,Creditauthauthority,  " & _
                       " Customer,Discountauthority,Commonmedicinemast,  " & _
                       " Discountcategory,Pattype,Schememast" & _
                       " Where Pbillmast_Hold.Pbn_Slno    = Pbilldetl_Hold.Pbn_Slno" & _
                       " And Meddesc.It_Code              = Pbilldetl_Hold.It_Code" & _
                       " And Salutation.Sa_Code           = Pbillmast_Hold.Sa_Code" & _
                       " And Meddesc.Mc_Code              = Medcategory.Mc_Code" & _
                       " And Pbilldetl_Hold.Tx_Code       = Tax.Tx_Code(+)" & _
                       " And Pbillmast_Hold.Do_Code       = Doctor.Do_Code(+)" & _
                       " And Pbillmast_Hold.Bmc_Refdocode = Refdoctor.Do_Code(+)" & _
                       " And Pbillmast_Hold.Cu_Code       = Customer.Cu_Code(+)" & _
                       " And Pbillmast_Hold.Da_Code       = Discountauthority.Da_Code(+)" & _
                       " And Pbillmast_Hold.Dc_Code       = Discountcategory.Dc_Code(+)" & _
                       " And Pbillmast_Hold.Ca_Code       = Creditauthauthority.Ca_Code(+)" & _
                       " And Pbillmast_Hold.Bmc_Ptcode    = Pattype.Pt_Code(+)" & _
                       " And Pbillmast_Hold.Co_Code       = Commonmedicinemast.Co_Code(+)" & _
                       " And Pbillmast_Hold.Sc_Code       = Schememast.Sc_Code(+)" & _
                       " And Pbillmast_Hold.Pbn_Slno      = ? " & _
                       " Order by Pbilldetl_Hold.Itn_Slno "
            ' The bill serial number is the only parameter and matches the single '?' at the end
            ' of the WHERE clause.
            cmd.Parameters.AddWithValue("?", pbnSlno & "")
            cmd.CommandText = strSqlQry
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As System.Exception
            AppSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "Get MR PharmacyBilling"

    ''' <summary>
    ''' Returns the medicine lines of one or more drug requests. drSlno is a comma-separated list of
    ''' Dr_Slno values, and the lines are ordered by doctor, request date and the line order within
    ''' each request.
    ''' </summary>
    Public Function GetMedicinePrescriptionDetails(ByVal drSlno As String) As DataTable
        Dim AppSet As New AppSettings()
        Dim dt As DataTable
        Dim con As OleDbConnection
        Dim cmd As New OleDbCommand()
        Dim sSql As String
        con = New OleDbConnection()
        sSql = ""
        dt = New DataTable
        Try
            con.ConnectionString = AppSet.GetConnectionString()
            con.Open()

            cmd.Connection = con
            Dim slnoMarkers As New System.Collections.Generic.List(Of String)
            ' Each list item is trimmed of spaces and single quotes, and blank items are skipped.
            ' For example "'12', '15',," yields two parameters, 12 and 15, and the clause "In
            ' (?,?)".
            For Each slnoItem As String In drSlno.Trim.Split(","c)
                Dim slnoValue As String = slnoItem.Trim().Trim("'"c).Trim()
                ' A marker is added only together with its parameter, so the markers and the bound
                ' values always stay equal in number and order.
                If slnoValue <> "" Then
                    slnoMarkers.Add("?")
                    cmd.Parameters.AddWithValue("?", slnoValue)
                End If
            Next
            ' If drSlno holds no usable value, the clause becomes "In ()", which Oracle rejects,
            ' so the call ends in the Catch and returns Nothing. Days joins the count with the
            ' unit name: Days 5 with Period_Type 'W' gives "5 Weeks", and any other or null type
            ' falls back to " Days". Uom, route, generic combination and other advice are outer
            ' joins, so a missing lookup leaves a null column instead of dropping the line.
            sSql = "Select Doctor.Do_Code,Doctor.Doc_Name,Patdrgreqmst.Drd_Date,Meddesc.Itc_Desc,medgencomb.cmc_desc, " &
                   "Patdrgreqdet.Vsc_Strength Strength,Patdrgreqdet.Vsn_Qty Dosage, " &
                   "Uom.UNC_ALIAS Uom,Patdrgreqdet.Dosage Frequency,Medroute.Mr_Desc Route, " &
                   "Patdrgreqdet.Remarks Remarks,Patdrgreqdet.Drn_Qty Reqqty,Patdrgreqdet.It_Code, " &
                   "Nvl(Patdrgreqdet.Days,'0')|| Decode (Patdrgreqdet.Period_Type, 'H', ' Hours', " &
                   "'D', ' Days', 'W', ' Weeks', 'M', ' Months', 'Y', ' Years', 'T', ' To be continued', ' Days') Days, " &
                   "Patdrgreqmst.Vsc_Slno,Patdrgreqmst.Dr_Slno,Patdrgreqmst.Ins_Slno,PATOTHERADVREQ.PTC_OTHERADV From Patdrgreqdet,Meddesc,Patdrgreqmst,Uom,Medroute,Doctor,medgencomb,PATOTHERADVREQ " &
                   "Where Patdrgreqdet.Dr_Slno In (" & String.Join(",", slnoMarkers) & ") " &
                   "And Patdrgreqmst.Do_Code = Doctor.Do_Code And Patdrgreqmst.Dr_Slno = Patdrgreqdet.Dr_Slno " &
                   "And Meddesc.It_Code = Patdrgreqdet.It_Code " &
                   "And Patdrgreqdet.Un_Code = Uom.Un_Code(+) " &
                   "And meddesc.cm_code = medgencomb.cm_code(+) " &
                   "And Patdrgreqdet.Mr_Code = Medroute.Mr_Code(+) AND Patdrgreqmst.Dr_Slno = PATOTHERADVREQ.Dr_Slno(+) " &
                   "Order By Doctor.Do_Code,Patdrgreqmst.Drd_Date,Patdrgreqdet.Drn_Order"
            cmd.CommandText = sSql

            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            con.Close()
            Return dt

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every other-advice text recorded for one visit, patient and doctor; all three keys
    ''' must match.
    ''' </summary>
    Public Function GetOtherAdvices(ByVal vscSlno As String, ByVal ptNo As String, ByVal doCode As String) As DataTable

        Dim AppSet As New AppSettings

        Dim cmd As New OleDbCommand
        Dim con As OleDbConnection

        Dim strQry As String = ""

        con = New OleDbConnection
        Dim dt As New DataTable

        Try
            con.ConnectionString = AppSet.GetConnectionString()
            con.Open()

            cmd.Connection = con

            ' The three markers are bound in the order visit, patient, doctor, which is the order
            ' the parameters are added below.
            strQry = "Select Ptc_Otheradv From Patotheradvreq " & _
                    "Where Vsc_Slno = ? " & _
                    "And Pt_No = ? " & _
                    "And Do_Code = ? "
            cmd.Parameters.AddWithValue("?", vscSlno & "")
            cmd.Parameters.AddWithValue("?", ptNo & "")
            cmd.Parameters.AddWithValue("?", doCode & "")

            cmd.CommandText = strQry

            Using sdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(sdr)
            End Using

            con.Close()

            Return dt

        Catch ex As System.Exception
            AppSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns at most 50 active generic combinations, ordered by description, optionally narrowed
    ''' to descriptions containing searchVal.
    ''' </summary>
    Public Function GetGenericCombDetails(ByVal searchVal As String) As DataTable
        Dim AppSet As New AppSettings

        Dim cmd As New OleDbCommand
        Dim con As OleDbConnection

        Dim strQry As String = ""

        con = New OleDbConnection
        Dim dt As New DataTable

        Try
            con.ConnectionString = AppSet.GetConnectionString()
            con.Open()

            cmd.Connection = con

            strQry = "Select Cm_Code,Cmc_Desc From Medgencomb "

            ' A null Cmc_Status counts as 'N', so only rows explicitly marked 'Y' are listed.
            strQry += "Where Nvl(Cmc_Status,'N') = 'Y' "

            ' The search value is uppercased and trimmed before binding, while the column is
            ' compared as stored.
            If searchVal <> "" Then
                strQry += " And Cmc_Desc Like ('%' || ? || '%')"
                cmd.Parameters.AddWithValue("?", searchVal.ToUpper().Trim())
            End If

            strQry += "Order By Cmc_Desc"
            ' ROWNUM is applied in an outer query after the inner Order By. That makes the limit
            ' keep the first 50 descriptions in sorted order rather than 50 arbitrary rows.
            strQry = "SELECT * FROM (" & strQry & ") WHERE ROWNUM <= 50"

            cmd.CommandText = strQry

            Using sdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(sdr)
            End Using

            con.Close()

            Return dt

        Catch ex As System.Exception
            AppSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active medicines of one generic combination that have a stock row in the given unit,
    ''' optionally limited to one medicine category and to items with stock, putting the largest
    ''' combined quantity first.
    ''' </summary>
    Public Function GetGenericWiseMedicineDetails(ByVal ouCode As String, ByVal cmCode As String, ByVal mcCode As String, ByVal stockNil As String) As DataTable
        Dim AppSet As New AppSettings

        Dim cmd As New OleDbCommand
        Dim con As OleDbConnection

        Dim strQry As String = ""

        con = New OleDbConnection
        Dim dt As New DataTable

        Try
            con.ConnectionString = AppSet.GetConnectionString()
            con.Open()

            cmd.Connection = con

            ' Qty combines whole units and loose units. With Itn_Losse 0 it is Itn_Qoh alone. With
            ' a whole Itn_Qoh of 5 and Itn_Losse 3 it is the text "5.3". With a fractional Itn_Qoh
            ' of 5.5 and Itn_Losse 3 it adds 0.3, giving 5.8.
            strQry = "Select Meddesc.Itc_Desc,Medgencomb.Cmc_Desc,Medcategory.Mcc_Alias, " &
                     "Nvl(Phameddetl.Itn_Qoh,0) Itn_Qoh,Nvl(Phameddetl.Itn_Losse,0) Itn_Losse, " &
                     "Meddesc.It_Code,Meddesc.Itc_Breakable,Meddesc.Itn_Breakqty,Medcategory.Mcc_Stockable, " &
                     "Medcategory.Mcc_Batchrqd,Meddesc.Itn_Mrp, " &
                     "Medcategory.Mc_Code,Decode(Nvl(Itn_Losse,0),0,Itn_Qoh,Decode(Nvl(Itn_Qoh,0)- Trunc(Nvl(Itn_Qoh,0)),0,Nvl(Itn_Qoh,0)||'.'||Itn_Losse, To_Number(Nvl(Itn_Qoh,0)) + To_Number(0||'.'||Itn_Losse))) Qty, " &
                     "Nvl(Phameddetl.Itn_Reminlvl ,0) Itn_Reminlvl " &
                     "From Meddesc,Medgencomb,Medcategory,Phameddetl " &
                     "Where Meddesc.Cm_Code = Medgencomb.Cm_Code " &
                     "And Medcategory.Mc_Code = Meddesc.Mc_Code " &
                     "And Phameddetl.It_Code = Meddesc.It_Code " &
                     "And Meddesc.Cm_Code = ? "
            ' Parameter order must follow the marker order in the final text: combination code
            ' first, then the optional category, then the unit code appended last.
            cmd.Parameters.AddWithValue("?", cmCode & "")
            ' An empty mcCode adds no category filter and no parameter, so the unit code remains
            ' the last parameter either way.
            If mcCode <> "" Then
                strQry += "And Meddesc.Mc_Code = ? "
                cmd.Parameters.AddWithValue("?", mcCode)
            End If

            ' Only the exact value "N" hides items whose combined quantity is not above zero; any
            ' other stockNil value keeps zero-stock items in the list.
            If stockNil = "N" Then
                strQry += "And Decode(Nvl(Itn_Losse,0),0,Itn_Qoh,Decode(Nvl(Itn_Qoh,0)- Trunc(Nvl(Itn_Qoh,0)),0,Nvl(Itn_Qoh,0)||'.'||Itn_Losse, To_Number(Nvl(Itn_Qoh,0)) + To_Number(0||'.'||Itn_Losse))) >0 "
            End If

            ' "Order By 13" refers to the thirteenth select column, the computed Qty, so
            ' reordering the select list would change the sort.
            strQry += "And Phameddetl.Ou_Code = ? " &
                    "And Meddesc.Itc_Status = 'Y' " &
                    "Order By 13 Desc,Meddesc.Itc_Desc Asc"
            cmd.Parameters.AddWithValue("?", ouCode & "")

            cmd.CommandText = strQry

            Using sdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(sdr)
            End Using


            con.Close()

            Return dt

        Catch ex As System.Exception
            AppSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

End Class
