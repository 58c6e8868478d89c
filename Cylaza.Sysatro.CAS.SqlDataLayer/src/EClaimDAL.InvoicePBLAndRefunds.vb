' Reads bill data for insurance claim preparation and totals refunds recorded against a bill,
' using OLE DB commands on a connection opened for each call. GetInvoicePBLdetails builds one
' SELECT over the Pbillmast bill master, the bill view, patient, insurance and policy tables. As
' it appends each filter fragment it adds the positional parameter for that fragment's ? marks,
' then loads the rows into a DataTable. The four refund methods each run one aggregate query over
' a single refund master for one serial number, optionally narrowed to a hospital code. Every
' method opens and disposes its own connection. On an exception it writes to the AppSettings log
' and returns Nothing instead of a table.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only two input shapes run a query. SplitVal "Y" takes the first branch; otherwise ChkPharm
    ''' True takes the second. Any other combination skips both and returns an empty DataTable with
    ''' no columns. OLE DB binds parameters by position, not by name, so in both branches each
    ''' AddWithValue must follow the same order as the ? marks in the text. Moving a fragment
    ''' without moving its AddWithValue call shifts every later value onto the wrong placeholder.
    ''' </summary>
    Public Function GetInvoicePBLdetails(_EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim oleDbConn As New OleDbConnection
        oleDbCmd = New OleDbCommand
        Dim dtable As New DataTable
        Dim strsql As String
        Dim Strwhere As String = ""
        Dim Policytpavalsp As String
        ' The Multi application setting switches the policy-master join to TP_Code and adds a
        ' hospital condition further down. It does so only when the setting is exactly "Y" and
        ' Hospmulti is also "Y". A missing key falls back to "N", which behaves like any other
        ' value that is not "Y".
        Policytpavalsp = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(Policytpavalsp) Then
            Policytpavalsp = "N"
        End If
        Try
            oleDbConn.ConnectionString = _AppSettings.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn
            Dim Slno, Slnobs As String
            Slno = ""
            Slnobs = ""
            If _EClaimGetinvoiceDto.SplitVal = "Y" Then
                ' Net adds both sales-tax columns to the net amount, while Credit adds only the
                ' credit-side tax. For example, Bmn_Netamt 100, BMN_SALETAXCH 5 and BMN_SALETAXCR
                ' 3 give Net 108, and Bmn_Credit 60 gives Credit 63. Each term is wrapped in Nvl,
                ' so one null column counts as 0 instead of making the whole sum null. Pt_No falls
                ' back to Billno when the view's patient number is null, and Inc_Memberid falls
                ' back to the policy number when the member id is null.
                Strwhere = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,Decode(Nvl(V.Pt_No,'N'),'N',V.Billno,V.Pt_No) Pt_No, V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno,V.Billdate,(Nvl(Bmn_Netamt,0)+(nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0))) Net,Nvl(Rpn_Ptpayable,0) Ptpay, Nvl(Bmn_Credit,0)+nvl(BMN_SALETAXCR,0) Credit,V.Do_Code,Initcap(V.Ptname) Ptname,Patinsurance.Ins_Slno,Pbillmast.sc_code,BMC_HOLDREMARKS Hremarks,initcap(ptc_pttype)ptype, (V.vsc_slno)ip_no,Pbillmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster " &
                    "Where Pbillmast.Bmc_Slno =  V.Moduleno "
                ' ChkTop is tested separately in four places: this insurance join, the claim flag,
                ' the credit column and the audit flag further down. When ChkTop is True each
                ' place switches to its copay-deducted column. A change to one of these tests has
                ' to be mirrored in the others, or the query mixes the two sets of columns.
                If _EClaimGetinvoiceDto.ChkTop Then
                    Strwhere = Strwhere + "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
                Else
                    Strwhere = Strwhere + "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
                End If
                If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    ' If() turns a Nothing MHCode into a String, so a parameter is still added for
                    ' the ? that was just written and the positional order stays intact.
                    Strwhere = Strwhere + " AND Pbillmast.MH_CODE=? "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                ' Pbillmast.Pt_No = Patient.Pt_No(+) is an Oracle outer join, so a bill with no
                ' patient row is still returned with a null Ptc_Civilcardno. The other conditions
                ' keep only PBL rows of the view and bills whose Bmc_Cacr is 'R'. They also drop
                ' cancelled bills; a null Bmc_Cancel counts as not cancelled.
                Strwhere = Strwhere + "And Patinsurance.Po_Code = Policymaster.Po_Code And Pbillmast.Pt_No = Patient.Pt_No(+) And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
                ' With a sub-reference number, a bill qualifies in one of two ways. Either it is
                ' already recorded under that number in Ins_Claimstatus for module PH and has
                ' Bmc_Claim 'S', or, when Chkpendbills is set, it is still unclaimed. A null
                ' Bmc_Claim becomes 'T' in the first test and 'N' in the second, so it never
                ' counts as submitted but does count as pending. A Nothing subrefno makes Trim
                ' throw, and the catch turns that into a Nothing result.
                If _EClaimGetinvoiceDto.subrefno.Trim <> "" Then
                    Strwhere = Strwhere + "And ((Pbillmast.Bmc_Slno In (Select Ins_Mainslno From Ins_Claimstatus Where Ins_Subno = ? "
                    oleDbCmd.Parameters.AddWithValue("?", _EClaimGetinvoiceDto.subrefno.Trim)
                    If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere + " AND Ins_Claimstatus.MH_CODE=? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    End If
                    ' The opening "((" and the ") " appended after the optional Or wrap the whole
                    ' either-or test in one AND term. Without that outer pair, the Or would apply
                    ' to everything before it and let bills past the earlier cancel, module and
                    ' join conditions.
                    Strwhere = Strwhere + "And Ins_Module = 'PH') And Nvl(Pbillmast.Bmc_Claim,'T') = 'S') "
                    If _EClaimGetinvoiceDto.Chkpendbills = True Then
                        If _EClaimGetinvoiceDto.ChkTop Then
                            Strwhere = Strwhere + "Or Pbillmast.BMC_TOPUPCLAIM = 'N' "
                        Else
                            Strwhere = Strwhere + "Or Nvl(Pbillmast.Bmc_Claim,'N') = 'N' "
                        End If
                    End If
                    Strwhere = Strwhere + ") "
                Else
                    If _EClaimGetinvoiceDto.ChkTop Then
                        ' Without a sub-reference only unclaimed bills are listed. In top-up mode
                        ' BMC_TOPUPCLAIM is compared without Nvl, so a null flag does not match
                        ' here, whereas a null Bmc_Claim in the other mode does.
                        Strwhere = Strwhere + "And Pbillmast.BMC_TOPUPCLAIM = 'N' "
                    Else
                        Strwhere = Strwhere + "And Nvl(Pbillmast.Bmc_Claim,'N') = 'N' "
                    End If
                End If
                ' The include and exclude filters are two independent If blocks. With neither flag
                ' set, no insurer or policy filter is added at all. With both set, both condition
                ' sets are appended; Tp_Code cannot be in the list and null at once, so no rows
                ' match. ChkNetwork decides whether the chosen list is matched on insurer codes
                ' from Ttextn or on policy codes from sSelected.
                If _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        ' When Multi and Hospmulti are both "Y", the insurance row is matched to
                        ' the policy master on TP_Code and the policy must belong to MHCode.
                        ' Otherwise the match is on In_Code, with no hospital condition on the
                        ' policy.
                        Strwhere = Strwhere & "And Patinsurance.TP_Code = Policymaster.TP_Code " & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    Else
                        Strwhere = Strwhere + "And Patinsurance.In_Code = Policymaster.In_Code "
                    End If
                    ' Tp_Code In (?) has one placeholder, so TPAval is bound and compared as a
                    ' single value even though it sits inside an IN list.
                    Strwhere = Strwhere & "And Patinsurance.Tp_Code In (?) "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.TPAval, ""))
                    ' AddListParameters receives the command at this point of the build, and its
                    ' returned text goes inside the IN parentheses. Any parameters it adds are
                    ' therefore bound after TPAval and before anything appended later, which
                    ' matches the order of the ? marks in the text.
                    Strwhere = Strwhere & "And Patinsurance.In_Code In (" & AddListParameters(oleDbCmd, _EClaimGetinvoiceDto.Ttextn) & ") "
                ElseIf _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "And Patinsurance.TP_Code = Policymaster.TP_Code " & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    Else
                        Strwhere = Strwhere + "And Patinsurance.In_Code = Policymaster.In_Code "
                    End If
                    Strwhere = Strwhere & "And Patinsurance.Tp_Code In (?) "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.TPAval, ""))
                    Strwhere = Strwhere & "And Policymaster.Po_Code In (" & AddListParameters(oleDbCmd, _EClaimGetinvoiceDto.sSelected) & ") "
                End If
                If _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    End If
                    ' Exclude mode without network keeps insurance rows with no third-party code
                    ' whose insurer is the single value Insval.
                    Strwhere = Strwhere + "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (?) "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.Insval, ""))
                ElseIf _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    End If
                    Strwhere = Strwhere + "And Patinsurance.Tp_Code Is Null "
                    ' Insval is added before the text that holds its ? is appended. That still
                    ' binds correctly because the next ? in the text is the Policymaster.In_Code
                    ' one on the following line. What matters is only the order of the parameter
                    ' list relative to the order of the ? marks: MHCode when present, then Insval,
                    ' then the policy list.
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.Insval, ""))
                    Strwhere = Strwhere + "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddListParameters(oleDbCmd, _EClaimGetinvoiceDto.sSelected) & ") "
                End If
                ' The date bounds are written into the SQL as text, not bound as parameters, so
                ' they add no ? and do not disturb the positional order. Fdate is widened to
                ' 00:00:00 and Tdate to 23:59:59, so both end days are included whole. An Fdate on
                ' the 5th and a Tdate on the 7th cover three full days. The hh24 mask reads 23 as
                ' an hour on the 24-hour clock.
                strsql = Strwhere & "And Bmd_Date >= To_Date('" & Format(_EClaimGetinvoiceDto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(_EClaimGetinvoiceDto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                ' Only bills with a positive credit amount for the chosen mode are returned, and
                ' only audited ones; a null audit flag counts as 'N' and is excluded.
                If _EClaimGetinvoiceDto.ChkTop Then
                    strsql = strsql + "And Nvl(BMN_COPAYDED_CREDIT,0) > 0 "
                Else
                    strsql = strsql + "And Nvl(Bmn_Credit,0) > 0 "
                End If
                If _EClaimGetinvoiceDto.ChkTop Then
                    strsql = strsql + " AND NVL(BMC_TPUPAUDIT,'N')='Y' "
                Else
                    strsql = strsql + " AND NVL(BMC_AUDIT,'N')='Y' "
                End If

                oleDbCmd.CommandText = strsql
                ' Load reads every row into dtable. The Using block closes the reader before the
                ' connection is closed further down.
                Using orderObjReader As OleDbDataReader = oleDbCmd.ExecuteReader()
                    dtable.Load(orderObjReader)
                End Using
            ElseIf _EClaimGetinvoiceDto.ChkPharm Then
                ' This select returns the same amounts as the split branch, but without the Pt_No
                ' fallback and the ptype, ip_no and second Do_Code columns, and with visitno and
                ' VisitDate earlier in the list. Callers reading columns by position must know
                ' which branch ran. Unlike the split branch, no Pbillmast.MH_CODE condition is
                ' added here, although Hospmulti still filters the sub-reference subquery and the
                ' policy master below.
                Strwhere = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno,V.Billdate,(Nvl(Bmn_Netamt,0)+(nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0))) Net,Nvl(Rpn_Ptpayable,0) Ptpay, Nvl(Bmn_Credit,0)+nvl(BMN_SALETAXCR,0) Credit,V.Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate,Initcap(V.Ptname) Ptname,Patinsurance.Ins_Slno,Pbillmast.sc_code,BMC_HOLDREMARKS Hremarks From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster " &
                "Where Pbillmast.Bmc_Slno =  V.Moduleno "
                If _EClaimGetinvoiceDto.ChkTop Then
                    Strwhere = Strwhere + "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
                Else
                    Strwhere = Strwhere + "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
                End If

                Strwhere = Strwhere + "And Patinsurance.Po_Code = Policymaster.Po_Code And Pbillmast.Pt_No = Patient.Pt_No(+) And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
                If _EClaimGetinvoiceDto.subrefno.Trim <> "" Then
                    Strwhere = Strwhere + "And ((Pbillmast.Bmc_Slno In (Select Ins_Mainslno From Ins_Claimstatus Where Ins_Subno = ? "
                    oleDbCmd.Parameters.AddWithValue("?", _EClaimGetinvoiceDto.subrefno.Trim)
                    If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere + " AND Ins_Claimstatus.MH_CODE=? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    End If
                    Strwhere = Strwhere + "And Ins_Module = 'PH') And Nvl(Pbillmast.Bmc_Claim,'T') = 'S') "
                    If _EClaimGetinvoiceDto.Chkpendbills = True Then
                        If _EClaimGetinvoiceDto.ChkTop Then
                            Strwhere = Strwhere + "Or Pbillmast.BMC_TOPUPCLAIM = 'N' "
                        Else
                            Strwhere = Strwhere + "Or Nvl(Pbillmast.Bmc_Claim,'N') = 'N' "
                        End If
                    End If
                    Strwhere = Strwhere + ") "
                Else
                    If _EClaimGetinvoiceDto.ChkTop Then
                        Strwhere = Strwhere + "And Pbillmast.BMC_TOPUPCLAIM  = 'N' "
                    Else
                        Strwhere = Strwhere + "And Nvl(Pbillmast.Bmc_Claim,'N') = 'N' "
                    End If
                End If
                If _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "And Patinsurance.TP_Code = Policymaster.TP_Code " & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    Else
                        Strwhere = Strwhere + "And Patinsurance.In_Code = Policymaster.In_Code "
                    End If

                    Strwhere = Strwhere & "And Patinsurance.Tp_Code In (?) "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.TPAval, ""))
                    Strwhere = Strwhere & "And Patinsurance.In_Code In (" & AddListParameters(oleDbCmd, _EClaimGetinvoiceDto.Ttextn) & ") "
                ElseIf _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "And Patinsurance.TP_Code = Policymaster.TP_Code " & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    Else
                        Strwhere = Strwhere + "And Patinsurance.In_Code = Policymaster.In_Code "
                    End If

                    Strwhere = Strwhere & "And Patinsurance.Tp_Code In (?) "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.TPAval, ""))
                    Strwhere = Strwhere & "And Policymaster.Po_Code In (" & AddListParameters(oleDbCmd, _EClaimGetinvoiceDto.sSelected) & ") "
                End If

                If _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                    End If
                    Strwhere = Strwhere & "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (?) "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.Insval, ""))
                ElseIf _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                    If Policytpavalsp = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                        Strwhere = Strwhere & "AND POLICYMASTER.MH_CODE    = ? "
                        oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))

                    End If
                    Strwhere = Strwhere + "And Patinsurance.Tp_Code Is Null "
                    oleDbCmd.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.Insval, ""))
                    Strwhere = Strwhere + "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddListParameters(oleDbCmd, _EClaimGetinvoiceDto.sSelected) & ") "
                End If


                strsql = Strwhere & "And Bmd_Date >= To_Date('" & Format(_EClaimGetinvoiceDto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(_EClaimGetinvoiceDto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                If _EClaimGetinvoiceDto.ChkTop Then
                    strsql = strsql + "And Nvl(BMN_COPAYDED_CREDIT,0) > 0 "
                Else
                    strsql = strsql + "And Nvl(Bmn_Credit,0) > 0 "
                End If
                If _EClaimGetinvoiceDto.ChkTop Then
                    strsql = strsql + " AND NVL(BMC_TPUPAUDIT,'N')='Y' "
                Else
                    strsql = strsql + " AND NVL(BMC_AUDIT,'N')='Y' "
                End If

                ' The parameters were added in step with the text above, so the command is ready
                ' to run as soon as its text is set.
                oleDbCmd.CommandText = strsql

                Using orderObjReader As OleDbDataReader = oleDbCmd.ExecuteReader()
                    dtable.Load(orderObjReader)
                End Using

            End If
            ' A successful call closes the connection here and disposes it again in Finally.
            ' Dispose after Close only releases the objects.
            oleDbConn.Close()
            Return dtable
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so these methods expect to run
            ' inside a web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sums the net, patient-payable and credit amounts of all active refunds recorded against one
    ''' Dmc_Slno. An aggregate without GROUP BY returns exactly one row. With no matching refunds
    ''' its three columns are DBNull, not 0, because Nvl works on each row and there are no rows.
    ''' </summary>
    Public Function GetIPrefundmastdetails(slno As String, hospmulti As String, MHCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim oleDbConn As New OleDbConnection
        oleDbCmd = New OleDbCommand
        Dim dtable As New DataTable
        Dim strsql As String = ""
        Dim strwhere As String
        Try
            oleDbConn.ConnectionString = _AppSettings.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn
            If hospmulti = "Y" Then
                strwhere = " AND Iprefundmast.MH_CODE =? "
            Else
                strwhere = ""
            End If

            ' slno binds to the first ? and MHCode, when present, to the second, so strwhere must
            ' stay after Dmc_Slno = ?. Example: two refunds with net 30 and 20 give Net 50. A
            ' refund with Ric_Cancel 'Y' is left out, while a null Ric_Cancel counts as active.
            strsql = "Select Sum(Nvl(Rin_Netamt,0)) Net,Sum(Nvl(Rin_Ptpayable,0)) Ptpay,Sum(Nvl(Rin_Credit,0)) Credit From Iprefundmast Where Ric_Cacr = 'R' And Dmc_Slno = ? And Nvl(Ric_Cancel,'N') = 'N'" + strwhere

            oleDbCmd.CommandText = strsql
            oleDbCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hospmulti = "Y" Then
                oleDbCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If

            Using orderObjReader As OleDbDataReader = oleDbCmd.ExecuteReader()
                dtable.Load(orderObjReader)
            End Using
            oleDbConn.Close()
            Return dtable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same query shape as the IP refund method, over Opbillrefundmast and keyed on Opc_Slno. Only
    ''' hospmulti exactly "Y" adds the hospital condition; it returns one row of sums, DBNull when
    ''' nothing matches.
    ''' </summary>
    Public Function GetOPrefundmastdetails(slno As String, hospmulti As String, MHCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim oleDbConn As New OleDbConnection
        oleDbCmd = New OleDbCommand
        Dim dtable As New DataTable
        Dim strsql As String = ""
        Dim strwhere As String
        Try
            oleDbConn.ConnectionString = _AppSettings.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn
            If hospmulti = "Y" Then
                strwhere = " AND Opbillrefundmast.MH_CODE =? "
            Else
                strwhere = ""
            End If
            ' The hospital placeholder comes after the serial placeholder, which matches the order
            ' in which the two parameters are added below.
            strsql = "Select Sum(Nvl(Ron_Netamt,0)) Net,Sum(Nvl(Ron_Ptpayable,0)) Ptpay,Sum(Nvl(Ron_Credit,0)) Credit From Opbillrefundmast Where Roc_Cacr = 'R' And Opc_Slno = ? And Nvl(Roc_Cancel,'N') = 'N'" + strwhere
            oleDbCmd.CommandText = strsql
            oleDbCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hospmulti = "Y" Then
                oleDbCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If

            Using orderObjReader As OleDbDataReader = oleDbCmd.ExecuteReader()
                dtable.Load(orderObjReader)
            End Using
            oleDbConn.Close()
            Return dtable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Receipt refunds are keyed on Rpc_Slno and take Ptpay and Credit from the Rpn_Rt columns. As
    ''' with the other refund sums, exactly one row comes back even when no refund exists.
    ''' </summary>
    Public Function GetReceiptrefundmastdetails(slno As String, hospmulti As String, MHCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim oleDbConn As New OleDbConnection
        oleDbCmd = New OleDbCommand
        Dim dtable As New DataTable
        Dim strsql As String = ""
        Dim strwhere As String
        Try
            oleDbConn.ConnectionString = _AppSettings.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn
            If hospmulti = "Y" Then
                strwhere = " AND Refundreceiptmast.MH_CODE =? "
            Else
                strwhere = ""
            End If
            strsql = "Select Sum(Nvl(Rfn_Netamt,0)) Net,Sum(Nvl(Rpn_Rtptpayable,0)) Ptpay,Sum(Nvl(Rpn_Rtcredit,0)) Credit From Refundreceiptmast Where Rfc_Cacr = 'R' And Rpc_Slno = ? And Nvl(Rfc_Cancel,'N') = 'N'" + strwhere
            oleDbCmd.CommandText = strsql
            oleDbCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hospmulti = "Y" Then
                oleDbCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If

            Using orderObjReader As OleDbDataReader = oleDbCmd.ExecuteReader()
                dtable.Load(orderObjReader)
            End Using
            oleDbConn.Close()
            Return dtable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Bill refunds use the same Rfn_Netamt and Rpn_Rtptpayable columns as receipt refunds, but
    ''' read credit from Bmn_Rtcredit and match on Bmc_Slno. The hospital flag parameter is spelt
    ''' hosmulti here, and only "Y" adds the MH_CODE condition.
    ''' </summary>
    Public Function GetBILrefundmastdetials(slno As String, hosmulti As String, MHCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim oleDbCmd As New OleDbCommand
        Dim oleDbConn As New OleDbConnection
        oleDbCmd = New OleDbCommand
        Dim dtable As New DataTable
        Dim strsql As String = ""
        Dim strwhere As String
        Try
            oleDbConn.ConnectionString = _AppSettings.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn
            If hosmulti = "Y" Then
                strwhere = " AND Refundbillmast.MH_CODE =? "
            Else
                strwhere = ""
            End If
            strsql = "Select Sum(Nvl(Rfn_Netamt,0)) Net,Sum(Nvl(Rpn_Rtptpayable,0)) Ptpay,Sum(Nvl(Bmn_Rtcredit,0)) Credit From Refundbillmast Where Rfc_Cacr = 'R' And Bmc_Slno = ? And Nvl(Rfc_Cancel,'N') = 'N'" + strwhere
            oleDbCmd.CommandText = strsql
            oleDbCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hosmulti = "Y" Then
                oleDbCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If

            Using orderObjReader As OleDbDataReader = oleDbCmd.ExecuteReader()
                dtable.Load(orderObjReader)
            End Using
            oleDbConn.Close()
            Return dtable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try

    End Function


End Class
