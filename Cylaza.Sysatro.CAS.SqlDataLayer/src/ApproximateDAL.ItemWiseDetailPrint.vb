' Builds and runs one Oracle query that gathers the billable lines of an inpatient admission up to
' a given date and returns them as a DataTable. The sources are service entries, doctor visits,
' outlet bills, pharmacy bills, four kinds of surgery charge, optional canteen bills, service
' refunds and medicine returns. ItemWiseDetailPrint first reads the patient's scheme code and the
' hospital's canteen flag. It then appends one SELECT per source, joined by UNION ALL, and each
' source gets the same optional start date, scheme (topUp) and package (bPack) filters. The sMode
' argument wraps the union in an outer query for a summary by bill head, a budget summary or a
' detail list. The branches share one column order so that the outer query can group, sum and sort
' across sources.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class ApproximateDAL

    ''' <summary>
    ''' Returns the admission's charge lines for ipNo up to the end of fDate, optionally starting at
    ''' stFrom. topUp 'TC' keeps only scheme-covered rows and 'NI' only uncovered rows; any other
    ''' value keeps both. bPack drops rows tied to a package code, and sSplit 'N' puts pharmacy rows
    ''' under the configured pharmacy category. sMode 'S', 'B' or 'I' picks the shape of the result,
    ''' and ShowNillSurgery only affects mode 'S'. On an exception the error is logged and no Return
    ''' runs, so the caller receives Nothing.
    ''' </summary>
    Public Function ItemWiseDetailPrint(ByVal fDate As Date, ByVal ipNo As String, ByVal topUp As String, ByVal sSplit As String, ByVal sMode As String, Optional ByVal stFrom As Date = Nothing, Optional bPack As Boolean = False, Optional ShowNillSurgery As Boolean = False) As DataTable
        ' Supplies the connection string, the canteen table prefix and the error-log writer used
        ' further down.
        Dim objAppsettings As New AppSettings
        ' The method reuses one connection and one command for the two scalar lookups and the
        ' final reader; the Finally block disposes both.
        Dim sqlConn As New OleDb.OleDbConnection
        Dim objCmd As New OleDb.OleDbCommand
        Dim objDt As New DataTable
        ' Receives the rows of the final query, which are read once, straight into objDt.
        Dim sSql As String, RsObj As OleDbDataReader
        Dim scheme As String
        Dim obj As New IpDischargeBillDAL
        ' Holds the canteen flag exactly as ExecuteScalar returns it, so it is Nothing when no
        ' Ipparam row matches the hospital code.
        Dim strPastry As Object
        Dim strPastryUser As String
        ' Starts empty because the mode prefix and every source branch are appended to this one
        ' string in order.
        sSql = ""
        Try

            ' The connection must be open before the two ExecuteScalar lookups, which run before
            ' the main query text is assembled.
            sqlConn.ConnectionString = objAppsettings.GetConnectionString
            sqlConn.Open()
            objCmd.Connection = sqlConn

            ' Doubling each apostrophe keeps the admission number inside the quoted literals it is
            ' pasted into in the branches below; for example A'1 becomes A''1.
            ipNo = Replace(ipNo, "'", "''")

            ' Nvl turns a null scheme code into 'N', so a patient without a scheme yields the
            ' marker 'N' instead of a database null.
            sSql = "Select Nvl(Sc_Code,'N') From Ipadmiss Where Ip_No = '" & ipNo & "'"
            objCmd.CommandText = sSql
            ' ExecuteScalar returns the first column of the first row, and CStr turns it into text
            ' for the comparison with 'N'.
            scheme = CStr(objCmd.ExecuteScalar)
            ' The marker is cleared before scheme is pasted into the Schemedetl outer joins of the
            ' service, outlet bill and refund branches. Because those joins are outer joins, their
            ' rows are kept whether or not a scheme description is found.
            If scheme = "N" Then
                scheme = ""
            End If

            ' Reads the hospital's canteen flag from Ipparam, using the hospital code held in the
            ' session, and Nvl makes a null flag read as 'N'. The flag later decides whether
            ' canteen bills join the union.
            sSql = " Select Nvl(Ipc_Pastry,'N') Ipc_Pastry From Ipparam Where Mh_Code ='" & HttpContext.Current.Session("Hocode") & "' "
            objCmd.CommandText = sSql
            ' Kept as an Object without conversion; its only use is the comparison with "Y" before
            ' the canteen branch.
            strPastry = objCmd.ExecuteScalar

            ' The mode prefix opens an outer SELECT over an inline view. The matching closing
            ' parenthesis, grouping and ordering are appended after the last source, so the sMode
            ' checks here and at the end must stay in step. Summary mode totals the money and tax
            ' columns per Billmode and Spcc_Desc.
            If sMode = "S" Then   'Summary
                sSql = "Select Billmode,Spcc_Desc, " & _
                    "Sum(Gross) Gross,Sum(Discount) Discount,Sum(Netamount) Netamount,Sum(Ptpay) Ptpay,Sum(Noninsurd) Noninsurd,Sum(Copay) Copay, " & _
                    "Sum(Tottax) Tottax,Sum(Tottaxch) Tottaxch,Sum(Tottaxcr) Tottaxcr" & _
                    " From ( "
            ElseIf sMode = "B" Then ' Budget Summary
                ' Budget mode keeps the category code and description only for service (ASVR) and
                ' surgery (ESUR) rows. For other sources the Decode yields '', so those rows group
                ' by source, bill text and doctor alone. The closing Group By must repeat these
                ' two Decode expressions exactly, or Oracle rejects them as non-grouped select
                ' items.
                sSql = "Select BFrom,Billmode,Bpdc_Desc,Doc_Name,sum(Qty) Qty, " & _
                                "Decode(Bfrom,'ASVR',Pcc_Desc,'ESUR',Pcc_Desc,'') Pcc_Desc, " & _
                               "Decode(Bfrom,'ASVR',Pc_Code,'ESUR',Pc_Code,'') Pc_Code, " & _
                               "Sum(Gross) Gross,Sum(Discount) Discount,Sum(Netamount) Netamount,Sum(Ptpay) Ptpay,Sum(Noninsurd) Noninsurd,Sum(Copay) Copay, " & _
                     "Sum(Tottax) Tottax,Sum(Tottaxch) Tottaxch,Sum(Tottaxcr) Tottaxcr" & _
                    " From ( "
            ElseIf sMode = "I" Then   'Detail
                ' Detail mode passes the inner rows through unchanged, apart from the Gross filter
                ' and the ordering added at the end.
                sSql = "Select * From ("
            End If

            'Procedure / Services
            '-----------------------
            sSql = sSql & "" & _
                   "Select 'ASVR' Bfrom,'1' BillMode," & _
                   "Procategory.Pcn_Order, " & _
                   "  Procategory.Pc_Code, " & _
                   "  Procategory.Pcc_Desc, " & _
                   "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Spcc_Desc, " & _
                   "  Prodescription.CPT_CODE, " & _
                   "  '1' Type, " & _
                   "  Initcap((Prodescription.Pdc_Desc)   ||'-'   ||'Dr.'   || Doctor.Doc_Name) Pdc_Desc, " & _
                   "  Initcap(Prodescription.Pdc_Desc) Pdc_Descorg, " & _
                    "  Initcap((Schemedetl.Scheme_Desc)   ||'-'   ||'Dr.'   || Doctor.Doc_Name) Scheme_Desc, " & _
                   "  Prodescription.Pdc_Desc ||' '|| 'Date'||' - '||To_Char(Svd_Date,'dd/MM/yyyy') Bpdc_Desc, " & _
                   "  '' Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Patservice.Svd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  Nvl(Patservice.Svn_Qty,0) Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Patservice.Svn_Rate,0) Rate, " & _
                   "  (Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Gross, " & _
                   "  (Nvl(Svn_Disamt,0)) Discount, " & _
                   "  (((Nvl(Patservice.Svn_Rate,0) " & _
                   "                              * Nvl(Patservice.Svn_Qty,0) - Nvl(Svn_Disamt,0)) )) Netamount, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),Nvl(Patservice.Ip_Copayment,0))) Ptpay, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)))) Noninsurd, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patservice.Ip_Copayment,0),0)) Copay, " & _
                   "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Nvl(Svn_Taxper,0) Taxper,Nvl(Svn_Tottax,0) Tottax,Nvl(Svn_Tottaxch,0) Tottaxch,Nvl(Svn_Tottaxcr,0) Tottaxcr, " & _
                   "  Patservice.Pk_Code " & _
                   "From Patservice, " & _
                   "  Procategory, " & _
                   "  Progroup, " & _
                   "  Prodescription, " & _
                   "  Doctor, " & _
                   "  Schemedetl, " & _
                   "  Disbillheadmast, " & _
                   "  Disbillheaddetl " & _
                   "Where Patservice.Pd_Code        = Prodescription.Pd_Code " & _
                   "And Prodescription.Pg_Code      = Progroup.Pg_Code " & _
                   "And Progroup.Pc_Code            = Procategory.Pc_Code " & _
                   "And Patservice.Do_Code          = Doctor.Do_Code " & _
                   "And Schemedetl.Pd_Code(+)       = Prodescription.Pd_Code " & _
                   "And Schemedetl.Sc_Code(+)       = '" & scheme & "' " & _
                   "And Disbillheadmast.Hd_Code(+)  = Disbillheaddetl.Hd_Code " & _
                   "And Disbillheaddetl.Pc_Code(+)  = Procategory.Pc_Code " & _
                   "And Patservice.Ip_No            = '" & ipNo & "' "
            ' stFrom defaults to Nothing, which is the zero Date that the literal #12:00:00 AM#
            ' also denotes. An omitted start date therefore adds no lower bound, and the range
            ' runs from the earliest entry up to fDate.
            If stFrom <> #12:00:00 AM# Then
                ' The start date is widened to 00:00:00 of that day. InvariantCulture keeps '/' as
                ' the separator in the formatted text, which must match the 'dd/mm/yyyy' mask
                ' passed to To_Date. A culture with a different date separator would otherwise
                ' produce text that the mask rejects.
                sSql = sSql & " And Patservice.Svd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' The upper bound is 23:59:59 on fDate, so entries made at any time on the end date
            ' are included. The row must also have an empty Dmc_Slno and a null Svc_Cancel. This
            ' text ends the service branch's WHERE clause, apart from the optional filters that
            ' follow.
            sSql = sSql & "And Patservice.Svd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Patservice.Dmc_Slno,'N') = 'N' " & _
                   "And Patservice.Svc_Cancel Is Null "
            ' Rpc_Scheme marks a line as scheme-covered and also drives this branch's payer
            ' columns. With Svn_Qty 2, Svn_Rate 150 and Svn_Disamt 30, Gross is 300 and Netamount
            ' is 270. An uncovered line puts 270 in Ptpay and Noninsurd, with Copay 0. A covered
            ' line with Ip_Copayment 50 gets Ptpay 50 and Copay 50, and a null Noninsurd because
            ' that Decode has no default. 'TC' keeps only covered lines and 'NI' only uncovered
            ' ones.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Rpc_Scheme,'N') = 'N' "
            End If
            ' Drops service entries that carry a Pk_Code; Nvl maps a null code to 'N' so that
            ' unpackaged rows pass. Each later source repeats this test against its own package
            ' column.
            If bPack Then
                sSql = sSql & "And Nvl(Patservice.Pk_Code,'N') = 'N' "
            End If
            'Visiting Doctors
            '-----------------
            sSql = sSql & "Union All " & _
                    "Select 'BVST' Bfrom,'1' BillMode," & _
                    "Procategory.Pcn_Order, " & _
                   "  Procategory.Pc_Code, " & _
                   "  Procategory.Pcc_Desc, " & _
                   "  Procategory.Pcc_Desc Spcc_Desc, " & _
                      "  '' CPT_CODE, " & _
                   "  '1' Type, " & _
                "  Initcap('Dr.'   || Doctor.Doc_Name   ||'-'   ||Visitype.Vsc_Desc) Pdc_Desc, " & _
                "  Initcap(Visitype.Vsc_Desc) Pdc_Descorg, " & _
                   "  Null Scheme_Desc, " & _
                   "  Visitype.Vsc_Desc ||' - ' || To_Char(Patvisit.Vsd_Date,'dd/MM/yyyy') || ' '|| " & _
                   "   Sum(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)) Bpdc_Desc, " & _
                "  Initcap('Dr.'|| Doctor.Doc_Name) Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Patvisit.Vsd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  1 Qty, " & _
                   "  0 Loose, " & _
                   "  Sum(Nvl(Patvisit.Vsn_Rate,0)) Rate, " & _
                   "  Sum(Nvl(Patvisit.Vsn_Rate,0)) Gross, " & _
                   "  Sum(Nvl(Patvisit.Vsn_Disamt,0)) Discount, " & _
                   "  Sum(((Nvl(Patvisit.Vsn_Rate,0) " & _
                   "                              - Nvl(Patvisit.Vsn_Disamt,0)))) Netamount, " & _
                   "  Sum(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),Nvl(Patvisit.Vsn_Copayment,0))) Ptpay, " & _
                   "  Sum(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),0)) Noninsurd, " & _
                   "  Sum(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patvisit.Vsn_Copayment,0),0)) Copay, " & _
                   "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Nvl(Vsn_Taxper,0) Taxper,Sum(Nvl(Vsn_Tottax,0)) Tottax,Sum(Nvl(Vsn_Tottaxch,0)) Tottaxch,Sum(Nvl(Vsn_Tottaxcr,0)) Tottaxcr, " & _
                   "  Patvisit.Pk_Code " & _
                   "From Patvisit, " & _
                   "  Procategory, " & _
                   "  Ipparam, " & _
                   "  Visitype, " & _
                   "  Doctor " & _
                   "Where Procategory.Pc_Code = Ipparam.Ipc_Vscode " & _
                   "And Patvisit.Ip_No        = '" & ipNo & "' "
            ' Visit rows are aggregated by the Group By appended after these filters. Visits that
            ' share category, visit type, doctor, exact Vsd_Date value, scheme flag, tax rate and
            ' package code collapse into one line with Qty 1. For example, two such visits at rate
            ' 500, one discounted by 100, give Rate and Gross 1000, Discount 100 and Netamount
            ' 900. Bpdc_Desc then ends with the date and 900.
            If stFrom <> #12:00:00 AM# Then
                ' Same start-of-day lower bound as for services, here tested on the visit date.
                sSql = sSql & " And Patvisit.Vsd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' This text also carries the Visitype and Doctor joins and the Ipparam hospital
            ' filter. That filter ties Procategory to the category named by Ipparam.Ipc_Vscode for
            ' the session's hospital code, so visit rows land under that one category.
            sSql = sSql & "And Patvisit.Vsd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Patvisit.Dmc_Slno,'N') = 'N' " & _
                   "And (Patvisit.Vsc_Cancel Is Null) " & _
                   "And Visitype.Vs_Code      = Patvisit.Vs_Code " & _
                   "And Patvisit.Do_Code      = Doctor.Do_Code " & _
                   "And Ipparam.Mh_Code       = '" & HttpContext.Current.Session("HoCode") & "' "
            ' The scheme filter must be appended before the Group By text that follows, because a
            ' WHERE condition cannot come after Group By in the SQL.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Rpc_Scheme,'N') = 'N' "
            End If
            ' Package filter for visits; like the scheme filter, it has to precede the Group By
            ' appended next.
            If bPack Then
                sSql = sSql & "And Nvl(Patvisit.Pk_Code,'N') = 'N' "
            End If

            'Bill Items
            '-----------
            sSql = sSql & "Group By Procategory.Pcn_Order, " & _
                   "  Procategory.Pc_Code, " & _
                   "  Procategory.Pcc_Desc, " & _
                   "  Vsc_Desc, " & _
                   "  Doc_Name, " & _
                   "  Vsd_Date, " & _
                   "  Rpc_Scheme, " & _
                   "  Nvl(Vsn_Taxper,0), " & _
                   "  Patvisit.Pk_Code " & _
                   "Union All " & _
                   "Select 'CBIL' Bfrom,'1' BillMode,Procategory.Pcn_Order, " & _
                   "  Procategory.Pc_Code, " & _
                   "  Procategory.Pcc_Desc, " & _
                   "  Procategory.Pcc_Desc Spcc_Desc, " & _
                   "  Prodescription.CPT_CODE, " & _
                   "  '1' Type, " & _
                   "  Initcap(Prodescription.Pdc_Desc) Pdc_Desc, " & _
                   "  Initcap(Prodescription.Pdc_Desc) Pdc_Descorg, " & _
                   "  Initcap(Schemedetl.Scheme_Desc) Scheme_Desc, " & _
                   "  Outlet.Ouc_Desc ||' - ' || Billmast.Bm_No || '  ' || To_Char(Billmast.Bmd_Date,'dd/mm/yyyy') Bpdc_Desc, " & _
                   "  '' Doc_Name,Billmast.Bmc_Slno, " & _
                   "  To_Char(Billdetl.Bmd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  Nvl(Billdetl.Pdn_Qty,0) Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Billdetl.Pdn_Rate,0) Rate, " & _
                   "  Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Gross, " & _
                   "  Nvl(Billdetl.Bmn_Disamt,0) Discount, " & _
                   "  Nvl(Billdetl.Bmn_Netamt,0) Netamount, " & _
                   "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0)) Ptpay, " & _
                   "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),0) Noninsurd, " & _
                   "  Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0),0) Copay, " & _
                   "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Nvl(Bdn_Taxper,0) Taxper,Nvl(Bdn_Tottax,0) Tottax,Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr, " & _
                   "  Billdetl.Pk_Code " & _
                   "From Billdetl, " & _
                   "  Billmast, " & _
                   "  Prodescription, " & _
                   "  Schemedetl, " & _
                   "  Progroup, " & _
                   "  Procategory, " & _
                   "  Outlet " & _
                   "Where Billdetl.Bmc_Slno          = Billmast.Bmc_Slno " & _
                   "And Billmast.Ou_Code             = Outlet.Ou_Code " & _
                   "And Billdetl.Pd_Code             = Prodescription.Pd_Code " & _
                   "And Prodescription.Pg_Code       = Progroup.Pg_Code " & _
                   "And Progroup.Pc_Code             = Procategory.Pc_Code " & _
                   "And Schemedetl.Pd_Code(+)        = Prodescription.Pd_Code " & _
                   "And Schemedetl.Sc_Code(+)        = '" & scheme & "' " & _
                   "And Billmast.Ip_No               = '" & ipNo & "' " & _
                   "And Billmast.Bmc_Cacr            = 'I' "
            ' Outlet bill lines come from Billmast and Billdetl with Bmc_Cacr 'I'. Netamount is
            ' the stored Bmn_Netamt, not Gross minus Discount. For covered lines, Ptpay and Copay
            ' add Bmn_Deduct to Rpn_Copayment; for example, copayment 40 plus deduct 10 gives 50.
            ' The date bounds test the bill header date Bmd_Date.
            If stFrom <> #12:00:00 AM# Then
                sSql = sSql & " And Billmast.Bmd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' Keeps only bills whose header has no Dmc_Slno and is not cancelled.
            sSql = sSql & "And Billmast.Bmd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Billmast.Dmc_Slno,'N')        = 'N' " & _
                   "And Nvl(Billmast.Bmc_Cancel,'N') = 'N'"
            ' The scheme flag is read from the detail line, so one bill can contribute both
            ' covered and uncovered lines.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Billdetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Billdetl.Rpc_Scheme,'N') = 'N' "
            End If
            If bPack Then
                ' Outlet bill lines follow a different package rule: a line with a package code is
                ' kept when its bill header also has one. Only packaged lines under a header
                ' without a package code are dropped. The parentheses keep the Or inside the
                ' surrounding And chain.
                sSql = sSql & "And (Nvl(Billdetl.Pk_Code,'N') = 'N' Or (Billdetl.Pk_Code Is Not Null And Billmast.Pk_Code Is Not Null))"
            End If

            'ItemWise
            '-------------
            If sSplit = "N" Then

                ' Pharmacy bills produce one row per item line. With sSplit 'N', every row takes
                ' the category code Ipparam.Ipc_Phcode for the session's hospital, with that
                ' category's description followed by '-' and the pharmacy name. Gross adds
                ' Bmn_Disamt back onto the stored Bdn_Amount. The alias BpdcDesc differs from
                ' Bpdc_Desc, but UNION ALL takes its column names from the first branch, so the
                ' value still lands in Bpdc_Desc.
                sSql = sSql & "" & _
                       "Union All " & _
                       "Select 'DPHB' Bfrom,'1' BillMode, " & _
                       "  (Select Procategory.Pcn_Order " & _
                       "  From Procategory " & _
                       "  Where Pc_Code In " & _
                       "    (Select Ipc_Phcode From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                       "    ) " & _
                       "  )Pcn_Order, " & _
                       "  (Select Ipc_Phcode From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                       "  ) Pc_Code, " & _
                       "  (Select Procategory.Pcc_Desc " & _
                       "  From Procategory " & _
                       "  Where Pc_Code In " & _
                       "    (Select Ipc_Phcode From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                       "    ) " & _
                       "  ) " & _
                       "  || '-' " & _
                       "  || Pharmacy.Phc_Name Pcc_Desc, " & _
                       "  (Select Pcc_Desc From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code='" & HttpContext.Current.Session("HoCode") & "')) Spcc_Desc, " & _
                       "  '' CPT_CODE, " & _
                       "  '2' Type, " & _
                       "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, " & _
                       "  Initcap(Meddesc.Itc_Desc) Pdc_Descorg, " & _
                       "  Null Scheme_Desc, " & _
                       "  Pharmacy.Phc_Name ||' Bill No -  ' || Pbillmast.Bm_No ||'  ' || To_Char( Pbillmast.Bmd_Date,'dd/mm/yyyy') BpdcDesc, " & _
                       "  '' Doc_Name,Pbillmast.Bmc_Slno, " & _
                       "  To_Char(Pbilldetl.Bmd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                       "  Nvl(Bdn_Qty,0) Qty, " & _
                       "  Nvl(Bdn_Loose,0) Loose, " & _
                       "  Decode(Pbilldetl.Itc_Mrptype,'N',Pbilldetl.Itn_Mrp,'B',Pbilldetl.Itn_Mrp/Pbilldetl.Itn_Pack /Pbilldetl.Itn_Strip,Pbilldetl.Itn_Mrp / Pbilldetl.Itn_Strip) Rate, " & _
                       "  Nvl(Pbilldetl.Bdn_Amount,0) " & _
                       "                            + Nvl(Pbilldetl.Bmn_Disamt,0) Gross, " & _
                       "  Nvl(Pbilldetl.Bmn_Disamt,0) Discount, " & _
                       "  Nvl(Pbilldetl.Bdn_Amount,0) Netamount, " & _
                       "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),Nvl(Pbilldetl.Rpn_Copayment,0)) Ptpay, " & _
                       "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),0) Noninsurd, " & _
                       "  Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Pbilldetl.Rpn_Copayment,0),0) Copay, " & _
                       "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Nvl(Txn_Salper,0) Taxper,Nvl(Bmn_Saletax,0) Tottax,Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr, " & _
                       "  Pbilldetl.Pk_Code " & _
                       "From Pbillmast, " & _
                       "  Pbilldetl, " & _
                       "  Pharmacy, " & _
                       "  Meddesc " & _
                       "Where Pbillmast.Bmc_Slno          = Pbilldetl.Bmc_Slno " & _
                       "And Pbillmast.Ou_Code             = Pharmacy.Ou_Code(+) " & _
                       "And Pbilldetl.It_Code             = Meddesc.It_Code " & _
                       "And Pbillmast.Ip_No               = '" & ipNo & "' " & _
                       "And Pbillmast.Bmc_Cacr            = 'I' "

                ' Pharmacy package filter, tested on the item line; its place among the And
                ' conditions does not change the result.
                If bPack Then
                    sSql = sSql & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                End If
                ' Optional lower bound on the pharmacy bill header date.
                If stFrom <> #12:00:00 AM# Then
                    sSql = sSql & " And Pbillmast.Bmd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
                End If
                ' The end-date bound and the status checks test the pharmacy bill header, not the
                ' item line.
                sSql = sSql & "And Pbillmast.Bmd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                       "And Nvl(Pbillmast.Dmc_Slno,'N')        = 'N' " & _
                       "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            Else

                ' Split mode gives each outlet two categories. Itc_Medicine 'Y' yields code '1'
                ' followed by the outlet code and the description 'MEDICINE-' plus the outlet
                ' description; any other value, including null, yields '2' and 'CONSUMABLES-'.
                ' Rate depends on Itc_Mrptype: 'N' takes Itn_Mrp as is, 'B' divides it by Itn_Pack
                ' and Itn_Strip, and any other type divides by Itn_Strip only. With Mrp 240, Pack
                ' 2 and Strip 10 that gives 240, 12 or 24. A zero divisor makes Oracle raise an
                ' error.
                sSql = sSql & "" & _
                       "Union All " & _
                       "Select 'DPHB' Bfrom,'1' BillMode, " & _
                       "  (Select Procategory.Pcn_Order " & _
                       "  From Procategory " & _
                       "  Where Pc_Code In " & _
                       "    (Select Ipc_Phcode From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                       "    ) " & _
                       "  )Pcn_Order, " & _
                       "  Decode(Nvl(Itc_Medicine,'N'),'Y','1','2')||Outlet.Ou_Code Pc_Code, " & _
                       "  Decode(Nvl(Itc_Medicine,'N'),'Y','MEDICINE','CONSUMABLES') " & _
                       "  || '-' " & _
                       "  || Outlet.Ouc_Desc Pcc_Desc, " & _
                       "  (Select Pcc_Desc From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code='" & HttpContext.Current.Session("HoCode") & "')) Spcc_Desc, " & _
                       "  '' CPT_CODE, " & _
                       "  '2' Type, " & _
                       "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, " & _
                       "  Initcap(Meddesc.Itc_Desc) Pdc_Descorg, " & _
                       "  Null Scheme_Desc, " & _
                       "  ((Select Pharmacy.Phc_Name From Pharmacy Where Pharmacy.Ou_Code = Pbillmast.Ou_Code) ||' Bill No -  ' " & _
                       "  || Pbillmast.Bm_No ||'  ' || To_Char( Pbillmast.Bmd_Date,'dd/mm/yyyy')) BpdcDesc, " & _
                       "  '' Doc_Name,Pbillmast.Bmc_Slno, " & _
                       "  To_Char(Pbilldetl.Bmd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                       "  Nvl(Bdn_Qty,0) Qty, " & _
                       "  Nvl(Bdn_Loose,0) Loose, " & _
                       "  Decode(Pbilldetl.Itc_Mrptype,'N',Pbilldetl.Itn_Mrp,'B',Pbilldetl.Itn_Mrp/Pbilldetl.Itn_Pack /Pbilldetl.Itn_Strip,Pbilldetl.Itn_Mrp / Pbilldetl.Itn_Strip) Rate, " & _
                       "  Nvl(Pbilldetl.Bdn_Amount,0) " & _
                       "                            + Nvl(Pbilldetl.Bmn_Disamt,0) Gross, " & _
                       "  Nvl(Pbilldetl.Bmn_Disamt,0) Discount, " & _
                       "  Nvl(Pbilldetl.Bdn_Amount,0) Netamount, " & _
                       "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),Nvl(Pbilldetl.Rpn_Copayment,0)) Ptpay, " & _
                       "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),0) Noninsurd, " & _
                       "  Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Pbilldetl.Rpn_Copayment,0),0) Copay, " & _
                       "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Nvl(Txn_Salper,0) Taxper,Nvl(Bmn_Saletax,0) Tottax,Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr, " & _
                       "  Pbilldetl.Pk_Code " & _
                       "From Pbillmast, " & _
                       "  Pbilldetl, " & _
                       "  Outlet, " & _
                       "  Meddesc " & _
                       "Where Pbillmast.Bmc_Slno          = Pbilldetl.Bmc_Slno " & _
                       "And Pbillmast.Ou_Code             = Outlet.Ou_Code(+) " & _
                       "And Pbilldetl.It_Code             = Meddesc.It_Code " & _
                       "And Pbillmast.Ip_No               = '" & ipNo & "' " & _
                       "And Pbillmast.Bmc_Cacr            = 'I' "
                ' Same package test on the pharmacy item line as in the non-split branch.
                If bPack Then
                    sSql = sSql & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                End If
                ' Optional lower bound on the pharmacy bill header date.
                If stFrom <> #12:00:00 AM# Then
                    sSql = sSql & " And Pbillmast.Bmd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
                End If
                ' End-date bound and status checks on the pharmacy bill header, matching the
                ' non-split branch.
                sSql = sSql & "And Pbillmast.Bmd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                       "And Nvl(Pbillmast.Dmc_Slno,'N')   = 'N' " & _
                       "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            End If

            ' This scheme filter sits after the If, so it is appended to whichever pharmacy branch
            ' was built. It must stay ahead of the next Union All.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'N' "
            End If

            'Surgery Charges
            '----------------
            sSql = sSql & "" & _
                   "Union All " & _
                   "Select 'ESUR' Bfrom,'1' BillMode,999 Pcn_Order, " & _
                   "  Surmast.Sr_Code Pc_Code, " & _
                   "  Surmast.Src_Desc Pcc_Desc, " & _
                   "  Surmast.Src_Desc Spcc_Desc, " & _
                   "  '' CPT_CODE, " & _
                   "  '3' Type, " & _
                   "  (Select Initcap(Procategory.Pcc_Desc) " & _
                   "  From Procategory " & _
                   "  Where Pc_Code In " & _
                   "    (Select Ipparam.Ipc_Oper From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                   "    ) " & _
                   "  ) Pdc_Desc, " & _
                   "  (Select Initcap(Procategory.Pcc_Desc) " & _
                   "  From Procategory " & _
                   "  Where Pc_Code In " & _
                   "    (Select Ipparam.Ipc_Oper From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                   "    ) " & _
                   "  ) Pdc_Descorg, " & _
                   "  Null Scheme_Desc, " & _
                   "  (Select Initcap(Procategory.Pcc_Desc) " & _
                   "  From Procategory " & _
                   "  Where Pc_Code In " & _
                   "    (Select Ipparam.Ipc_Oper From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                   "    ) " & _
                   "  ) || ' Up to ' || To_Char(Srd_Date,'dd/MM/yyyy') Bpdc_Desc, " & _
                   "  '' Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Srd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  1 Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Srn_Operation,0) Rate, " & _
                   "  Nvl(Srn_Operation,0) Gross, " & _
                   "  Nvl(Patsurgery.Srn_Operdis,0) Discount, " & _
                   "  (Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)) Netamount, " & _
                   "  (Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)),Nvl(Srn_Opercopayamt,0))) Ptpay, " & _
                   "  (Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)),0)) Noninsurd, " & _
                   "  (Decode(Nvl(Srn_Operscheme,'N'),'Y',Nvl(Srn_Opercopayamt,0),0)) Copay, " & _
                   "  Nvl(Srn_Operscheme,'N') Rpc_Scheme,Nvl(Srn_Opertaxper,0) Taxper,Nvl(Srn_Opertottax,0) Tottax,Nvl(Srn_Opertottaxch,0) Tottaxch,Nvl(Srn_Opertottaxcr,0) Tottaxcr, " & _
                   "  Patsurgery.Pk_Code " & _
                   "From Patsurgery, " & _
                   "  Surmast " & _
                   "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                   "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                   "And Patsurgery.Ip_No               = '" & ipNo & "' "
            ' Each Patsurgery record gives one operation-charge row, with Qty 1 and Rate and Gross
            ' equal to Srn_Operation. Pcn_Order 999 sorts surgery rows after categories with lower
            ' order values in detail mode. Spcc_Desc is the surgery description, so the summary
            ' groups surgery rows by that description. The row label is the category configured in
            ' Ipparam.Ipc_Oper.
            If stFrom <> #12:00:00 AM# Then
                sSql = sSql & " And Patsurgery.Srd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' Patsurgery rows with a Dmc_Slno are excluded here; the cancellation test is in the
            ' text above.
            sSql = sSql & "And Patsurgery.Srd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Patsurgery.Dmc_Slno,'N')   = 'N' "
            ' Operation coverage uses Srn_Operscheme, which this branch also exposes as its
            ' Rpc_Scheme column. The theater charge below uses its own flag, so the two charges of
            ' one surgery can be filtered differently.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Srn_Operscheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Srn_Operscheme,'N') = 'N' "
            End If
            ' Package membership comes from the surgery record itself.
            If bPack Then
                sSql = sSql & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
            End If

            'Anaesthesis Charges
            '--------------------
            sSql = sSql & "Union All " & _
                   "Select 'ESUR' Bfrom, " & _
                   "'1' BillMode,999 Pcn_Order, " & _
                   "  Surmast.Sr_Code Pc_Code, " & _
                   "  Surmast.Src_Desc Pcc_Desc, " & _
                   "  Surmast.Src_Desc Spcc_Desc, " & _
                   "  '' CPT_CODE, " & _
                   "  '3' Type, " & _
                   "  (Select Initcap(Procategory.Pcc_Desc) " & _
                   "  From Procategory " & _
                   "  Where Pc_Code In " & _
                   "    (Select Ipparam.Ipc_Ther From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                   "    ) " & _
                   "  ) Pdc_Desc, " & _
                   "  (Select Initcap(Procategory.Pcc_Desc) " & _
                   "  From Procategory " & _
                   "  Where Pc_Code In " & _
                   "    (Select Ipparam.Ipc_Ther From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                   "    ) " & _
                   "  ) Pdc_Descorg, " & _
                   "  Null Scheme_Desc, " & _
                   "  (Select Initcap(Procategory.Pcc_Desc) " & _
                   "  From Procategory " & _
                   "  Where Pc_Code In " & _
                   "    (Select Ipparam.Ipc_Ther From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                   "    ) " & _
                   "  ) || ' Up to ' || To_Char(Srd_Date,'dd/MM/yyyy') Bpdc_Desc, " & _
                   "  '' Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Srd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  1 Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Srn_Theater,0) Rate, " & _
                   "  Nvl(Srn_Theater,0) Gross, " & _
                   "  Nvl(Srn_Theardis,0) Discount, " & _
                   "  (Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)) Netamount, " & _
                   "  (Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),Nvl(Srn_Thercopayamt,0))) Ptpay, " & _
                   "  (Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),0)) Noninsurd, " & _
                   "  (Decode(Nvl(Srn_Therscheme,'N'),'Y',Nvl(Srn_Thercopayamt,0),0)) Copay, " & _
                   "  Nvl(Srn_Therscheme,'N') Rpc_Scheme,Nvl(Srn_Theattaxper,0) Taxper,Nvl(Srn_Theattottax,0) Tottax,Nvl(Srn_Theattottaxch,0) Tottaxch,Nvl(Srn_Theattottaxcr,0) Tottaxcr, " & _
                   "  Patsurgery.Pk_Code " & _
                   "From Patsurgery, " & _
                   "  Surmast " & _
                   "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                   "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                   "And Patsurgery.Ip_No               = '" & ipNo & "' "
            ' Theater charge of the same surgeries, labelled with the category in
            ' Ipparam.Ipc_Ther. It repeats the operation branch's joins and Srd_Date bounds but
            ' takes its amounts from the Srn_Theater columns. For Srn_Theater 2000 and
            ' Srn_Theardis 200, Netamount is 1800; an uncovered charge puts 1800 in Ptpay and
            ' Noninsurd.
            If stFrom <> #12:00:00 AM# Then
                sSql = sSql & " And Patsurgery.Srd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' Excludes surgeries that carry a Dmc_Slno, as the operation branch does.
            sSql = sSql & "And Patsurgery.Srd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Patsurgery.Dmc_Slno,'N')   = 'N' "
            ' Theater coverage uses Srn_Therscheme, independently of the operation flag.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Srn_Therscheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Srn_Therscheme,'N') = 'N' "
            End If
            ' Package test on the parent surgery, as for the operation charge.
            If bPack Then
                sSql = sSql & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
            End If

            'Doctor Fee
            '------------
            sSql = sSql & "Union All " & _
                "Select 'ESUR' Bfrom, '1' BillMode,999 Pcn_Order, " & _
                   "  Surmast.Sr_Code Pc_Code, " & _
                   "  Surmast.Src_Desc Pcc_Desc, " & _
                   "  Surmast.Src_Desc Spcc_Desc, " & _
                   "  '' CPT_CODE, " & _
                   "  '3' Type, " & _
                   "  Initcap(Procategory.Pcc_Desc) Pdc_Desc, " & _
                   "  Initcap(Procategory.Pcc_Desc) Pdc_Descorg, " & _
                   "  Null Scheme_Desc, " & _
                   "  Surmast.Src_Desc || ' Up to ' || To_Char(Patsurdetl.Srd_Date,'dd/MM/yyyy') Bpdc_Desc, " & _
                   "  '' Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Patsurdetl.Srd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  1 Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Patsurdetl.Srn_Amount,0) Rate, " & _
                   "  Nvl(Patsurdetl.Srn_Amount,0) Gross, " & _
                   "  Nvl(Patsurdetl.Srn_Discount,0) Discount, " & _
                   "  Nvl(Patsurdetl.Srn_Amount,0) " & _
                   "                                 - Nvl(Patsurdetl.Srn_Discount,0) Netamount, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),Nvl(Patsurdetl.Rpn_Copayment,0))) Ptpay, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),0)) Noninsurd, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurdetl.Rpn_Copayment,0),0)) Copay, " & _
                   "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,0 Taxper,Nvl(Psn_Tottax,0) Tottax,Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr, " & _
                   "  Patsurgery.Pk_Code " & _
                   "From Patsurdetl, " & _
                   "  Patsurgery, " & _
                   "  Procategory, " & _
                   "  Surmast " & _
                   "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                   "And Patsurgery.Sr_Slno             = Patsurdetl.Sr_Slno " & _
                   "And Procategory.Pc_Code            = Patsurdetl.Pc_Code " & _
                   "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                   "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                   "And Patsurgery.Ip_No               = '" & ipNo & "' "
            ' Doctor fee lines come from Patsurdetl, one per detail row linked by Sr_Slno, each
            ' labelled with its own Procategory description. Both the surgery and the detail row
            ' must be uncancelled, and Taxper is fixed at 0. The date bounds test the parent
            ' Patsurgery.Srd_Date, while Billdate and Bpdc_Desc show the detail row's own
            ' Srd_Date.
            If stFrom <> #12:00:00 AM# Then
                sSql = sSql & " And Patsurgery.Srd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' End-date bound and Dmc_Slno check on the parent surgery.
            sSql = sSql & "And Patsurgery.Srd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Patsurgery.Dmc_Slno,'N')        = 'N' "
            ' Coverage here is the detail row's own Rpc_Scheme, not the parent surgery's operation
            ' or theater flag.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'N' "
            End If
            ' Package membership is taken from the parent surgery, so all fee lines of a packaged
            ' surgery are dropped together.
            If bPack Then
                sSql = sSql & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
            End If

            'Consumables
            '------------
            sSql = sSql & "Union All " & _
                   "Select 'ESUR' Bfrom, '1' BillMode,999 Pcn_Order, " & _
                   "  Surmast.Sr_Code Pc_Code, " & _
                   "  Surmast.Src_Desc Pcc_Desc, " & _
                   "  Surmast.Src_Desc Spcc_Desc, " & _
                   "  Prodescription.CPT_CODE, " & _
                   "  '3' Type, " & _
                   "  Initcap(Prodescription.Pdc_Desc) Pdc_Desc, " & _
                   "  Initcap(Prodescription.Pdc_Desc) Pdc_Descorg, " & _
                   "  Null Scheme_Desc, " & _
                   "  Surmast.Src_Desc || ' Up to ' || To_Char(Patsurother.Srd_Date,'dd/MM/yyyy') Bpdc_Desc, " & _
                   "  '' Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Patsurother.Srd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  Nvl(Srn_Qty,0) Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Patsurother.Srn_Rate,0) Rate, " & _
                   "  Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0) Gross, " & _
                   "  Nvl(Patsurother.Srn_Discount,0) Discount, " & _
                   "  Nvl(Patsurother.Pdn_Amount,0) Netamount, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),Nvl(Patsurother.Rpn_Copayment,0))) Ptpay, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),0)) Noninsurd, " & _
                   "  (Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurother.Rpn_Copayment,0),0)) Copay, " & _
                   "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Nvl(Psn_Taxper,0) Taxper,Nvl(Psn_Tottax,0) Tottax,Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr, " & _
                   "  Patsurgery.Pk_Code " & _
                   "From Patsurother, " & _
                   "  Patsurgery, " & _
                   "  Prodescription, " & _
                   "  Surmast " & _
                   "Where Patsurgery.Sr_Code            = Surmast.Sr_Code " & _
                   "And Patsurgery.Sr_Slno              = Patsurother.Sr_Slno " & _
                   "And Prodescription.Pd_Code          = Patsurother.Pd_Code " & _
                   "And Nvl(Patsurgery.Src_Cancel,'N')  = 'N' " & _
                   "And Nvl(Patsurother.Src_Cancel,'N') = 'N' " & _
                   "And Patsurgery.Ip_No                = '" & ipNo & "' "
            ' Consumable lines used during surgeries come from Patsurother. Netamount is the
            ' stored Pdn_Amount, and Gross adds Srn_Discount back, so Pdn_Amount 450 with a
            ' discount of 50 gives Gross 500. Rate is shown as stored and is not used to derive
            ' Gross. The date bounds, surgery cancellation and package tests again use the parent
            ' Patsurgery.
            If stFrom <> #12:00:00 AM# Then
                sSql = sSql & " And Patsurgery.Srd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' End-date bound and Dmc_Slno check on the parent surgery record.
            sSql = sSql & "And Patsurgery.Srd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Patsurgery.Dmc_Slno,'N')    = 'N' "
            ' Coverage is the consumable line's own Rpc_Scheme.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Patsurother.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Patsurother.Rpc_Scheme,'N') = 'N' "
            End If
            ' Package test on the parent surgery, so a packaged surgery's consumables are dropped
            ' with it.
            If bPack Then
                sSql = sSql & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
            End If

            ' Canteen bills join the union only when the hospital's flag is 'Y'. A Nothing flag
            ' from a missing Ipparam row compares unequal, and the branch is skipped.
            If strPastry = "Y" Then
                strPastryUser = ""
                ' The returned prefix is placed directly before PSBILLHDR in the FROM clause, so
                ' it must carry any separator the table reference needs.
                strPastryUser = objAppsettings.GetPastryUser
                ' Canteen rows come from PSBILLHDR entries with paytype 'PT', not cancelled and
                ' with collected 'N', under the category named by Ipparam.Ipc_Canteencode. They
                ' get no date, scheme or package filter, a null Rpc_Scheme and Copay 0. Gross is
                ' CreditAmount plus DiscAmount, while Netamount, Ptpay and Noninsurd are
                ' CreditAmount. Unlike the other branches, Billdate carries no time part.
                sSql = sSql & " Union All " & _
                "Select 'FDIET' Bfrom," & _
                "'1' Billmode, " & _
                "Procategory.Pcn_Order, " & _
                "Procategory.Pc_Code Pc_Code, " & _
                "Procategory.Pcc_Desc Pcc_Desc, " & _
                "Procategory.Pcc_Desc SPcc_Desc, " & _
                "Null Cpt_Code, " & _
                "'1' Type, " & _
                "'BillNo'|| ' : ' || PSBILLHDR.BillNo||' Date ' ||' - ' || To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Pdc_Desc, " & _
                "'BillNo'|| ' : ' || PSBILLHDR.BillNo||' Date' ||' - '  || To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Pdc_Descorg , " & _
                "  Null Scheme_Desc, " & _
                "'BillNo'|| ' : ' || PSBILLHDR.BillNo||' Date ' ||' - ' || To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Bpdc_Desc, " & _
                "'' Doc_Name,Null Bmc_Slno,To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Billdate,1 Qty,0 Loose, " & _
                "  Nvl(PSBILLHDR.CreditAmount,0) Rate, " & _
                "  NVL(PSBILLHDR.creditamount,0)+NVL(PSBILLHDR.DISCAMOUNT,0) Gross, " & _
                "  NVL(PSBILLHDR.DISCAMOUNT,0) Discount, " & _
                "  NVL(PSBILLHDR.creditamount,0) Netamount, " & _
                "  NVL(PSBILLHDR.creditamount,0) Ptpay, " & _
                "  NVL(PSBILLHDR.creditamount,0) Noninsurd, " & _
                "  0 Copay, " & _
                "  Null Rpc_Scheme,0 Taxper,0 Tottax,0 Tottaxch,0 Tottaxcr, " & _
                "  Null Pk_Code " & _
                " From " & _
                strPastryUser & "PSBILLHDR PSBILLHDR ,IPPARAM,Procategory " & _
                " Where " & _
                " IPPARAM.IPC_CANTEENCODE = PROCATEGORY.PC_CODE    " & _
                " And   PSBILLHDR.paytype='PT' and nvl(PSBILLHDR.cancelled,'N')='N'  " & _
                " And   PSBILLHDR.collected ='N' and PSBILLHDR.Ip_No = '" & ipNo & "' " & _
                " And   IPPARAM.Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' "
            End If


            'Diet Item Query upto here

            'Refund
            '---------
            sSql = sSql & "" & _
                   "Union All " & _
                   "Select 'Refund' Bfrom, " & _
                   "'2' BillMode,9999 Pcn_Order, " & _
                   "  Procategory.Pc_Code, " & _
                   "  Pcc_Desc, " & _
                   "  '' Spcc_Desc, " & _
                   "  Prodescription.CPT_CODE, " & _
                   "  '4' Type, " & _
                   "  Initcap(Pdc_Desc) Pdc_Desc,Initcap(Pdc_Desc) Pdc_Descorg, " & _
                   "  Initcap(Schemedetl.Scheme_Desc) Scheme_Desc,'' Bpdc_Desc, " & _
                   "  '' Doc_Name,'' Bmc_Slno, " & _
                   "  To_Char(Refundbilldetl.Rfd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                   "  Nvl(Refundbilldetl.Rfn_Qty,0) Qty, " & _
                   "  0 Loose, " & _
                   "  Nvl(Refundbilldetl.Pdn_Rate,0) Rate, " & _
                   "  Nvl(Refundbilldetl.Rfn_Qty,0) " & _
                   "                                * Nvl(Refundbilldetl.Pdn_Rate,0) Gross, " & _
                   "  Nvl(Refundbilldetl.Rfn_Disamt,0) Discount, " & _
                   "  Nvl(Refundbilldetl.Rfn_Netamt,0) Netamount, " & _
                   "  Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Rfn_Netamt,0)),Nvl(Rpn_Rtcopayment,0)+Nvl(Rpn_Rtdeduct,0)) Ptpay, " & _
                   "  Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Rfn_Netamt,0)),0) Noninsurd, " & _
                   "  Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'Y',Nvl(Rpn_Rtcopayment,0)+Nvl(Rpn_Rtdeduct,0),0) Copay, " & _
                   "  Nvl(Refundbilldetl.Rpc_Scheme,'N') Rpc_Scheme,Nvl(Refundbilldetl.Rfn_Taxper,0) Taxper,Nvl(Refundbilldetl.Rfn_Tottax,0) Tottax,Nvl(Refundbilldetl.Rfn_Tottaxch,0) Tottaxch,Nvl(Refundbilldetl.Rfn_Tottaxcr,0) Tottaxcr, " & _
                   "  Billdetl.Pk_Code " & _
                   "From Refundbilldetl, " & _
                   "  Billmast, " & _
                   "  Billdetl, " & _
                   "  Procategory, " & _
                   "  Prodescription, " & _
                   "  Schemedetl, " & _
                   "  Progroup " & _
                   "Where Refundbilldetl.Bmc_Slno          = Billmast.Bmc_Slno " & _
                   "And Billdetl.Bmc_Slno                  = Refundbilldetl.Bmc_Slno " & _
                   "And Billdetl.Pd_Code                   = Refundbilldetl.Pd_Code " & _
                   "And Billdetl.Bmc_Cnt                   = Refundbilldetl.Bmc_Cnt " & _
                   "And Refundbilldetl.Pd_Code             = Prodescription.Pd_Code " & _
                   "And Prodescription.Pg_Code             = Progroup.Pg_Code " & _
                   "And Progroup.Pc_Code                   = Procategory.Pc_Code " & _
                   "And Schemedetl.Pd_Code(+)              = Prodescription.Pd_Code " & _
                   "And Schemedetl.Sc_Code(+)              = '" & scheme & "' " & _
                   "And Billmast.Ip_No                     = '" & ipNo & "' " & _
                   "And Billmast.Bmc_Cacr                  = 'I' "

            ' Refunded service lines come from Refundbilldetl, with BillMode '2' and Pcn_Order
            ' 9999 so that they sort after charges. The join to Billdetl on Bmc_Slno, Pd_Code and
            ' Bmc_Cnt finds the sold line, whose Pk_Code the package filter reads. Amounts are
            ' selected as stored, so BillMode '2' and Type '4' are what set these rows apart. The
            ' date bounds test the refund date Rfd_Date.
            If stFrom <> #12:00:00 AM# Then
                sSql = sSql & " And Refundbilldetl.Rfd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' The refund entry and the original bill must both be uncancelled, and the bill must
            ' have no Dmc_Slno.
            sSql = sSql & "And Refundbilldetl.Rfd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                   "And Nvl(Billmast.Dmc_Slno,'N')         = 'N' " & _
                   "And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' " & _
                   "And Nvl(Billmast.Bmc_Cancel,'N')       = 'N' "
            ' Coverage is read from the refund line's own Rpc_Scheme.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Refundbilldetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Refundbilldetl.Rpc_Scheme,'N') = 'N' "
            End If
            ' The package test uses the sold bill line and its header, not the refund row.
            If bPack Then
                ' Same header-and-line rule as for outlet bills: a packaged line survives only
                ' when its bill header is packaged too.
                sSql = sSql & "And (Nvl(Billdetl.Pk_Code,'N') = 'N' Or (Billdetl.Pk_Code Is Not Null And Billmast.Pk_Code Is Not Null))"
            End If


            'Item Wise
            '-----------
            If sSplit = "N" Then

                'Medicine Return
                '---------------
                sSql = sSql & "" & _
                       "Union All " & _
                       "Select 'Refund' Bfrom, " & _
                       "'2' BillMode," & _
                       "9999 Pcn_Order, " & _
                       "  (Select Ipc_Phcode From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' " & _
                       "  ) Pc_Code, " & _
                       "  'MEDICINE RETURN' " & _
                       "  || '-' " & _
                       "  || Pharmacy.Phc_Name Pcc_Desc, " & _
                       "  '' Spcc_Desc, " & _
                       "  '' CPT_CODE, " & _
                       "  '5' Type, " & _
                       "  Initcap(Meddesc.Itc_Desc) Pdc_Desc,Initcap(Meddesc.Itc_Desc) Pdc_Descorg,Null Scheme_Desc,'' Bpdc_Desc, " & _
                       "  '' Doc_Name,'' Bmc_Slno, " & _
                       "  To_Char(Mretdetl.Mrd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                       "  Nvl(Mrn_Qty,0) Qty, " & _
                       "  Nvl(Mrn_Loose,0) Loose, " & _
                       "  Decode(Mretdetl.Itc_Mrptype,'N',Mretdetl.Itn_Mrp,'B',Mretdetl.Itn_Mrp/Mretdetl.Itn_Pack /Mretdetl.Itn_Strip,Mretdetl.Itn_Mrp / Mretdetl.Itn_Strip) Rate, " & _
                       "  Nvl(Mretdetl.Mrn_Amount,0) Gross, " & _
                       "  Nvl(Mretdetl.Mrn_Disamt,0) Discount, " & _
                       "  Nvl(Mretdetl.Mrn_Amount,0) " & _
                       "                                - Nvl(Mretdetl.Mrn_Disamt,0) Netamount, " & _
                       "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Nvl(Mretdetl.Rpn_Rtcopayment,0)) Ptpay, " & _
                       "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),0) Noninsurd, " & _
                       "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mretdetl.Rpn_Rtcopayment,0),0) Copay, " & _
                       "  Nvl(Mretdetl.Rpc_Scheme,'N') Rpc_Scheme,Nvl(Mretdetl.Txn_Salper,0) Taxper,Nvl(Mrn_Saletax,0) Tottax,Nvl(Mrn_Tottaxch,0) Tottaxch,Nvl(Mrn_Tottaxcr,0) Tottaxcr, " & _
                       "  Pbilldetl.Pk_Code " & _
                       "From Pbillmast, " & _
                       "  Pbilldetl, " & _
                       "  Mretdetl, " & _
                       "  Pharmacy, " & _
                       "  Meddesc " & _
                       "Where Pbillmast.Bmc_Slno          = Mretdetl.Bmc_Slno " & _
                       "And Pbilldetl.Bmc_Slno            = Mretdetl.Bmc_Slno " & _
                       "And Pbilldetl.It_Code             = Mretdetl.It_Code " & _
                       "And Pbilldetl.Itc_Docno           = Mretdetl.Itc_Docno " & _
                       "And Pbilldetl.Itc_Doctype         = Mretdetl.Itc_Doctype " & _
                       "And Pbilldetl.Itc_Slno            = Mretdetl.Itc_Slno " & _
                       "And Pbillmast.Ou_Code             = Pharmacy.Ou_Code(+) " & _
                       "And Mretdetl.It_Code              = Meddesc.It_Code " & _
                       "And Pbillmast.Ip_No               = '" & ipNo & "' " & _
                       "And Pbillmast.Bmc_Cacr            = 'I' "

                ' Medicine returns give one row per Mretdetl line. Each is matched to the sold
                ' Pbilldetl line on bill, item, document number, document type and serial, so that
                ' the sold line's package code can be read. With sSplit 'N', they go under the
                ' pharmacy category code with 'MEDICINE RETURN-' and the pharmacy name, and carry
                ' Type '5' and BillMode '2'. Gross is Mrn_Amount and Netamount subtracts
                ' Mrn_Disamt from it, unlike pharmacy sales, where Gross adds the discount back.
                If stFrom <> #12:00:00 AM# Then
                    sSql = sSql & " And Mretdetl.Mrd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
                End If
                ' Keeps only returns with Mrc_Cacr 'I' that are not cancelled, on bills that are
                ' not cancelled and have no Dmc_Slno.
                sSql = sSql & "And Mretdetl.Mrd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                       "And Nvl(Pbillmast.Dmc_Slno,'N')   = 'N' " & _
                       "And Mretdetl.Mrc_Cacr             = 'I' " & _
                       "And Nvl(Mretdetl.Mrc_Cancel,'N')  = 'N' " & _
                       "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "

                ' Package filter read from the sold pharmacy line.
                If bPack Then
                    sSql = sSql & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                End If
            Else

                'Medicine Return
                '---------------
                sSql = sSql & "" & _
                       "Union All " & _
                       "Select 'Refund' Bfrom," & _
                       "'2' BillMode,9999 Pcn_Order, " & _
                       "  Decode(Nvl(Itc_Medicine,'N'),'Y','1','2')||Outlet.Ou_Code Pc_Code, " & _
                       "  Decode(Nvl(Itc_Medicine,'N'),'Y','MEDICINE','CONSUMABLES') " & _
                       "  || '-' " & _
                       "  || Outlet.Ouc_Desc Pcc_Desc, " & _
                       "  '' Spcc_Desc, " & _
                       "  '' CPT_CODE, " & _
                       "  '5' Type, " & _
                       "  Initcap(Meddesc.Itc_Desc) Pdc_Desc,Initcap(Meddesc.Itc_Desc) Pdc_Descorg,Null Scheme_Desc,'' Bpdc_Desc, " & _
                       "  '' Doc_Name,'' Bmc_Slno, " & _
                       "  To_Char(Mretdetl.Mrd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, " & _
                       "  Nvl(Mrn_Qty,0) Qty, " & _
                       "  Nvl(Mrn_Loose,0) Loose, " & _
                       "  Decode(Mretdetl.Itc_Mrptype,'N',Mretdetl.Itn_Mrp,'B',Mretdetl.Itn_Mrp/Mretdetl.Itn_Pack /Mretdetl.Itn_Strip,Mretdetl.Itn_Mrp / Mretdetl.Itn_Strip) Rate, " & _
                       "  Nvl(Mretdetl.Mrn_Amount,0) Gross, " & _
                       "  Nvl(Mretdetl.Mrn_Disamt,0) Discount, " & _
                       "  Nvl(Mretdetl.Mrn_Amount,0) " & _
                       "                                - Nvl(Mretdetl.Mrn_Disamt,0) Netamount, " & _
                       "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Nvl(Mretdetl.Rpn_Rtcopayment,0)) Ptpay, " & _
                       "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),0) Noninsurd, " & _
                       "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mretdetl.Rpn_Rtcopayment,0),0) Copay, " & _
                       "  Nvl(Mretdetl.Rpc_Scheme,'N') Rpc_Scheme,Nvl(Mretdetl.Txn_Salper,0) Taxper,Nvl(Mrn_Saletax,0) Tottax,Nvl(Mrn_Tottaxch,0) Tottaxch,Nvl(Mrn_Tottaxcr,0) Tottaxcr, " & _
                       "  Pbilldetl.Pk_Code " & _
                       "From Pbillmast, " & _
                       "  Pbilldetl, " & _
                       "  Mretdetl, " & _
                       "  Outlet, " & _
                       "  Meddesc " & _
                       "Where Pbillmast.Bmc_Slno          = Mretdetl.Bmc_Slno " & _
                       "And Pbilldetl.Bmc_Slno            = Mretdetl.Bmc_Slno " & _
                       "And Pbilldetl.It_Code             = Mretdetl.It_Code " & _
                       "And Pbilldetl.Itc_Docno           = Mretdetl.Itc_Docno " & _
                       "And Pbilldetl.Itc_Doctype         = Mretdetl.Itc_Doctype " & _
                       "And Pbilldetl.Itc_Slno            = Mretdetl.Itc_Slno " & _
                       "And Pbillmast.Ou_Code             = Outlet.Ou_Code(+) " & _
                       "And Mretdetl.It_Code              = Meddesc.It_Code " & _
                       "And Pbillmast.Ip_No               = '" & ipNo & "' " & _
                       "And Pbillmast.Bmc_Cacr            = 'I' "

                ' The split branch mirrors the pharmacy split. The category code is '1' or '2'
                ' followed by the outlet code, according to Itc_Medicine, so returns sit next to
                ' the matching MEDICINE or CONSUMABLES head of the same outlet.
                If stFrom <> #12:00:00 AM# Then
                    sSql = sSql & " And Mretdetl.Mrd_Date >= To_Date('" & stFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
                End If
                ' Same status checks as the non-split return branch: not cancelled, Mrc_Cacr 'I',
                ' and a bill that is not cancelled and has no Dmc_Slno.
                sSql = sSql & "And Mretdetl.Mrd_Date <= To_Date('" & fDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') " & _
                       "And Nvl(Pbillmast.Dmc_Slno,'N')   = 'N' " & _
                       "And Nvl(Mretdetl.Mrc_Cancel,'N')  = 'N' " & _
                       "And Mretdetl.Mrc_Cacr             = 'I' " & _
                       "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            End If

            ' Appended after the If, so it narrows whichever medicine return branch was built.
            ' This is the last source, so its conditions close the inner query.
            If topUp = "TC" Then
                sSql = sSql & "And Nvl(Mretdetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSql = sSql & "And Nvl(Mretdetl.Rpc_Scheme,'N') = 'N' "
            End If

            ' Package filter read from the sold pharmacy line of each return.
            If bPack Then
                sSql = sSql & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
            End If

            ' Closes the inline view opened by the mode prefix and adds each mode's grouping and
            ' order. Summary rows are ordered by Billmode first, so charge heads ('1') come before
            ' refund heads ('2').
            If sMode = "S" Then   'Summary
                ' With ShowNillSurgery set, the summary keeps heads whose Gross totals zero or
                ' less. Otherwise the Having clause drops them; for example, a surgery head whose
                ' only charge is 0 disappears.
                If ShowNillSurgery Then
                    sSql = sSql & ") Group By Billmode,Spcc_Desc " & _
                                  "Order By Billmode,Spcc_Desc"
                Else
                    sSql = sSql & ") Group By Billmode,Spcc_Desc " & _
                                  " Having Sum(Gross) > 0 " & _
                                  "Order By Billmode,Spcc_Desc"
                End If

            ElseIf sMode = "I" Then   'Detail
                ' Drops rows whose Gross is 0, negative or null, and orders by package code, then
                ' charges before refunds, then Type, category order and description. Billdate is
                ' text, so To_Date converts it back for sorting with a mask matching the 'hh:mi:ss
                ' AM' text built in the branches. Sorting the 'dd/MM/yyyy' text directly would put
                ' the 10th of a month before the 2nd.
                sSql = sSql & ") Where Gross > 0 " & _
                              "Order By Pk_Code,Billmode,Type,Pcn_Order,Pcc_Desc,to_date(Billdate,'dd/mm/yyyy hh12:mi:ss am'),Pdc_Desc,Pdc_Descorg,Scheme_Desc"
            ElseIf sMode = "B" Then  '-------- Budget Summary
                ' Budget mode groups by source, mode, bill text, doctor, the two Decode
                ' expressions, Qty and Pk_Code. Because Qty is part of the key, lines with
                ' different quantities stay separate, while equal ones are added by Sum(Qty);
                ' three matching lines of Qty 1 become one row with Qty 3. Groups with Gross
                ' totalling 0 or less are dropped.
                sSql = sSql & ") Group By BFrom,Billmode,Bpdc_Desc,Doc_Name,Decode(Bfrom,'ASVR',Pcc_Desc,'ESUR',Pcc_Desc,''),Decode(Bfrom,'ASVR',Pc_Code,'ESUR',Pc_Code,''),Qty,Pk_Code" & _
                    " Having Sum(Gross) > 0 Order By Bfrom,Doc_Name,Bpdc_Desc"

            End If
            ' For an sMode other than 'S', 'B' or 'I', no prefix or closing part was added, so the
            ' bare union runs without grouping or ordering.
            objCmd.CommandText = sSql

            ' Runs the assembled text on the connection opened above.
            RsObj = objCmd.ExecuteReader
            Using RsObj
                ' Load reads every row into objDt, and the Using block then disposes the reader
                ' before the command and connection are disposed in Finally.
                objDt.Load(RsObj)
            End Using
            ' A Return inside Try still runs the Finally block before the caller receives the
            ' table.
            Return objDt

        Catch ex As Exception
            ' Logs the class name, method name, exception message and request URL through
            ' AppSettings. No rethrow follows, so execution leaves the function without a Return
            ' and the result is Nothing.
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            ' Runs on success and on failure alike: the command is disposed first, then the
            ' connection, which also closes it.
            objCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
End Class
