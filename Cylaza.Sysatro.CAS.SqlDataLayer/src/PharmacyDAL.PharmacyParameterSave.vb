Imports System.Configuration
Imports System.Data.OleDb
Imports system.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyDAL

#Region "Pharmacy Parameter Setting"

    Public Function SavePharmacyParameter(ByVal _pharmacyParamDto As Cylaza.Sysatro.CAS.Core.PharmacyParamDto, ByVal _multihospitalDto As Cylaza.Sysatro.CAS.Core.MultiHospitalDto, ByVal _hospitalDto As Cylaza.Sysatro.CAS.Core.HospitalDto, ByVal _pharamDto As Cylaza.Sysatro.CAS.Core.PharmDto, ByVal _outletDto As Cylaza.Sysatro.CAS.Core.OutletDto, ByVal _phCounterDto As Cylaza.Sysatro.CAS.Core.PhCounterDto) As Boolean
        Dim objSettings As New AppSettings
        Dim _conn As New OleDbConnection
        Dim _comm As New OleDbCommand
        Dim _strQuery As String

        Dim transaction As OleDbTransaction

        Try
            _conn.ConnectionString = objSettings.GetConnectionString
            _conn.Open()
            _comm.Connection = _conn
            transaction = _conn.BeginTransaction ' begin the transaction
            _comm.Transaction = transaction
            'For Update Phaparam

            With _pharmacyParamDto
                _strQuery = "Update Phaparam Set Phc_Ptno_Req = '" & .Phc_Ptno_Req & "',Phc_Passreq = '" & .Phc_Passreq & "', " _
                          & "Phc_Cashtype = '" & .Phc_Cashtype & "',Phc_Phwiseadvsettlement = '" & .Phc_Phwiseadvsettlement & "', " _
                          & "Phc_Credittype = '" & .Phc_Credittype & "',Phc_Barcode = '" & .Phc_Barcode & "',Phc_Complitype = '" & .Phc_Complitype & "', " _
                          & "Phc_Stockinbill = '" & .Phc_Stockinbill & "',Phc_Ippatenttype = '" & .Phc_Ippatenttype & "', " _
                          & "Phc_Bill_Pataddress = '" & .Phc_Bill_Pataddress & "',Phc_Opcredittype = '" & .Phc_Opcredittype & "', " _
                          & "Phc_Nameedit = '" & .Phc_Nameedit & "',Phc_Creditbill_Rgcode = '" & .Phc_Creditbill_Rgcode & "', " _
                          & "Phn_Salesexpirygraceday = " & .Phn_Salesexpirygraceday & ", " _
                          & "Phc_Validinsurance_Check = '" & .Phc_Validinsurance_Check & "',Auto_Prescription = '" & .Auto_Prescription & "', " _
                          & "Prescription_Port = '" & .Prescription_Port & "',Psc_Prescreqfrmbill = '" & .Psc_Prescreqfrmbill & "', " _
                          & "Psn_Prescriptionform = " & .Psn_Prescriptionform & ",Prescription_Bw = " & .Prescription_Bw & ", " _
                          & "Prescription_Fw = " & .Prescription_Fw & ",Phn_Billform = " & .Phn_Billform & ",Psn_Back = " & .Psn_Back & ", " _
                          & "Psn_Forw = " & .Psn_Forw & ",Phc_Colorprint = '" & .Phc_Colorprint & "',Psn_Totbilltocken = " & .Psn_Totbilltocken & ", " _
                          & "Psn_Currentblltken = " & .Psn_Currentblltken & ",Phc_Mretmark = '" & .Phc_Mretmark & "', " _
                          & "Phc_Received = '" & .Phc_Received & "',Phc_Ret_Tobilloutletonly = '" & .Phc_Ret_Tobilloutletonly & "', " _
                          & "Phc_Default_Balanceprint = '" & .Phc_Default_Balanceprint & "',Phc_Mretorder = '" & .Phc_Mretorder & "', " _
                          & "Phc_Nonstockableret = '" & .Phc_Nonstockableret & "',Phc_Catgreq_Storreq = '" & .Phc_Catgreq_Storreq & "', " _
                          & "Phc_Multireq = '" & .Phc_Multireq & "',Phc_Outlet = '" & .Phc_Outlet & "', " _
                          & "Phc_Directdeptissuemark = '" & .Phc_Directdeptissuemark & "',Phc_Purrate_Deptret = '" & .Phc_Purrate_Deptret & "', " _
                          & "Psc_Reqselection = '" & .Psc_Reqselection & "',Autorefresh_Penreq = '" & .Autorefresh_Penreq & "', " _
                          & "Phc_Storereqaliasentry = '" & .Phc_Storereqaliasentry & "',Phc_Billno = '" & .Phc_Billno & "', " _
                          & "Psc_Bltype = '" & .Psc_Bltype & "',Psn_Lcshno = " & .Psn_Lcshno & ",Psn_Mcshno = " & .Psn_Mcshno & ", " _
                          & "Psn_Lcrdno = " & .Psn_Lcrdno & ",Psn_Mcrdno = " & .Psn_Mcrdno & ",Psn_Lcmpno = " & .Psn_Lcmpno & ", " _
                          & "Psn_Mcmpno = " & .Psn_Mcmpno & ",Psn_Linpno = " & .Psn_Linpno & ",Psn_Minpno = " & .Psn_Minpno & ", " _
                          & "Phn_Streqno = " & .Phn_Streqno & ",Phn_Deptret = " & .Phn_Deptret & ",Psn_Issno = " & .Psn_Issno & ", " _
                          & "Phn_Medprod = " & .Phn_Medprod & ", Psn_Stretno = " & .Psn_Stretno & ",Phn_Coll = '" & .Phn_Coll & "', " _
                          & "Psn_Damagno = " & .Psn_Damagno & ",Psn_Pettyno = " & .Psn_Pettyno & ", " _
                          & "Phn_Expirylimitdays = " & .Phn_Expirylimitdays & ",Psn_Cess = " & .Psn_Cess & ", " _
                          & "Phn_Crbilldefcopy = " & .Phn_Crbilldefcopy & ",Phn_Advform = " & .Phn_Advform & ", " _
                          & "Phc_Footer = '" & .Phc_Footer & "',Usc_Rights_Phwise = '" & .Usc_Rights_Phwise & "', " _
                          & "Phc_Single_Storeret = '" & .Phc_Single_Storeret & "',Phc_Hideexpsupp = '" & .Phc_Hideexpsupp & "', " _
                          & "Phc_List_Reordlvlitem = '" & .Phc_List_Reordlvlitem & "'," _
                          & "Psc_Print = '" & .Psc_Print & "', " _
                          & "Phc_Sep_Cashcollection = '" & .Phc_Sep_Cashcollection & "', " _
                          & "phc_insseparatebillprint = '" & .InsPrintneeded & "'," _
                          & ""

                If (Not (.Phd_Cutoffdt = Nothing)) Then
                    _strQuery = _strQuery + "Phd_Cutoffdt = To_Date('" + New  ClassDbFunctions().GetDateString(.Phd_Cutoffdt, "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                Else
                    _strQuery = _strQuery + "Phd_Cutoffdt =Null, "
                End If

                _strQuery = _strQuery + "Phc_Qmanagtoken = '" & .Phc_Qmanagtoken & "'," & _
                               "PHC_BLOCKCREDITNONREGPAT = '" & .CreditBillForRegPat & "'," & _
                               "PHC_STICKERPRINT='" & .StickerPrint & "', " & _
                           "Pcn_Creditdecround = " & .Pcn_Creditdecround & " " & _
                           "Where Ou_Code = '" & .Ou_Code & "'"
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()

            End With
            'For Update Multihospital
            With _multihospitalDto
                _strQuery = "Update Multihospital Set Mhc_Nonptaddreq_Bill = '" & .Mhc_Nonptaddreq_Bill & "', " _
                        & "Mhc_Creditbillvalidation = '" & .Mhc_Creditbillvalidation & "', " _
                        & "Mhc_Stockadj_Physicalqty = '" & .Mhc_Stockadj_Physicalqty & "', " _
                        & "MHC_TAXONNET = '" & .gstBasedOn & "', " _
                        & "MHC_GSTIN = '" & .tinNumber & "', " _
                        & "MHC_PHTAXCALCINPATIENTMODE = '" & .gstforIp & "', " _
                        & "MHC_IPMRPCALCBASEDON ='" & .MHC_IPMRPCALCBASEDON & "'," _
                         & "MHC_ALLOWPROFITRLESSPRATE  = '" & .MHC_ALLOWPROFITRLESSPRATE & "' " _
                        & "Where Mh_Code = '" & .MH_Code & "'"
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update Hospital
            With _hospitalDto
                _strQuery = "Update Hospital Set Hoc_Genericvalidation = '" & .Hoc_Genericvalidation & "', " _
                        & "Hoc_Pattype_Wise_Bill = '" & .Hoc_Pattype_Wise_Bill & "',Hoc_Webemr = '" & .Hoc_Webemr & "', " _
                        & "Hoc_Phrateupdate_All = '" & .Hoc_Phrateupdate_All & "', " _
                        & "Hoc_Cinnumber = '" & .Hoc_Cinnumber & "', " _
                        & "Hoc_Nonptdefault_Ptcode = '" & .Hoc_Nonptdefault_Ptcode & "', " _
                        & "Hoc_Erxurl = '" & .Hoc_Erxurl & "', " _
                        & "Hoc_Listallphlabbills = '" & .Hoc_Listallphlabbills & "', " _
                        & "Hoc_Printlonglogo = '" & .Hoc_Printlonglogo & "'" _
                        & ""
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update Pharmacy
            With _pharamDto
                _strQuery = "Update Pharmacy Set Phc_Rndtype = '" & .Phc_Rndtype & "',Phn_Round = " & .Phn_Round & ", " _
                        & "Phc_Acceptdiscountcategory = '" & .Phc_Acceptdiscountcategory & "',Phc_Acceptauthority = '" & .Phc_Acceptauthority & "'," _
                        & "Phc_Batchselect = '" & .Phc_Batchselect & "',Phc_Samepttypebill = '" & .Phc_Samepttypebill & "'," _
                        & "Phc_Preprint = '" & .Phc_Preprint & "',Phn_Mretnlimitdays = '" & .Phn_Mretnlimitdays & "'," _
                        & "Phc_Listinindent = '" & .Phc_Listinindent & "',phc_add4='" & .phc_add4 & "' " _
                        & "Where Ou_Code = '" & _pharmacyParamDto.Ou_Code & "'"
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update PhCounter
            With _phCounterDto
                _strQuery = "Update Phcounter Set Psn_Lopno = " & .Psn_Lopno & ",Psn_Mopno = " & .Psn_Mopno & ", " _
                        & "Pcc_Roundall = '" & .Pcc_Roundall & "',Pcn_Cash = " & .Pcn_Cash & ", " _
                        & "Pcn_Cash_Mret = " & .Pcn_Cash_Mret & ",Pcn_Crdt = " & .Pcn_Crdt & ", " _
                        & "Pcn_Crdt_Mret = " & .Pcn_Crdt_Mret & ",Pcn_Comp = " & .Pcn_Comp & ", " _
                        & "Pcn_Comp_Mret = " & .Pcn_Comp_Mret & ",Pcn_Ip = " & .Pcn_Ip & ", " _
                        & "Pcn_Ip_Mret = " & .Pcn_Ip_Mret & ",Pcc_Seperate = '" & .Pcc_Seperate & "', " _
                        & "Pcn_Forward = " & .Pcn_Forward & ",Pcn_Backward = " & .Pcn_Backward & " " _
                        & "Where Pc_Cntrcode = '" & .Pc_Cntrcode & "' And Pcc_Mhcode = '" & _pharmacyParamDto.Mh_Code & "'"
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Update Outlet
            With _outletDto
                _strQuery = "Update Outlet Set Oun_Strereqdays = " & .Oun_Strereqdays & "  Where Ou_Code = '" & _pharmacyParamDto.Ou_Code & "' And Ouc_Mhcode = '" & _pharmacyParamDto.Mh_Code & "'"
                _comm.CommandText = _strQuery
                _comm.ExecuteNonQuery()
            End With

            'For Inserting in Applog
            _strQuery = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            _strQuery = _strQuery + "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            _strQuery = _strQuery + "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            _strQuery = _strQuery + "Values ('PB',Sysdate,Null,Sysdate,'Parameter Setting', "
            _strQuery = _strQuery + "Null, "
            _strQuery = _strQuery + "'M', "
            _strQuery = _strQuery + "'Outlet " & _pharmacyParamDto.Ou_Code & " Counter " & _phCounterDto.Pc_Cntrcode & "', "
            _strQuery = _strQuery + "Null, "
            _strQuery = _strQuery + "'" & System.Web.HttpContext.Current.Session("UserCode") & "', "
            _strQuery = _strQuery + "'Parameter Setting', "
            _strQuery = _strQuery + "'" & System.Web.HttpContext.Current.Session("UserCode") & "', "
            _strQuery = _strQuery + "'" & System.Web.HttpContext.Current.Session("HoCode") & "', "
            _strQuery = _strQuery + "'" & System.Environment.MachineName & "', "
            _strQuery = _strQuery + "'" & System.Environment.UserName & "', "
            _strQuery = _strQuery + "'" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString(4) & "') "
            _comm.CommandText = _strQuery
            _comm.ExecuteNonQuery()

            transaction.Commit()
            _conn.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _comm.Dispose()
            _conn.Dispose()
        End Try
    End Function

#End Region

#Region "Common Procedures"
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
            _comm.Parameters.AddWithValue("@mhcode", Convert.ToString(HttpContext.Current.Session("HoCode")))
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
            _strQuery = _strQuery + "  NVL(MEDDESC.ITC_DEFSALETYPE,'N')ITC_DEFSALETYPE, "
            _strQuery = _strQuery + "  NVL(MEDDESC.ITN_PACK,'0')ITN_PACK, "
            _strQuery = _strQuery + "  NVL(MEDDESC.ITN_STRIP,'0')ITN_STRIP "
            _strQuery = _strQuery + " FROM COMMONMEDICINEDETL , "
            _strQuery = _strQuery + "  meddesc, "
            _strQuery = _strQuery + "  medcategory "
            _strQuery = _strQuery + "WHERE COMMONMEDICINEDETL.it_code = meddesc.it_code "
            _strQuery = _strQuery + "AND meddesc.mc_Code              = medcategory.mc_Code "
            _strQuery = _strQuery + "AND meddesc.itc_status           = 'Y' "
            _strQuery = _strQuery + "AND COMMONMEDICINEDETL.CO_CODE   = ?"
            _comm.CommandText = _strQuery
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
