' Fetches claim source rows from an Oracle database over OLE DB and returns each result as a
' DataTable. All five functions follow the same path: read the Multi app setting (defaulting to
' "N"), open a connection from AppSettings, and build the SQL text piece by piece. As they go,
' they add positional parameters in the same order as their ? placeholders, then load a reader
' into a fresh table. The variants differ in master table, amount columns, insurance link and
' filters. On any exception the error is logged and Nothing is returned, so callers must tell a
' failed query from an empty table.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports System.Reflection
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Configuration
Imports System.Security
Imports System.Security.Cryptography

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Scenario 2 (GetAllTab Details)"

    ''' <summary>
    ''' Returns the Disbillmast row for bill serial strModuleslno, joined to Ipadmiss, patient,
    ''' insurance, policy and three encounter-type aliases (A, B, C for the Ipadmiss code, start
    ''' code and end code). strchktop picks which insurance serial links to Patinsurance, and
    ''' Hosmulti = "Y" restricts rows by MHcode.
    ''' </summary>
    Public Function GetIPDATA(ByVal strchktop As Boolean, ByVal strModuleslno As String, ByVal Hosmulti As String, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oraCmd As OleDbCommand
        Dim oraConn_add As New OleDbConnection
        oraCmd = New OleDbCommand
        Dim ds1 As New DataTable
        Dim strSQL As String = ""
        Dim Struppercase As String
        ' A missing Multi setting is treated as "N", which turns off both the Policymaster
        ' hospital filter and the tpain-based join choice below.
        Struppercase = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Struppercase) Then
            Struppercase = "N"
        End If
        Try
            oraConn_add.ConnectionString = objAppSettings.GetConnectionString
            oraConn_add.Open()
            oraCmd.Connection = oraConn_add
            Dim doc2 As String
            ' OLE DB binds ? placeholders by position, not by name, so each AddWithValue must
            ' happen in the order its ? appears in the final SQL. Here the MH_Code placeholder
            ' comes first, so its parameter is added first. If(MHcode, "") keeps a null code from
            ' being bound as a null value.
            If Hosmulti = "Y" Then
                doc2 = " AND Disbillmast.MH_Code=? "
                oraCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            Else
                doc2 = ""
            End If

            ' Net adds both sales-tax columns to the net amount, each defaulted to 0 by Nvl; a
            ' bill with net 100 and only a charge tax of 5 gives 105. The member id falls back to
            ' Ins_Policyno when Inc_Memberid is null or 'N'. The outer join to Patient keeps bills
            ' with no matching patient row.
            strSQL = "Select 'O' Type,Ipadmiss.Ip_No,Disbillmast.Dmc_Slno Slno,Dm_No BillNo,Disbillmast.Dmc_Cacr BillMode,(Nvl(Dmn_Netamt,0)+(nvl(DMN_SALESTAXCH,0)+nvl(DMN_SALESTAXCR,0))) Net, Nvl(Dmn_Ptpayable,0) Ptpay,Nvl(Dmn_Credit,0) Credit," & _
            "Disbillmast.Pt_No,Ipadmiss.Ipd_Date StartDate,Ipadmiss.Ipd_Disc EndDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno," & _
            "Disbillmast.Dmd_Date BillDate,Poc_Payerid,(disbillmast.Dmc_Insclaim)ClaimFormNo,inc_payerid, (ipadmiss.IPC_INSPPROVALCODE)approvalcode,A.ECC_VALUE typeval,b.ECC_VALUE as startval,C.ECC_VALUE as endval,Nvl(A.ECC_DRGReq,'N') EDRG_REQ " & _
            "From Disbillmast,Ipadmiss,Patinsurance,Patient,Policymaster,insurancemaster,Encountertype A,Encountertype B,Encountertype C " & _
            "Where Disbillmast.Ip_No = Ipadmiss.Ip_No " & doc2 & "And Disbillmast.Pt_No = Patient.Pt_No(+) "
            ' True links the insurance stored on the bill as dmc_copayded_insslno; False uses the
            ' insurance serial on the Ipadmiss row.
            If strchktop Then
                strSQL = strSQL & "And Disbillmast.dmc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                strSQL = strSQL & "And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno "
            End If

            ' The Policymaster hospital filter applies only when both the Multi setting and
            ' Hosmulti are "Y". In that case tpain chooses the join column: "I" joins on In_Code
            ' and "T" on Tp_Code. Any other value adds neither, leaving Po_Code as the only link
            ' between Patinsurance and Policymaster.
            If Struppercase = "Y" And Hosmulti = "Y" Then
                strSQL = strSQL & "AND Policymaster.mh_code=? "
                oraCmd.Parameters.AddWithValue("PolicyMHcode", If(MHcode, ""))

                If tpain = "I" Then
                    strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    strSQL = strSQL & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            ' Only bills with Dmc_Cacr 'R' that are not cancelled are kept, and a null cancel flag
            ' counts as not cancelled. The encounter-type lookups are outer joins, so missing
            ' codes yield null typeval, startval and endval and an EDRG_REQ of "N". The final ? is
            ' the bill serial, bound last to match its position.
            strSQL = strSQL & " And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And Disbillmast.Dmc_Cacr In ('R') " & _
            "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
            "AND IPADMISS.IPC_ECCODE = A.EC_CODE(+) and IPADMISS.IPC_ECCODE_START = B.EC_CODE(+) AND IPADMISS.IPC_ECCODE_END = C.EC_CODE(+) " & _
            "And Disbillmast.Dmc_Slno = ? "
            oraCmd.Parameters.AddWithValue("Moduleslno", If(strModuleslno, ""))

            oraCmd.CommandText = strSQL

            Using dr As OleDbDataReader = oraCmd.ExecuteReader()
                ds1.Load(dr)
            End Using

            ' Close runs only on success; the Finally block disposes the command and connection on
            ' both paths.
            oraConn_add.Close()
            Return ds1

        Catch ex As Exception
            ' Any failure, including a connection or SQL error, is logged with the method name and
            ' request URL. It becomes a Nothing return rather than a thrown exception.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraConn_add.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of GetIPDATA for Opbillmast. It matches the bill serial to the Vw_Billsdetails
    ''' view (V.Module 'OPC') and reads two encounter types through visitdetl. Unlike GetIPDATA, Net
    ''' here carries no tax and only bills with positive credit are returned.
    ''' </summary>
    Public Function GetOPDATA(ByVal strchktop As Boolean, ByVal strModuleslno As String, ByVal Hosmulti As String, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oraCmd As OleDbCommand
        Dim oraConn_add As New OleDbConnection
        oraCmd = New OleDbCommand
        Dim ds1 As New DataTable
        Dim strSQL As String = ""
        Dim Struppercase As String
        Struppercase = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Struppercase) Then
            Struppercase = "N"
        End If
        Try
            oraConn_add.ConnectionString = objAppSettings.GetConnectionString
            oraConn_add.Open()
            oraCmd.Connection = oraConn_add

            Dim doc2 As String
            ' Placeholder order here is Opbillmast MH_Code, then Policymaster mh_code, then
            ' Opc_Slno, matching the order of the three AddWithValue calls.
            If Hosmulti = "Y" Then
                doc2 = " AND Opbillmast.MH_Code=? "
                oraCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            Else
                doc2 = ""
            End If


            strSQL = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " & _
            "V.Billdate,Nvl(Opn_Netamt,0) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Opn_Credit,0) Credit,V.Do_Code,Ins_Opapprovalcode,Poc_Payerid,(opbillmast.Opc_Insclame)ClaimFormNo,inc_payerid,a.ECC_VALUE optype,b.ECC_VALUE as opstarttype  " & _
            "From Opbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster, visitdetl , encountertype a ,encountertype b " & _
            "Where Opbillmast.Opc_Slno =  V.Moduleno " & doc2
            If strchktop Then
                strSQL = strSQL & "And Opbillmast.opc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                strSQL = strSQL & "And Opbillmast.Ins_Slno = Patinsurance.Ins_Slno "
            End If

            If Struppercase = "Y" And Hosmulti = "Y" Then
                strSQL = strSQL & "AND Policymaster.mh_code=? "
                oraCmd.Parameters.AddWithValue("PolicyMHcode", If(MHcode, ""))

                If tpain = "I" Then
                    strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    strSQL = strSQL & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            ' Nvl(Opn_Credit,0) > 0 drops bills whose credit is null, zero or negative; a bill
            ' with credit 0 returns an empty table. VISITDETL is outer joined on both visit serial
            ' and doctor code, so a bill with no visit-detail row still appears, with null optype
            ' and opstarttype.
            strSQL = strSQL & "And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And Opbillmast.Pt_No = Patient.Pt_No(+) And Opc_Cacr In ('R') " & _
            "And V.Module = 'OPC' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
            "AND  V.VSC_SLNO = VISITDETL.VSC_SLNO(+) AND V.DO_CODE  = VISITDETL.DO_CODE(+) " & _
            "AND VISITDETL.VSC_ECCODE = A.EC_CODE(+) AND VISITDETL.VSC_ECCODE_START = B.EC_CODE(+) " & _
            " And Opbillmast.Opc_Slno = ? And Nvl(Opn_Credit,0) > 0 "
            oraCmd.Parameters.AddWithValue("Moduleslno", If(strModuleslno, ""))

            oraCmd.CommandText = strSQL

            Using dr As OleDbDataReader = oraCmd.ExecuteReader()
                ds1.Load(dr)
            End Using

            oraConn_add.Close()
            Return ds1

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraConn_add.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Range form of the Opbillmast query. Instead of one bill serial, it returns every qualifying
    ''' credit bill whose Opd_Date falls between Fdte and Tdte. The hospital switch comes from
    ''' GetMultihosp rather than a parameter. Net here adds OPN_TOTTAX, and Edrg_req comes from the
    ''' start encounter type b.
    ''' </summary>
    Public Function GetOpCommDet(ByVal Fdte As Date, ByVal Tdte As Date, ByVal Chktop As Boolean, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oraCmd As OleDbCommand
        Dim oraConn_add As New OleDbConnection
        oraCmd = New OleDbCommand
        Dim ds1 As New DataTable
        Dim strSQL As String = ""
        Dim Struppercase As String
        Struppercase = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Struppercase) Then
            Struppercase = "N"
        End If
        Try
            oraConn_add.ConnectionString = objAppSettings.GetConnectionString
            oraConn_add.Open()
            oraCmd.Connection = oraConn_add

            ' "Y" enables the Opbillmast MH_Code filter and, together with the Multi setting, the
            ' Policymaster filter below.
            Dim filterby As String = GetMultihosp()
            Dim doc2 As String
            If filterby = "Y" Then
                doc2 = " AND Opbillmast.MH_Code=? "
                oraCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            Else
                doc2 = ""
            End If

            strSQL = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " & _
            "V.Billdate,(Nvl(Opn_Netamt,0)+NVL (opbillmast.OPN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Opn_Credit,0) Credit,V.Do_Code,Ins_Opapprovalcode,Poc_Payerid,(opbillmast.Opc_Insclame)ClaimFormNo,inc_payerid,a.ECC_VALUE optype,b.ECC_VALUE as opstarttype," & _
            "Nvl(b.ECC_DRGReq,'N') Edrg_req  From Opbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster, visitdetl , encountertype a ,encountertype b " & _
            "Where Opbillmast.Opc_Slno =  V.Moduleno " & doc2

            If Chktop Then
                strSQL = strSQL & "And Opbillmast.opc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                strSQL = strSQL & "And Opbillmast.Ins_Slno = Patinsurance.Ins_Slno "
            End If

            If Struppercase = "Y" And filterby = "Y" Then
                strSQL = strSQL & "AND Policymaster.mh_code=? "
                oraCmd.Parameters.AddWithValue("PolicyMHcode", If(MHcode, ""))

                If tpain = "I" Then
                    strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    strSQL = strSQL & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            ' The dates are written into the SQL as literals, so only MHcode and PolicyMHcode are
            ' bound. The bounds cover whole days: Fdte from 00:00:00 and Tdte up to 23:59:59, so
            ' equal dates return that single day and a Fdte later than Tdte returns no rows.
            strSQL = strSQL & "And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And Opbillmast.Pt_No = Patient.Pt_No(+) And Opc_Cacr In ('R') " & _
            "And V.Module = 'OPC' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
            "AND  V.VSC_SLNO = VISITDETL.VSC_SLNO(+) AND V.DO_CODE  = VISITDETL.DO_CODE(+) " & _
            "AND VISITDETL.VSC_ECCODE = A.EC_CODE(+) AND VISITDETL.VSC_ECCODE_START = B.EC_CODE(+) " & _
             " And Nvl(Opn_Credit,0) > 0 " & _
             "And Opd_Date >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
             "And Opd_Date <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            oraCmd.CommandText = strSQL

            Using dr As OleDbDataReader = oraCmd.ExecuteReader()
                ds1.Load(dr)
            End Using

            oraConn_add.Close()
            Return ds1

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraConn_add.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Billmast row for one bill serial through Vw_Billsdetails with V.Module 'BIL',
    ''' with Net including BMN_TOTTAX and only positive credit. There is no copay switch, because
    ''' Billmast.Ins_Slno is always the insurance link, and no encounter or approval columns are
    ''' selected.
    ''' </summary>
    Public Function GetBILDATA(ByVal strModuleslno As String, ByVal Hosmulti As String, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oraCmd As OleDbCommand
        Dim oraConn_add As New OleDbConnection
        oraCmd = New OleDbCommand
        Dim ds1 As New DataTable
        Dim strSQL As String = ""
        Dim Struppercase As String
        Struppercase = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Struppercase) Then
            Struppercase = "N"
        End If
        Try
            oraConn_add.ConnectionString = objAppSettings.GetConnectionString
            oraConn_add.Open()
            oraCmd.Connection = oraConn_add

            Dim doc2 As String

            If Hosmulti = "Y" Then
                doc2 = " AND Billmast.MH_Code=? "
                oraCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            Else
                doc2 = ""
            End If


            strSQL = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " & _
            "V.Billdate,(Nvl(Bmn_Netamt,0)+NVL (billmast.BMN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Bmn_Credit,0) Credit,V.Do_Code,Poc_Payerid,inc_payerid  " & _
            "From Billmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster " & _
            "Where Billmast.Bmc_Slno =  V.Moduleno And Billmast.Ins_Slno = Patinsurance.Ins_Slno And patinsurance.in_code=insurancemaster.in_code "

            ' Follows the same tpain rule as the other functions, but here the Policymaster
            ' mh_code filter is appended later, after the bill serial placeholder.
            If Struppercase = "Y" And Hosmulti = "Y" Then

                If tpain = "I" Then
                    strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    strSQL = strSQL & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            ' doc2 is placed after the base joins here, so the text order of placeholders is
            ' MH_Code, then Bmc_Slno, then Policymaster mh_code. That is why Moduleslno is added
            ' before PolicyMHcode.
            strSQL = strSQL & "And Patinsurance.Po_Code = Policymaster.Po_Code And Billmast.Pt_No = Patient.Pt_No(+) " & _
            "And V.Module = 'BIL' And Billmast.Bmc_Cacr In ('R') " & _
            doc2 & _
            "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
            "And Billmast.Bmc_Slno = ? And Nvl(Bmn_Credit,0) > 0 "
            oraCmd.Parameters.AddWithValue("Moduleslno", If(strModuleslno, ""))

            ' This must stay after the Moduleslno parameter; adding it earlier would bind the
            ' hospital code to the bill serial placeholder.
            If Struppercase = "Y" And Hosmulti = "Y" Then
                strSQL = strSQL & "AND Policymaster.mh_code=? "
                oraCmd.Parameters.AddWithValue("PolicyMHcode", If(MHcode, ""))
            End If


            oraCmd.CommandText = strSQL

            Using dr As OleDbDataReader = oraCmd.ExecuteReader()
                ds1.Load(dr)
            End Using

            oraConn_add.Close()
            Return ds1

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraConn_add.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Receipt form: returns the Receiptmast row for one serial through Vw_Billsdetails with
    ''' V.Module 'OPR', with Net including RPN_TOTTAX and only positive credit. Receiptmast.Ins_Slno
    ''' is the only insurance link.
    ''' </summary>
    Public Function GetOPRDATA(ByVal strModuleslno As String, ByVal Hosmulti As String, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oraCmd As OleDbCommand
        Dim oraConn_add As New OleDbConnection
        oraCmd = New OleDbCommand
        Dim ds1 As New DataTable
        Dim strSQL As String = ""
        Dim Struppercase As String
        Struppercase = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Struppercase) Then
            Struppercase = "N"
        End If
        Try
            oraConn_add.ConnectionString = objAppSettings.GetConnectionString
            oraConn_add.Open()
            oraCmd.Connection = oraConn_add

            Dim doc2 As String

            If Hosmulti = "Y" Then
                doc2 = " AND Receiptmast.MH_Code=? "
                oraCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            Else
                doc2 = ""
            End If

            ' The whole fixed filter, including doc2 and the Rpc_Slno placeholder, is written
            ' first. The Policymaster hospital filter and the In_Code or Tp_Code join are appended
            ' afterwards, so the parameter order is MHcode, Moduleslno, PolicyMHcode.
            strSQL = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " & _
            "V.Billdate,(Nvl(Rpn_Netamt,0)+NVL (receiptmast.RPN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Rpn_Credit,0) Credit,V.Do_Code,Poc_Payerid,inc_payerid  " & _
            "From Receiptmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster " & _
            "Where Receiptmast.Rpc_Slno =  V.Moduleno And Receiptmast.Ins_Slno = Patinsurance.Ins_Slno And patinsurance.in_code=insurancemaster.in_code " & _
            "And Patinsurance.Po_Code = Policymaster.Po_Code And Receiptmast.Pt_No = Patient.Pt_No(+) " & _
            "And V.Module = 'OPR' And Receiptmast.Rpc_Cacr In ('R') " & _
            doc2 & _
            "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " & _
            "And Receiptmast.Rpc_Slno = ? And Nvl(Rpn_Credit,0) > 0 "
            oraCmd.Parameters.AddWithValue("Moduleslno", If(strModuleslno, ""))

            ' With Multi and Hosmulti both "Y" and a tpain other than "I" or "T", only Po_Code
            ' ties Patinsurance to Policymaster. Otherwise the In_Code join is always added.
            If Struppercase = "Y" And Hosmulti = "Y" Then
                strSQL = strSQL & "AND Policymaster.mh_code=? "
                oraCmd.Parameters.AddWithValue("PolicyMHcode", If(MHcode, ""))

                If tpain = "I" Then
                    strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    strSQL = strSQL & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            oraCmd.CommandText = strSQL

            Using dr As OleDbDataReader = oraCmd.ExecuteReader()
                ds1.Load(dr)
            End Using

            oraConn_add.Close()
            Return ds1

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraConn_add.Dispose()
        End Try

    End Function

#End Region

End Class
