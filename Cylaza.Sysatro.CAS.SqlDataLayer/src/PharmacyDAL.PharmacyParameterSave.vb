' Writes pharmacy parameter settings from six DTOs into Phaparam, Multihospital, Hospital,
' Pharmacy, Phcounter and Outlet inside one OleDb transaction, appends an Applog audit row, and
' commits only when every statement succeeds; it also reads common medicine sets and their item
' lines into DataTables. Each method opens its own connection from AppSettings.GetConnectionString
' and disposes it in Finally. Positional ? markers are bound in the order parameters are added, so
' SQL text and AddWithValue calls must change together. Session keys UserCode and HoCode are read
' through HttpContext, so these methods need a live web request with session state. Failures are
' logged through AppSettings.SaveTextToFile and reported as False or Nothing rather than rethrown.
Imports System.Configuration
Imports System.Data.OleDb
Imports system.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyDAL

#Region "Pharmacy Parameter Setting"

    ''' <summary>
    ''' Runs seven statements on one connection and transaction in a fixed order: Phaparam,
    ''' Multihospital, Hospital, Pharmacy, Phcounter, Outlet, then the Applog insert. The outlet and
    ''' hospital codes used as keys for Pharmacy, Phcounter and Outlet come from _pharmacyParamDto,
    ''' not from their own DTOs. Returns True only after Commit; any exception rolls back every
    ''' earlier update and returns False, so callers see all-or-nothing.
    ''' </summary>
    Public Function SavePharmacyParameter(ByVal _pharmacyParamDto As Cylaza.Sysatro.CAS.Core.PharmacyParamDto, ByVal _multihospitalDto As Cylaza.Sysatro.CAS.Core.MultiHospitalDto, ByVal _hospitalDto As Cylaza.Sysatro.CAS.Core.HospitalDto, ByVal _pharamDto As Cylaza.Sysatro.CAS.Core.PharmDto, ByVal _outletDto As Cylaza.Sysatro.CAS.Core.OutletDto, ByVal _phCounterDto As Cylaza.Sysatro.CAS.Core.PhCounterDto) As Boolean
        Dim objSettings As New AppSettings
        Dim _conn As New OleDbConnection
        Dim _comm As New OleDbCommand
        Dim _strQuery As String

        ' Stays Nothing if Open or BeginTransaction throws; the Catch block tests for that before
        ' calling Rollback.
        Dim transaction As OleDbTransaction

        Try
            _conn.ConnectionString = objSettings.GetConnectionString
            _conn.Open()
            _comm.Connection = _conn
            transaction = _conn.BeginTransaction ' begin the transaction
            ' The command must carry the transaction for every Execute, because OleDb rejects a
            ' command on a connection with a pending local transaction when its Transaction
            ' property is not set.
            _comm.Transaction = transaction
            'For Update Phaparam

            With _pharmacyParamDto
                ' Text flags are bound through ? markers while numeric fields and the quoted
                ' Phn_Coll are concatenated into the SQL, so only the ? columns count toward the
                ' parameter list below: 42 markers here, ending at phc_insseparatebillprint.
                _strQuery = "Update Phaparam Set Phc_Ptno_Req = ?,Phc_Passreq = ?, " _
                          & "Phc_Cashtype = ?,Phc_Phwiseadvsettlement = ?, " _
                          & "Phc_Credittype = ?,Phc_Barcode = ?,Phc_Complitype = ?, " _
                          & "Phc_Stockinbill = ?,Phc_Ippatenttype = ?, " _
                          & "Phc_Bill_Pataddress = ?,Phc_Opcredittype = ?, " _
                          & "Phc_Nameedit = ?,Phc_Creditbill_Rgcode = ?, " _
                          & "Phn_Salesexpirygraceday = " & .Phn_Salesexpirygraceday & ", " _
                          & "Phc_Validinsurance_Check = ?,Auto_Prescription = ?, " _
                          & "Prescription_Port = ?,Psc_Prescreqfrmbill = ?, " _
                          & "Psn_Prescriptionform = " & .Psn_Prescriptionform & ",Prescription_Bw = " & .Prescription_Bw & ", " _
                          & "Prescription_Fw = " & .Prescription_Fw & ",Phn_Billform = " & .Phn_Billform & ",Psn_Back = " & .Psn_Back & ", " _
                          & "Psn_Forw = " & .Psn_Forw & ",Phc_Colorprint = ?,Psn_Totbilltocken = " & .Psn_Totbilltocken & ", " _
                          & "Psn_Currentblltken = " & .Psn_Currentblltken & ",Phc_Mretmark = ?, " _
                          & "Phc_Received = ?,Phc_Ret_Tobilloutletonly = ?, " _
                          & "Phc_Default_Balanceprint = ?,Phc_Mretorder = ?, " _
                          & "Phc_Nonstockableret = ?,Phc_Catgreq_Storreq = ?, " _
                          & "Phc_Multireq = ?,Phc_Outlet = ?, " _
                          & "Phc_Directdeptissuemark = ?,Phc_Purrate_Deptret = ?, " _
                          & "Psc_Reqselection = ?,Autorefresh_Penreq = ?, " _
                          & "Phc_Storereqaliasentry = ?,Phc_Billno = ?, " _
                          & "Psc_Bltype = ?,Psn_Lcshno = " & .Psn_Lcshno & ",Psn_Mcshno = " & .Psn_Mcshno & ", " _
                          & "Psn_Lcrdno = " & .Psn_Lcrdno & ",Psn_Mcrdno = " & .Psn_Mcrdno & ",Psn_Lcmpno = " & .Psn_Lcmpno & ", " _
                          & "Psn_Mcmpno = " & .Psn_Mcmpno & ",Psn_Linpno = " & .Psn_Linpno & ",Psn_Minpno = " & .Psn_Minpno & ", " _
                          & "Phn_Streqno = " & .Phn_Streqno & ",Phn_Deptret = " & .Phn_Deptret & ",Psn_Issno = " & .Psn_Issno & ", " _
                          & "Phn_Medprod = " & .Phn_Medprod & ", Psn_Stretno = " & .Psn_Stretno & ",Phn_Coll = '" & .Phn_Coll & "', " _
                          & "Psn_Damagno = " & .Psn_Damagno & ",Psn_Pettyno = " & .Psn_Pettyno & ", " _
                          & "Phn_Expirylimitdays = " & .Phn_Expirylimitdays & ",Psn_Cess = " & .Psn_Cess & ", " _
                          & "Phn_Crbilldefcopy = " & .Phn_Crbilldefcopy & ",Phn_Advform = " & .Phn_Advform & ", " _
                          & "Phc_Footer = ?,Usc_Rights_Phwise = ?, " _
                          & "Phc_Single_Storeret = ?,Phc_Hideexpsupp = ?, " _
                          & "Phc_List_Reordlvlitem = ?," _
                          & "Psc_Print = ?, " _
                          & "Phc_Sep_Cashcollection = ?, " _
                          & "phc_insseparatebillprint = ?," _
                          & ""

                ' Nothing on the date field means no cutoff, and the column is set to Null.
                ' Otherwise the date is formatted with dd/MM/yyyy and parsed by To_Date with the
                ' same mask, so changing one pattern without the other would swap day and month or
                ' fail.
                If (Not (.Phd_Cutoffdt = Nothing)) Then
                    _strQuery = _strQuery + "Phd_Cutoffdt = To_Date('" + New  ClassDbFunctions().GetDateString(.Phd_Cutoffdt, "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                Else
                    _strQuery = _strQuery + "Phd_Cutoffdt =Null, "
                End If

                ' Adds the last three flag markers (43 to 45) and the Ou_Code key as marker 46;
                ' Pcn_Creditdecround is concatenated, not bound.
                _strQuery = _strQuery + "Phc_Qmanagtoken = ?," & _
                               "PHC_BLOCKCREDITNONREGPAT = ?," & _
                               "PHC_STICKERPRINT=?, " & _
                           "Pcn_Creditdecround = " & .Pcn_Creditdecround & " " & _
                           "Where Ou_Code = ?"
                ' OleDb ignores the "?" names and binds by position, so these 46 values must
                ' follow the marker order in the SQL exactly. If(x, "") substitutes an empty
                ' string whenever a property is Nothing.
                _comm.Parameters.Clear()
                _comm.Parameters.AddWithValue("?", If(.Phc_Ptno_Req, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Passreq, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Cashtype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Phwiseadvsettlement, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Credittype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Barcode, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Complitype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Stockinbill, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Ippatenttype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Bill_Pataddress, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Opcredittype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Nameedit, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Creditbill_Rgcode, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Validinsurance_Check, ""))
                _comm.Parameters.AddWithValue("?", If(.Auto_Prescription, ""))
                _comm.Parameters.AddWithValue("?", If(.Prescription_Port, ""))
                _comm.Parameters.AddWithValue("?", If(.Psc_Prescreqfrmbill, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Colorprint, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Mretmark, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Received, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Ret_Tobilloutletonly, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Default_Balanceprint, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Mretorder, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Nonstockableret, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Catgreq_Storreq, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Multireq, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Outlet, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Directdeptissuemark, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Purrate_Deptret, ""))
                _comm.Parameters.AddWithValue("?", If(.Psc_Reqselection, ""))
                _comm.Parameters.AddWithValue("?", If(.Autorefresh_Penreq, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Storereqaliasentry, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Billno, ""))
                _comm.Parameters.AddWithValue("?", If(.Psc_Bltype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Footer, ""))
                _comm.Parameters.AddWithValue("?", If(.Usc_Rights_Phwise, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Single_Storeret, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Hideexpsupp, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_List_Reordlvlitem, ""))
                _comm.Parameters.AddWithValue("?", If(.Psc_Print, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Sep_Cashcollection, ""))
                ' InsPrintneeded fills phc_insseparatebillprint; the property and column names
                ' differ and only the position links them.
                _comm.Parameters.AddWithValue("?", If(.InsPrintneeded, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Qmanagtoken, ""))
                ' CreditBillForRegPat fills PHC_BLOCKCREDITNONREGPAT, again matched by position
                ' alone.
                _comm.Parameters.AddWithValue("?", If(.CreditBillForRegPat, ""))
                _comm.Parameters.AddWithValue("?", If(.StickerPrint, ""))
                _comm.Parameters.AddWithValue("?", If(.Ou_Code, ""))
                _comm.CommandText = _strQuery
                ' The affected-row count is ignored, so an Ou_Code that matches no row still lets
                ' the method go on and return True.
                _comm.ExecuteNonQuery()

            End With
            'For Update Multihospital
            With _multihospitalDto
                ' Eight setting markers plus the Mh_Code key, nine bound values in all.
                _strQuery = "Update Multihospital Set Mhc_Nonptaddreq_Bill = ?, " _
                        & "Mhc_Creditbillvalidation = ?, " _
                        & "Mhc_Stockadj_Physicalqty = ?, " _
                        & "MHC_TAXONNET = ?, " _
                        & "MHC_GSTIN = ?, " _
                        & "MHC_PHTAXCALCINPATIENTMODE = ?, " _
                        & "MHC_IPMRPCALCBASEDON =?," _
                         & "MHC_ALLOWPROFITRLESSPRATE  = ? " _
                        & "Where Mh_Code = ?"
                _comm.Parameters.Clear()
                _comm.Parameters.AddWithValue("?", If(.Mhc_Nonptaddreq_Bill, ""))
                _comm.Parameters.AddWithValue("?", If(.Mhc_Creditbillvalidation, ""))
                _comm.Parameters.AddWithValue("?", If(.Mhc_Stockadj_Physicalqty, ""))
                ' gstBasedOn, tinNumber and gstforIp feed MHC_TAXONNET, MHC_GSTIN and
                ' MHC_PHTAXCALCINPATIENTMODE respectively, matched only by order.
                _comm.Parameters.AddWithValue("?", If(.gstBasedOn, ""))
                _comm.Parameters.AddWithValue("?", If(.tinNumber, ""))
                _comm.Parameters.AddWithValue("?", If(.gstforIp, ""))
                _comm.Parameters.AddWithValue("?", If(.MHC_IPMRPCALCBASEDON, ""))
                _comm.Parameters.AddWithValue("?", If(.MHC_ALLOWPROFITRLESSPRATE, ""))
                _comm.Parameters.AddWithValue("?", If(.MH_Code, ""))
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update Hospital
            With _hospitalDto
                _strQuery = "Update Hospital Set Hoc_Genericvalidation = ?, " _
                        & "Hoc_Pattype_Wise_Bill = ?,Hoc_Webemr = ?, " _
                        & "Hoc_Phrateupdate_All = ?, " _
                        & "Hoc_Cinnumber = ?, " _
                        & "Hoc_Nonptdefault_Ptcode = ?, " _
                        & "Hoc_Erxurl = ?, " _
                        & "Hoc_Listallphlabbills = ?, " _
                        & "Hoc_Printlonglogo = ?" _
                        & ""
                ' Values go in the same order as the nine markers above.
                _comm.Parameters.Clear()
                _comm.Parameters.AddWithValue("?", If(.Hoc_Genericvalidation, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Pattype_Wise_Bill, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Webemr, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Phrateupdate_All, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Cinnumber, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Nonptdefault_Ptcode, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Erxurl, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Listallphlabbills, ""))
                _comm.Parameters.AddWithValue("?", If(.Hoc_Printlonglogo, ""))
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update Pharmacy
            With _pharamDto
                ' Phn_Round is concatenated as a number and Phn_Mretnlimitdays inside quotes, so
                ' neither is among the nine bound values.
                _strQuery = "Update Pharmacy Set Phc_Rndtype = ?,Phn_Round = " & .Phn_Round & ", " _
                        & "Phc_Acceptdiscountcategory = ?,Phc_Acceptauthority = ?," _
                        & "Phc_Batchselect = ?,Phc_Samepttypebill = ?," _
                        & "Phc_Preprint = ?,Phn_Mretnlimitdays = '" & .Phn_Mretnlimitdays & "'," _
                        & "Phc_Listinindent = ?,phc_add4=? " _
                        & "Where Ou_Code = ?"
                _comm.Parameters.Clear()
                _comm.Parameters.AddWithValue("?", If(.Phc_Rndtype, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Acceptdiscountcategory, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Acceptauthority, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Batchselect, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Samepttypebill, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Preprint, ""))
                _comm.Parameters.AddWithValue("?", If(.Phc_Listinindent, ""))
                _comm.Parameters.AddWithValue("?", If(.phc_add4, ""))
                ' The outlet key comes from _pharmacyParamDto, so Pharmacy and Phaparam are
                ' updated for the same Ou_Code.
                _comm.Parameters.AddWithValue("?", If(_pharmacyParamDto.Ou_Code, ""))
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update PhCounter
            With _phCounterDto
                ' Only Pcc_Roundall, Pcc_Seperate and the two keys are bound; the counter numbers
                ' are concatenated. The row is chosen by counter code together with the hospital
                ' code from _pharmacyParamDto.
                _strQuery = "Update Phcounter Set Psn_Lopno = " & .Psn_Lopno & ",Psn_Mopno = " & .Psn_Mopno & ", " _
                        & "Pcc_Roundall = ?,Pcn_Cash = " & .Pcn_Cash & ", " _
                        & "Pcn_Cash_Mret = " & .Pcn_Cash_Mret & ",Pcn_Crdt = " & .Pcn_Crdt & ", " _
                        & "Pcn_Crdt_Mret = " & .Pcn_Crdt_Mret & ",Pcn_Comp = " & .Pcn_Comp & ", " _
                        & "Pcn_Comp_Mret = " & .Pcn_Comp_Mret & ",Pcn_Ip = " & .Pcn_Ip & ", " _
                        & "Pcn_Ip_Mret = " & .Pcn_Ip_Mret & ",Pcc_Seperate = ?, " _
                        & "Pcn_Forward = " & .Pcn_Forward & ",Pcn_Backward = " & .Pcn_Backward & " " _
                        & "Where Pc_Cntrcode = ? And Pcc_Mhcode = ?"
                _comm.Parameters.Clear()
                _comm.Parameters.AddWithValue("?", If(.Pcc_Roundall, ""))
                _comm.Parameters.AddWithValue("?", If(.Pcc_Seperate, ""))
                _comm.Parameters.AddWithValue("?", If(.Pc_Cntrcode, ""))
                _comm.Parameters.AddWithValue("?", If(_pharmacyParamDto.Mh_Code, ""))
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update Outlet
            With _outletDto
                ' Only Oun_Strereqdays changes; the outlet and hospital keys come from
                ' _pharmacyParamDto, matching the Phaparam and Phcounter updates.
                _strQuery = "Update Outlet Set Oun_Strereqdays = " & .Oun_Strereqdays & "  Where Ou_Code = ? And Ouc_Mhcode = ?"
                _comm.Parameters.Clear()
                _comm.Parameters.AddWithValue("?", If(_pharmacyParamDto.Ou_Code, ""))
                _comm.Parameters.AddWithValue("?", If(_pharmacyParamDto.Mh_Code, ""))
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Inserting in Applog
            _strQuery = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            ' Sixteen columns pair with sixteen values below: one ? for Apc_After, Null or Sysdate
            ' for the document and patient fields, and literals for the rest.
            _strQuery = _strQuery + "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            _strQuery = _strQuery + "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            _strQuery = _strQuery + "Values ('PB',Sysdate,Null,Sysdate,'Parameter Setting', "
            _strQuery = _strQuery + "Null, "
            _strQuery = _strQuery + "'M', "
            _strQuery = _strQuery + "?, "
            _strQuery = _strQuery + "Null, "
            ' UserCode fills both Us_Code and Created_Us_Code, and HoCode fills Apc_Mhcode; both
            ' are read from session, so this insert needs HttpContext.Current with session state.
            _strQuery = _strQuery + "'" & System.Web.HttpContext.Current.Session("UserCode") & "', "
            _strQuery = _strQuery + "'Parameter Setting', "
            _strQuery = _strQuery + "'" & System.Web.HttpContext.Current.Session("UserCode") & "', "
            _strQuery = _strQuery + "'" & System.Web.HttpContext.Current.Session("HoCode") & "', "
            _strQuery = _strQuery + "'" & System.Environment.MachineName & "', "
            _strQuery = _strQuery + "'" & System.Environment.UserName & "', "
            ' Version.ToString(4) gives all four parts, major.minor.build.revision, of the
            ' assembly running this code.
            _strQuery = _strQuery + "'" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString(4) & "') "
            _comm.Parameters.Clear()
            ' The single bound value, for Apc_After; with Ou_Code "X1" and counter "C2" it reads
            ' "Outlet X1 Counter C2".
            _comm.Parameters.AddWithValue("?", "Outlet " & _pharmacyParamDto.Ou_Code & " Counter " & _phCounterDto.Pc_Cntrcode)
            _comm.CommandText = _strQuery
            _comm.ExecuteNonQuery()

            ' Commit happens only after all seven statements ran; Close here and Dispose in
            ' Finally both release the connection.
            transaction.Commit()
            _conn.Close()
            Return True
        Catch ex As Exception
            ' Undoes every update already executed in this call, so a failure in, say, the Applog
            ' insert leaves all six tables unchanged.
            If transaction IsNot Nothing Then transaction.Rollback()
            ' Logs the class and method names, the message and the request's RawUrl, which again
            ' relies on HttpContext.Current.
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on both paths, so the connection is released even when Return False leaves the
            ' Catch block.
            _comm.Dispose()
            _conn.Dispose()
        End Try
    End Function

#End Region

#Region "Common Procedures"
    ''' <summary>
    ''' Returns active (COC_STATUS = 'Y') common medicine sets for the hospital code in session
    ''' HoCode, sorted by description; an empty table when none match and Nothing when the query
    ''' fails, so callers must check for Nothing.
    ''' </summary>
    Public Function GetCommonProcedures() As DataTable
        Dim objSettings As New AppSettings
        Dim _conn As New OleDbConnection
        Dim _comm As New OleDbCommand
        Dim _dt As New DataTable
        Dim _strQuery As String = ""
        Try
            _conn.ConnectionString = objSettings.GetConnectionString
            _conn.Open()
            _comm.Connection = _conn
            _strQuery = "SELECT COMMONMEDICINEMAST.CO_CODE, "
            _strQuery = _strQuery + "  COMMONMEDICINEMAST.COC_DESC, "
            _strQuery = _strQuery + "  COMMONMEDICINEMAST.COC_ALIAS "
            _strQuery = _strQuery + "FROM COMMONMEDICINEMAST "
            _strQuery = _strQuery + "WHERE COMMONMEDICINEMAST.COC_STATUS = 'Y' "
            _strQuery = _strQuery + "AND COMMONMEDICINEMAST.COC_MHCODE   = ? "
            _strQuery = _strQuery + "ORDER BY COMMONMEDICINEMAST.COC_DESC ASC"
            _comm.CommandText = _strQuery
            ' OleDb ignores the name @mhcode and binds the value to the single ?. Convert.ToString
            ' turns a missing session value into an empty string rather than throwing.
            _comm.Parameters.AddWithValue("@mhcode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Using _dobj As OleDbDataReader = _comm.ExecuteReader
                ' DataTable.Load reads every row and builds columns from the reader's schema
                ' before the Using block closes the reader.
                _dt.Load(_dobj)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the item lines of one common medicine set identified by cocode, joined to meddesc
    ''' and medcategory so each row carries item description, break and stock flags, MRP and
    ''' category. Items whose itc_status is not 'Y' are dropped, so a set can return fewer lines
    ''' than it stores. Returns Nothing on failure.
    ''' </summary>
    Public Function GetCommonmedicineDetls(ByVal cocode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim _conn As New OleDbConnection
        Dim _comm As New OleDbCommand
        Dim _dt As New DataTable
        Dim _strQuery As String = ""
        Try
            _conn.ConnectionString = objSettings.GetConnectionString
            _conn.Open()
            _comm.Connection = _conn

            _strQuery = "SELECT COMMONMEDICINEDETL.CO_CODE, "
            _strQuery = _strQuery + "  COMMONMEDICINEDETL.IT_CODE, "
            _strQuery = _strQuery + "  COMMONMEDICINEDETL.CON_QTY , "
            _strQuery = _strQuery + "  meddesc.itc_desc, "
            _strQuery = _strQuery + "  meddesc.itc_breakable, "
            _strQuery = _strQuery + "  meddesc.itn_breakqty, "
            _strQuery = _strQuery + "  medcategory.mcc_stockable, "
            _strQuery = _strQuery + "  medcategory.MCC_BATCHRQD, "
            _strQuery = _strQuery + "  meddesc.itn_mrp, "
            _strQuery = _strQuery + "  medcategory.mc_code, "
            ' NVL supplies defaults ('N' for sale type, '0' for pack and strip) when the item has
            ' none, and the trailing aliases keep the plain column names in the DataTable.
            _strQuery = _strQuery + "  NVL(MEDDESC.ITC_DEFSALETYPE,'N')ITC_DEFSALETYPE, "
            _strQuery = _strQuery + "  NVL(MEDDESC.ITN_PACK,'0')ITN_PACK, "
            _strQuery = _strQuery + "  NVL(MEDDESC.ITN_STRIP,'0')ITN_STRIP "
            _strQuery = _strQuery + " FROM COMMONMEDICINEDETL , "
            _strQuery = _strQuery + "  meddesc, "
            _strQuery = _strQuery + "  medcategory "
            ' Comma joins with equality conditions act as inner joins: a detail line whose item or
            ' category is absent from meddesc or medcategory is left out.
            _strQuery = _strQuery + "WHERE COMMONMEDICINEDETL.it_code = meddesc.it_code "
            _strQuery = _strQuery + "AND meddesc.mc_Code              = medcategory.mc_Code "
            _strQuery = _strQuery + "AND meddesc.itc_status           = 'Y' "
            _strQuery = _strQuery + "AND COMMONMEDICINEDETL.CO_CODE   = ?"
            _comm.CommandText = _strQuery
            ' Surrounding spaces are trimmed before binding; a Nothing cocode makes Trim throw,
            ' which the Catch block logs and turns into Nothing.
            _comm.Parameters.AddWithValue("@cocode", cocode.Trim())
            Using _dobj As OleDbDataReader = _comm.ExecuteReader
                _dt.Load(_dobj)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _conn.Dispose()
        End Try
    End Function
#End Region

End Class
