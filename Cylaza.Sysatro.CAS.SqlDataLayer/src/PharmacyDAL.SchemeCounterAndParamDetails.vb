' Reads pharmacy setup data from an Oracle database over OLE DB. It covers the insurance schemes
' linked to a patient insurance entry, active patient types, one counter's settings, an outlet's
' pharmacy and hospital parameters, and colour codes. Each method opens its own connection from
' AppSettings and builds its SQL. It binds any values to positional ? placeholders and loads the
' reader fully into a DataTable. The command and connection are then disposed in Finally, and no
' state is kept between calls. On any error a method logs through SaveTextToFile and then throws a
' wrapped exception, so these methods never return Nothing.
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core.PharmacyBO
Imports System
Imports System.Web
Imports System.Configuration

Partial Public Class PharmacyDAL
    ''' <summary>
    ''' Returns the scheme code and description for the schemes reached from one patinsurance entry
    ''' through its policy, limited to the head-office code held in the session under HoCode. A null
    ''' insslno is bound as an empty string, which Oracle treats as NULL, so no row matches and the
    ''' table comes back empty.
    ''' </summary>
    Public Function GetSchemeDetls(Optional ByVal insslno As String = "") As DataTable 'Added for Multi Policy
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim sqlConnection As New OleDbConnection
        Dim olecmd As New OleDbCommand
        Dim sSQL As String = ""

        Try

            ' Each call gets a fresh connection. Finally disposes the command and connection on
            ' both the return path and the throw path.
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            olecmd.Connection = sqlConnection
            ' The Multi app setting picks the query. A missing key counts as N, and any value
            ' other than exactly N, such as Y, takes the two-part query below.
            Dim sMulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(sMulti) Then
                sMulti = "N"
            End If
            If sMulti = "N" Then
                sSQL = "SELECT POLICYMASTER.sc_code, "
                sSQL += "  schememast.scc_desc "
                sSQL += "FROM patinsurance, "
                sSQL += "  POLICYMASTER, "
                sSQL += "  schememast "
                sSQL += "  WHERE patinsurance.IN_CODE=POLICYMASTER.IN_CODE "
                sSQL += "  AND patinsurance.PO_CODE  =POLICYMASTER.PO_CODE "
                sSQL += "  AND POLICYMASTER.sc_code  =schememast.sc_code "
                sSQL += "  AND patinsurance.ins_slno =?"
                ' OLE DB binds by position and ignores the @ names, so each AddWithValue must
                ' follow its ? in the same order. A missing session value converts to Nothing and
                ' is then bound as an empty string.
                olecmd.Parameters.AddWithValue("@insslno", If(insslno, ""))
                sSQL += "  AND POLICYMASTER.MH_CODE  =? "
                olecmd.Parameters.AddWithValue("@hocode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            Else
                sSQL = "SELECT POLICYMASTER.sc_code, "
                sSQL += "  schememast.scc_desc "
                sSQL += "FROM patinsurance, "
                sSQL += "  POLICYMASTER, "
                sSQL += "  schememast "
                sSQL += "  WHERE patinsurance.IN_CODE=POLICYMASTER.IN_CODE "
                sSQL += "  AND patinsurance.PO_CODE  =POLICYMASTER.PO_CODE "
                sSQL += "  AND POLICYMASTER.sc_code  =schememast.sc_code "
                ' First part: only entries with no tp_code, joined to the policy on both insurer
                ' code and policy code.
                sSQL += "  AND patinsurance.tp_code     IS NULL "
                sSQL += "  AND patinsurance.ins_slno =?"
                olecmd.Parameters.AddWithValue("@insslno1", If(insslno, ""))
                sSQL += "  AND POLICYMASTER.MH_CODE  =? "
                olecmd.Parameters.AddWithValue("@hocode1", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                ' UNION ALL keeps duplicates, so a scheme reached by both parts appears twice.
                ' Second part: the join uses policy code and tp_code instead of insurer code.
                ' Entries with a null tp_code never match here, because null never equals
                ' anything.
                sSQL += "  UNION ALL "
                sSQL += "  SELECT POLICYMASTER.sc_code, "
                sSQL += "  schememast.scc_desc "
                sSQL += "  FROM patinsurance, "
                sSQL += "  POLICYMASTER, "
                sSQL += "  schememast "
                sSQL += "  WHERE  patinsurance.PO_CODE  =POLICYMASTER.PO_CODE "
                sSQL += "  AND POLICYMASTER.tp_CODE     =PATINSURANCE.tp_CODE "
                sSQL += "  AND POLICYMASTER.sc_code  =schememast.sc_code "
                sSQL += "  AND patinsurance.ins_slno =?"
                olecmd.Parameters.AddWithValue("@insslno2", If(insslno, ""))
                sSQL += "  AND POLICYMASTER.MH_CODE  =? "
                ' This branch binds four values in order: entry, head office, entry, head office.
                olecmd.Parameters.AddWithValue("@hocode2", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            End If
            olecmd.CommandText = sSQL
            Using dr As OleDbDataReader = olecmd.ExecuteReader()
                ' Load reads every row before the reader closes, so the returned table stays
                ' usable after the connection is disposed.
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caught exception is kept as InnerException, and the message names this method
            ' for the caller.
            Throw New Exception("Failed to PharmacyDAL GetSchemeDetls.", ex)
        Finally
            'Dispose the Command object
            olecmd.Dispose()
            'Dispose the connection object
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists patient types whose status is Y, sorted by description. Nvl makes a null status count
    ''' as inactive.
    ''' </summary>
    Public Function GetPattypeNameAndCode() As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim sqlConnection As New OleDbConnection
        Dim olecmd As New OleDbCommand
        Dim sSQL As String = ""

        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            olecmd.Connection = sqlConnection

            sSQL = "Select Pt_Code,Ptc_Desc From Pattype Where Nvl(Ptc_Status,'N') = 'Y' Order By Ptc_Desc Asc"
            olecmd.CommandText = sSQL
            Using dr As OleDbDataReader = olecmd.ExecuteReader()
                dt.Load(dr)
            End Using
            sqlConnection.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to PharmacyDAL GetPattypeNameAndCode.", ex)
        Finally
            'Dispose the Command object
            olecmd.Dispose()
            'Dispose the connection object
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Phcounter row for one counter code. The table is empty when the code is unknown
    ''' or null, since null is bound as an empty string.
    ''' </summary>
    Public Function GetPhCounterDetails(ByVal cnCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim sqlConnection As New OleDbConnection
        Dim olecmd As New OleDbCommand
        Dim sSQL As String = ""

        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            olecmd.Connection = sqlConnection

            sSQL = "Select Pcn_Cash,Pcn_Cash_Mret,Pcn_Crdt,Pcn_Crdt_Mret, " _
                & "Pcn_Comp,Pcn_Comp_Mret,Pcn_Ip,Pcn_Ip_Mret,Psn_Lopno, Psn_Mopno," _
                & "Pcc_Seperate,Pcn_Forward,Pcn_Backward,Pcc_Roundall " _
                & "From Phcounter Where Pc_Cntrcode = ?"
            olecmd.Parameters.AddWithValue("@cncode", If(cnCode, ""))
            olecmd.CommandText = sSQL
            Using dr As OleDbDataReader = olecmd.ExecuteReader()
                dt.Load(dr)
            End Using
            sqlConnection.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' This message says GetPhcounter, while the log line above takes the method's real
            ' name from reflection.
            Throw New Exception("Failed to PharmacyDAL GetPhcounter.", ex)
        Finally
            'Dispose the Command object
            olecmd.Dispose()
            'Dispose the connection object
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the parameter row of one outlet within one hospital code, joined with its pharmacy,
    ''' outlet and multihospital rows.
    ''' </summary>
    Public Function GetParamDetails(ByVal mhCode As String, ByVal ouCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim sqlConnection As New OleDbConnection
        Dim olecmd As New OleDbCommand
        Dim sSQL As String = ""

        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            olecmd.Connection = sqlConnection

            ' Nvl gives callers fixed defaults instead of nulls. Flags wrapped in Nvl mostly read
            ' N, Rgn_Value1 to 3 and Pcn_Creditdecround read 0, and Phn_Crbilldefcopy reads 1.
            ' Phc_Phwisependreq and MHC_DEFAULTBARCODE_INBILLING read Y, and MHC_GSTIN reads a
            ' single space. The (+) outer joins keep the row when the credit-bill colour code or
            ' the nil-tax code has no match, leaving Rgc_Value and TXC_DESC null. Hospital has no
            ' join condition, so each parameter row repeats once per Hospital row.
            sSQL = "Select Phc_Ptno_Req,Nvl(Phc_Passreq,'N') Phc_Passreq,Phc_Cashtype,Phc_Phwiseadvsettlement,nvl(Hospital.HOC_CREDITCARDEXPDT,'N')HOC_CREDITCARDEXPDT, " _
                    & "Phc_Credittype,Phc_Barcode,Phc_Complitype,Phc_Stockinbill, " _
                    & "Phc_Ippatenttype,Phc_Bill_Pataddress,Phc_Opcredittype, " _
                    & "Phc_Nameedit,Phc_Creditbill_Rgcode,Phn_Salesexpirygraceday, " _
                    & "Phc_Validinsurance_Check,Auto_Prescription,Prescription_Port, " _
                    & "Psc_Prescreqfrmbill,Psn_Prescriptionform,Prescription_Bw, " _
                    & "Prescription_Fw,Phn_Billform,Psn_Back,Psn_Forw,Phc_Colorprint, " _
                    & "Psn_Totbilltocken,Psn_Currentblltken,Phc_Mretmark,Phc_Received, " _
                    & "Phc_Ret_Tobilloutletonly,Phc_Default_Balanceprint,Phc_Mretorder, " _
                    & "Phc_Nonstockableret,Phc_Catgreq_Storreq,Phc_Multireq,Phc_Outlet, " _
                    & "Phc_Directdeptissuemark,Phc_Purrate_Deptret,Psc_Reqselection, " _
                    & "Autorefresh_Penreq,Phc_Storereqaliasentry,Phc_Billno,Psc_Bltype, " _
                    & "Psn_Lcshno,Psn_Mcshno,Psn_Lcrdno,Psn_Mcrdno,Psn_Lcmpno,Psn_Mcmpno, " _
                    & "Psn_Linpno,Psn_Minpno,Phn_Streqno,Phn_Deptret,Psn_Issno,Phn_Medprod, " _
                    & "Psn_Stretno,Phn_Coll,Psn_Damagno,Psn_Pettyno,Usc_Rights_Phwise, " _
                    & "Phc_Single_Storeret,Phn_Expirylimitdays,Phc_Hideexpsupp,Psn_Cess, " _
                    & "Phc_List_Reordlvlitem,Nvl(Phn_Crbilldefcopy,1) Phn_Crbilldefcopy,Psc_Print,Phc_Sep_Cashcollection, " _
                    & "Phd_Cutoffdt,Phn_Advform,Phc_Footer, " _
                    & "Phc_Acceptauthority,Phc_Acceptdiscountcategory,Phn_Mretnlimitdays, " _
                    & "Phc_Listinindent,Phc_Preprint,Phc_Batchselect,Phc_Samepttypebill, " _
                    & "Phc_Rndtype,Phn_Round,Hoc_Listallphlabbills,Hoc_Printlonglogo, " _
                    & "Hoc_Cinnumber,Hoc_Nonptdefault_Ptcode,Hoc_Erxurl, " _
                    & "Hoc_Pattype_Wise_Bill,Hoc_Genericvalidation,Hoc_Webemr, " _
                    & "Hoc_Phrateupdate_All,Mhc_Nonptaddreq_Bill,Mhc_Creditbillvalidation, " _
                    & "Mhc_Stockadj_Physicalqty,Oun_Strereqdays, " _
                    & "Rgc_Value,Nvl(Rgn_Value1,0) Rgn_Value1, " _
                    & "Nvl(Rgn_Value2,0) Rgn_Value2,Nvl(Rgn_Value3,0) Rgn_Value3, " _
                    & "nvl(Phaparam.PHC_ZeroStockItem,'N')PHC_ZeroStockItem, " _
                    & "nvl(Phaparam.phc_insseparatebillprint,'N')phc_insseparatebillprint, " _
                    & "nvl(Phaparam.PHC_PRIORAPPR_WITHOUTSTOCK,'N')PHC_PRIORAPPR_WITHOUTSTOCK, " _
                    & "nvl(Multihospital.MHC_TAXONNET,'N')MHC_TAXONNET, " _
                    & "nvl(Multihospital.MHC_PHTAXCALCINPATIENTMODE,'N')MHC_PHTAXCALCINPATIENTMODE, " _
                    & "nvl(Multihospital.MHC_GSTIN,' ')MHC_GSTIN, " _
                    & "nvl(Multihospital.MHC_GST,'N')MHC_GST ,HOSPITAL.CURRANCY, " _
                    & "   nvl(Multihospital.mhc_userwisecashclose,'N')mhc_userwisecashclose, " _
                    & "   Nvl(Phc_Phwisependreq,'Y') Phc_Phwisependreq,Multihospital.MHC_NILTXCODE,TAX.TXC_DESC,nvl(Multihospital.MHC_REQCESSB2B,'N') MHC_REQCESSB2B, " _
                    & "Nvl(Phc_Qmanagtoken,'N') Phc_Qmanagtoken, " _
                    & "Nvl(PHC_BLOCKCREDITNONREGPAT,'N') PHC_BLOCKCREDITNONREGPAT,NVL(MHC_IPMRPCALCBASEDON,'N')MHC_IPMRPCALCBASEDON, " _
                    & "NVL(MHC_ALLOWPROFITRLESSPRATE,'N')MHC_ALLOWPROFITRLESSPRATE,nvl(Phaparam.PHC_STICKERPRINT,'N') PHC_STICKERPRINT,nvl(Multihospital.mhc_B2BBillPrint,'N') mhc_B2BBillPrint" _
                    & ",Pharmacy.phc_add4,Pharmacy.PHC_NAME,Phaparam.PHC_CHARINBILLNO,Nvl(Pcn_Creditdecround,0) Pcn_Creditdecround,nvl(Multihospital.MHC_DEFAULTBARCODE_INBILLING,'Y')MHC_DEFAULTBARCODE_INBILLING " _
                    & "From Phaparam,Pharmacy,Hospital,Multihospital,Outlet,Rgbcolor,tax " _
                    & "Where Phaparam.Ou_Code = Pharmacy.Ou_Code " _
                    & "And Phaparam.Phc_Mhcode = Multihospital.Mh_Code " _
                    & "And Pharmacy.Ou_Code = Outlet.Ou_Code And Phaparam.Phc_Creditbill_Rgcode = Rgbcolor.Rg_Code(+) And Multihospital.MHC_NILTXCODE = tax.tx_Code(+) And Phaparam.Ou_Code=? " _
                    & "And Phaparam.Phc_Mhcode = ?"
            ' The outlet code binds before the hospital code. This matches the placeholder order
            ' in the SQL, not the order of the method's arguments.
            olecmd.Parameters.AddWithValue("@oucode", If(ouCode, ""))
            olecmd.Parameters.AddWithValue("@mhcode", If(mhCode, ""))
            olecmd.CommandText = sSQL
            Using dr As OleDbDataReader = olecmd.ExecuteReader()
                dt.Load(dr)
            End Using
            sqlConnection.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to PharmacyDAL GetParamDetails.", ex)
        Finally
            'Dispose the Command object
            olecmd.Dispose()
            'Dispose the connection object
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns Rgbcolor rows sorted by Rgc_Value. When sString is given, it is appended after Where
    ''' as SQL text, so it must be a complete condition on Rgbcolor columns. Empty or Nothing
    ''' returns every row, because VB compares Nothing as equal to an empty string.
    ''' </summary>
    Public Function GetRgbDetails(ByVal sString As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim sqlConnection As New OleDbConnection
        Dim olecmd As New OleDbCommand
        Dim sSQL As String = ""

        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            olecmd.Connection = sqlConnection

            sSQL = "Select Rg_Code,Rgc_Value,Rgn_Value1, " _
                & "Rgn_Value2, Rgn_Value3 " _
                & "From Rgbcolor "
            If sString <> "" Then sSQL += " Where " & sString
            ' The Order By is always appended after the condition, so sString must not carry its
            ' own Order By clause.
            sSQL += " Order By Rgc_Value Asc"
            olecmd.CommandText = sSQL
            Using dr As OleDbDataReader = olecmd.ExecuteReader()
                dt.Load(dr)
            End Using
            sqlConnection.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to PharmacyDAL GetRgbDetails.", ex)
        Finally
            'Dispose the Command object
            olecmd.Dispose()
            'Dispose the connection object
            sqlConnection.Dispose()
        End Try
    End Function

End Class
