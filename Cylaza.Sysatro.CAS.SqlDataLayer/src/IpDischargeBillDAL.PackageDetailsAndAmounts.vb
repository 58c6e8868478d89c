' Data-access methods on the inpatient discharge bill data layer read a patient's treatment
' packages from the database through OLE DB and return them as DataTables.
' GetPatientPackageDetails lists the packages attached to an admission, or totals their approved
' amounts. GetPackageBillingAmountDetails totals what was charged against packages across
' services, visits, bills, pharmacy and surgery, with refunds and returns netted off.
' GetPackageMasterDetails lists one kind of package entitlement. Each method opens its own
' connection and binds positional "?" parameters in the order their placeholders appear in the
' SQL. Each returns Nothing instead of throwing when any step fails.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.IpModels

Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Returns one row per package attached to admission ipNo, joined to the package master for its
    ''' description and inclusion flags. sFrom "DB" keeps only packages with an approved amount
    ''' above zero. A non-empty pkCode narrows the result to that package. sMode "C" replaces the
    ''' row list with a single Amount row that sums the approved amounts.
    ''' </summary>
    Public Function GetPatientPackageDetails(ByVal ipNo As String, Optional ByVal sFrom As String = "", Optional ByVal pkCode As String = "", Optional ByVal sMode As String = "") As DataTable
        ' AppSettings supplies the connection string and also writes the error log in the Catch
        ' block.
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        Dim oDataTable As New DataTable
        Dim strSQLQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' Slno numbers rows by creation date, oldest first. Missing amounts read as 0, except
            ' Actualamount, which falls back to Pkn_Amount when it is null. Dates come back as
            ' dd/MM/yyyy text, not as date values.
            strSQLQuery = "Select Row_Number() Over (Order By Patient_Packagedetl.Crt_Date Asc) Slno," _
                         & " Patient_Packagedetl.Ip_No,Patient_Packagedetl.Pt_No,Patient_Packagedetl.Pk_Code," _
                         & " Initcap(Packagemaster.Pkc_Desc) Pkc_Desc,Nvl(Patient_Packagedetl.Pkn_Amount,0) Amount," _
                         & " To_Char(Patient_Packagedetl.St_Date,'dd/MM/yyyy') Stdate," _
                         & " To_Char(Patient_Packagedetl.End_Date,'dd/MM/yyyy') Enddate," _
                         & " Patient_Packagedetl.Pkg_Duration Duration,Nvl(Patient_Packagedetl.Pkn_Appamount,0) Appamount," _
                         & "Pkc_Adjpccode Pc_Code, Nvl(Patient_Packagedetl.Pkn_Actualamount,Patient_Packagedetl.Pkn_Amount) Actualamount," _
                         & "Nvl(Patient_Packagedetl.Pkn_Discountper,0) Discountper  ,Packagemaster.PKC_INCLUDEMEDICINE,Packagemaster.PKC_INCLUDEPROCEDURE" _
                         & " From Patient_Packagedetl,Packagemaster" _
                         & " Where Patient_Packagedetl.Pk_Code = Packagemaster.Pk_Code" _
                         & " And Patient_Packagedetl.Ip_No = ? "
            ' OLE DB binds "?" markers by position, not by name, so this ipNo value must be added
            ' before any later parameter. A Nothing ipNo binds as an empty string.
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))

            If sFrom = "DB" Then
                ' This filter adds no placeholder, so the parameter order is unchanged.
                strSQLQuery += " And Nvl(Patient_Packagedetl.Pkn_Appamount,0) > 0"
            End If

            If pkCode <> "" Then
                ' The second placeholder comes right after the ipNo marker, so pkCode is added
                ' second. For example, ipNo "I1" with pkCode "P1" binds "I1" and then "P1".
                strSQLQuery += " And Patient_Packagedetl.Pk_Code = ? "
                oOleDbCommand.Parameters.AddWithValue("?", pkCode)
            End If

            If sMode = "C" Then
                ' The filtered query becomes a subquery and its text is kept as it is, so the
                ' parameters already added still line up. The outer Nvl makes an admission with no
                ' matching packages return a single row with Amount 0, not an empty table.
                strSQLQuery = "Select Nvl(Sum(Nvl(Appamount,0)),0) Amount From ( " & strSQLQuery & " ) "
            End If

            oOleDbCommand.CommandText = strSQLQuery
            ' Load consumes the reader into the DataTable before the Using block disposes the
            ' reader.
            Using readerSet As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(readerSet)
            End Using
            oOleDbConnection.Close()
            Return oDataTable
        Catch Exception As Exception
            ' Logs the declaring type, method name, exception message and request URL through
            ' AppSettings. The caller then receives Nothing, so callers must check for Nothing
            ' before using the table.
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Exception.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing
        Finally
            ' Runs on both success and failure, so the connection is released even when Open or
            ' ExecuteReader throws. Close in the Try block only covers the success path.
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Totals the package-linked charges for admission ipNo from five sources, each tagged in
    ''' Trans: SVR for services, IPV for visits, BIL for bills, PHY for pharmacy and SUG for
    ''' surgery. Only rows carrying a package code count, and cancelled rows are excluded. Without
    ''' pkCode it returns one row per package with summed Net, Gross and Tax. With pkCode it returns
    ''' that package's totals split by source and category.
    ''' </summary>
    Public Function GetPackageBillingAmountDetails(ByVal ipNo As String, Optional ByVal pkCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        Dim oDataTable As New DataTable
        Dim strSQLQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection


            ' The outer column list has to match the final Group By added at the end. The
            ' per-source and per-category columns are selected only when the result is later
            ' grouped by Trans, Pc_Code and Pcc_Desc.
            If pkCode <> "" Then
                strSQLQuery = "Select Trans,Pc_Code,Pcc_Desc,Sum(Net) Net,Sum(Gross) Gross,Sum(Tax) Tax,Pk_Code From ( "
            Else
                strSQLQuery = "Select Sum(Net) Net,Sum(Gross) Gross,Sum(Tax) Tax,Pk_Code From ( "
            End If

            ' Service lines have Gross equal to quantity times rate and Net equal to Gross less
            ' the discount amount. For example, quantity 3 at rate 50 with discount 20 gives Gross
            ' 150 and Net 130. Tax adds its two components, reading nulls as 0.
            strSQLQuery += "Select 'SVR' Trans,Procategory.Pc_Code,Pcc_Desc,(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Patservice.Svn_Disamt,0) Net, "
            strSQLQuery += "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Gross, (Nvl(Svn_Tottaxch,0) + Nvl(Svn_Tottaxcr,0)) Tax,Pk_Code "
            strSQLQuery += "From Patservice,Prodescription,Progroup,Procategory "
            strSQLQuery += "Where Patservice.Pd_Code = Prodescription.Pd_Code "
            strSQLQuery += "And Prodescription.Pg_Code = Progroup.Pg_Code "
            strSQLQuery += "And Progroup.Pc_Code = Procategory.Pc_Code "
            strSQLQuery += "And Patservice.Ip_No = ? "
            ' Parameter 1 of 15 fixed placeholders. Every later AddWithValue must follow the
            ' textual order of the "?" markers, or values would bind to the wrong columns.
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "And Patservice.Pk_Code Is Not Null "
            ' Wrapping the cancel flag in Nvl makes a null flag count as not cancelled, so only
            ' rows explicitly marked otherwise drop out.
            strSQLQuery += "And Nvl(Patservice.Svc_Cancel,'N') = 'N' "
            strSQLQuery += "Union All "
            ' A visit row is a single charge, so Gross is the rate alone and Net is the rate less
            ' the discount.
            strSQLQuery += "Select 'IPV' Trans,Procategory.Pc_Code,Pcc_Desc,Nvl(Vsn_Rate,0) - Nvl(Vsn_Disamt,0) Net,Nvl(Vsn_Rate,0) Gross, "
            strSQLQuery += "Nvl(Vsn_Tottaxch,0) + Nvl(Vsn_Tottaxcr,0) Tax,Pk_Code "
            strSQLQuery += "From Patvisit,Procategory,Ipparam "
            ' The visit category is read from the Ipparam row for the current session's HoCode, so
            ' every visit row is reported under that one configured category.
            strSQLQuery += "Where Procategory.Pc_Code = Ipparam.Ipc_Vscode "
            strSQLQuery += "And Ipparam.Mh_Code = ? "
            ' Parameter 2 is the session HoCode, which is why this data layer needs an active
            ' HttpContext with a session. A missing session value binds as an empty string.
            oOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            strSQLQuery += "And Patvisit.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "And Patvisit.Pk_Code Is Not Null "
            strSQLQuery += "And Nvl(Patvisit.Vsc_Cancel,'N') = 'N' "
            strSQLQuery += "Union All "
            ' Bill rows are first summed per package and category in the inner query, then merged
            ' with the other sources.
            strSQLQuery += "Select 'BIL' Trans,Pc_Code,Pcc_Desc,Sum(Net) Net,Sum(Gross) Gross,Sum(Tax) Tax,Pk_Code "
            strSQLQuery += "From ( "
            ' Only rows from inpatient bills (Bmc_Cacr = 'I') are counted. Billmast supplies the
            ' admission filter, and Billdetl supplies the package code.
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Billdetl.Bmd_Date Billdate,Billdetl.Bmc_Slno Billslno,Billdetl.Bmc_Cnt Billcnt, "
            strSQLQuery += "Billdetl.Bm_No Billno,Initcap(Prodescription.Pdc_Desc) Item,Billdetl.Pd_Code Itemcode, Nvl(Billdetl.Pdn_Qty,0) Qty, "
            strSQLQuery += "Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Gross, Nvl(Billdetl.Bmn_Disamt,0) Discount, "
            strSQLQuery += "(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0) Net, "
            strSQLQuery += "Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0) Tax,Billdetl.Pk_Code "
            strSQLQuery += "From Billmast,Billdetl,Prodescription,Progroup,Procategory "
            strSQLQuery += "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno "
            strSQLQuery += "And Billdetl.Pd_Code = Prodescription.Pd_Code "
            strSQLQuery += "And Prodescription.Pg_Code = Progroup.Pg_Code "
            strSQLQuery += "And Progroup.Pc_Code = Procategory.Pc_Code "
            strSQLQuery += "And Billmast.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "And Billmast.Bmc_Cacr = 'I' "
            strSQLQuery += "And Billdetl.Pk_Code Is Not Null "
            strSQLQuery += "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            strSQLQuery += "Union All "
            ' Refund lines are joined back to their original bill line on bill serial, item code
            ' and count. Their package code is therefore the original line's Billdetl.Pk_Code.
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Billdetl.Bmd_Date Billdate,Billdetl.Bmc_Slno Billslno,Billdetl.Bmc_Cnt Billcnt, "
            strSQLQuery += "Billdetl.Bm_No Billno,Initcap(Prodescription.Pdc_Desc) Item,Refundbilldetl.Pd_Code Itemcode, Nvl(Refundbilldetl.Rfn_Qty,0) * -1 Qty, "
            ' Every refund figure is multiplied by -1, so summing with the bill lines nets them
            ' out. For example, a bill line of 2 at 100 with discount 10 gives Net 190. Refunding
            ' 1 at 100 with discount 5 adds -95, leaving Net 95 and Gross 100.
            strSQLQuery += "(Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0)) * -1 Gross, Nvl(Refundbilldetl.Rfn_Disamt,0) * -1 Discount, "
            strSQLQuery += "((Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0)) - Nvl(Refundbilldetl.Rfn_Disamt,0)) * -1 Net, "
            strSQLQuery += "(Nvl(Refundbilldetl.Rfn_Tottaxch,0) + Nvl(Refundbilldetl.Rfn_Tottaxcr,0)) * -1 Tax,Billdetl.Pk_Code "
            strSQLQuery += "From Billmast,Billdetl,Refundbilldetl,Prodescription,Refundbillmast,Progroup,Procategory "
            strSQLQuery += "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno "
            strSQLQuery += "And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno "
            strSQLQuery += "And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno "
            strSQLQuery += "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code "
            strSQLQuery += "And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt "
            strSQLQuery += "And Prodescription.Pd_Code = Refundbilldetl.Pd_Code "
            strSQLQuery += "And Prodescription.Pg_Code = Progroup.Pg_Code "
            strSQLQuery += "And Progroup.Pc_Code = Procategory.Pc_Code "
            strSQLQuery += "And Billmast.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "And Billmast.Bmc_Cacr = 'I' "
            strSQLQuery += "And Refundbillmast.Rfc_Cacr = 'I' "
            strSQLQuery += "And Billdetl.Pk_Code Is Not Null "
            strSQLQuery += "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            strSQLQuery += "And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' ) "
            ' Collapses the bill lines and their refunds into one row per package and category
            ' before the outer grouping.
            strSQLQuery += "Group By Pk_Code,Pc_Code,Pcc_Desc "
            strSQLQuery += "Union All "
            strSQLQuery += "Select 'PHY' Trans,Pc_Code,Pcc_Desc,Sum(Net) Net,Sum(Gross) Gross,Sum(Tax) Tax,Pk_Code "
            strSQLQuery += "From ( "
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Pbilldetl.Bmd_Date Billdate,Pbilldetl.Bm_No Billno,Pbilldetl.Bmc_Slno Billslno, "
            strSQLQuery += "Pbilldetl.It_Code Itemcode,Pbilldetl.Itc_Doctype Doctype,Pbilldetl.Itc_Slno,Pbilldetl.Itc_Docno, "
            strSQLQuery += "Initcap(Meddesc.Itc_Desc) Item,Pbilldetl.Itc_Batchno Batchno,Nvl(Pbilldetl.Bdn_Qty,0) Qty, "
            ' Pharmacy lines store the amount already net of discount. Gross therefore adds the
            ' discount back, and Net is the stored amount itself.
            strSQLQuery += "Nvl(Pbilldetl.Bdn_Loose,0) Loose, Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0) Gross, "
            strSQLQuery += "Nvl(Pbilldetl.Bmn_Disamt,0) Discount, Nvl(Pbilldetl.Bdn_Amount,0) Net,Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0) Tax,Pk_Code "
            strSQLQuery += "From Pbillmast,Pbilldetl,Meddesc,Procategory,Ipparam "
            strSQLQuery += "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            strSQLQuery += "And Pbilldetl.It_Code = Meddesc.It_Code "
            ' Pharmacy charges are all reported under the category configured in Ipparam for the
            ' session HoCode.
            strSQLQuery += "And Procategory.Pc_Code = Ipparam.Ipc_Phcode "
            strSQLQuery += "And Ipparam.Mh_Code = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            strSQLQuery += "And Pbillmast.Bmc_Cacr = 'I' "
            strSQLQuery += "And Pbillmast.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "And Pbilldetl.Pk_Code Is Not Null "
            strSQLQuery += "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            strSQLQuery += "Union All "
            ' Medicine returns are matched to their pharmacy bill line on bill serial, item code,
            ' document number, document type and serial. Their package code comes from that line
            ' through the unqualified Pk_Code.
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Pbillmast.Bmd_Date Billdate,Pbillmast.Bm_No Billno,Mretdetl.Bmc_Slno Billslno, "
            strSQLQuery += "Mretdetl.It_Code Itemcode,Mretdetl.Itc_Doctype Doctype,Mretdetl.Itc_Slno,Mretdetl.Itc_Docno, "
            strSQLQuery += "Initcap(Meddesc.Itc_Desc) Item,Mretdetl.Itc_Batchno,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty,Nvl(Mretdetl.Mrn_Loose,0) * -1 Loose, "
            ' Return Gross is the returned amount and Net is that amount less the discount, both
            ' negated so the Group By below subtracts them from the sales.
            strSQLQuery += "Nvl(Mretdetl.Mrn_Amount,0) * -1 Gross,Nvl(Mretdetl.Mrn_Disamt,0) * -1 Discount, "
            strSQLQuery += "(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)) * -1 Net, "
            strSQLQuery += "(Nvl(Mrn_Tottaxch,0) + Nvl(Mrn_Tottaxcr,0)) * -1 Tax,Pk_Code "
            strSQLQuery += "From Mretdetl,Pbillmast,Pbilldetl,Meddesc,Procategory,Ipparam "
            strSQLQuery += "Where Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSQLQuery += "And Mretdetl.It_Code = Meddesc.It_Code "
            strSQLQuery += "And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno "
            strSQLQuery += "And Pbilldetl.It_Code = Mretdetl.It_Code "
            strSQLQuery += "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            strSQLQuery += "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            strSQLQuery += "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            strSQLQuery += "And Procategory.Pc_Code = Ipparam.Ipc_Phcode "
            strSQLQuery += "And Ipparam.Mh_Code = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            strSQLQuery += "And Pbillmast.Bmc_Cacr = 'I' "
            strSQLQuery += "And Mretdetl.Mrc_Cacr = 'I' "
            strSQLQuery += "And Pbillmast.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "And Pbilldetl.Pk_Code Is Not Null "
            strSQLQuery += "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            strSQLQuery += "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' ) "
            strSQLQuery += "Group By Pk_Code,Pc_Code,Pcc_Desc "
            strSQLQuery += "Union All "
            ' Surgery charges come from four sub-selects. The first two cover the operation and
            ' theatre charges, each under a category configured in Ipparam. The third covers other
            ' items priced through the product category tables. The fourth covers detail rows
            ' whose own Pc_Code gives the category.
            strSQLQuery += "Select 'SUG' Trans,Pc_Code,Pcc_Desc,Sum(Net) Net,Sum(Gross) Gross,Sum(Tax) Tax,Pk_Code "
            strSQLQuery += "From ( "
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno, "
            strSQLQuery += "Nvl(Srn_Operation,0) Gross, Nvl(Srn_Operdis,0), (Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)) Net, "
            strSQLQuery += "Nvl(Srn_Opertottaxch,0) + Nvl(Srn_Opertottaxcr,0) Tax,Patsurgery.Pk_Code "
            strSQLQuery += "From Patsurgery,Surmast,Procategory,Ipparam "
            strSQLQuery += "Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            strSQLQuery += "And Ipparam.Ipc_Oper = Procategory.Pc_Code "
            strSQLQuery += "And Ipparam.Mh_Code = ? "
            ' Parameters 10 and 11 are HoCode and ipNo, in the same order as the Mh_Code and Ip_No
            ' markers just above.
            oOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            strSQLQuery += "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            strSQLQuery += "And Patsurgery.Pk_Code Is Not Null "
            strSQLQuery += "And Patsurgery.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "Union All "
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno, "
            strSQLQuery += "Nvl(Srn_Theater,0) Gross,Nvl(Srn_Theardis,0) Discount, (Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)) Net, "
            strSQLQuery += "Nvl(Srn_Theattottaxch,0) + Nvl(Srn_Theattottaxcr,0) Tax,Patsurgery.Pk_Code "
            strSQLQuery += "From Patsurgery,Surmast,Procategory,Ipparam "
            strSQLQuery += "Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            strSQLQuery += "And Ipparam.Ipc_Ther = Procategory.Pc_Code "
            strSQLQuery += "And Ipparam.Mh_Code = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            strSQLQuery += "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            strSQLQuery += "And Patsurgery.Pk_Code Is Not Null "
            strSQLQuery += "And Patsurgery.Ip_No = ? "
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "Union All "
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno, "
            ' Like pharmacy, the other-item amount is treated as already net, so the discount is
            ' added back to get Gross.
            strSQLQuery += "Nvl(Patsurother.Pdn_Amount,0) + Nvl(Srn_Discount,0) Gross, Nvl(Srn_Discount,0) Discount,Nvl(Patsurother.Pdn_Amount,0) Net, "
            strSQLQuery += "Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tax,Patsurgery.Pk_Code "
            strSQLQuery += "From Patsurgery,Surmast,Patsurother,Prodescription,Progroup,Procategory "
            strSQLQuery += "Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            strSQLQuery += "And Patsurgery.Sr_Slno = Patsurother.Sr_Slno "
            strSQLQuery += "And Prodescription.Pd_Code = Patsurother.Pd_Code "
            strSQLQuery += "And Prodescription.Pg_Code = Progroup.Pg_Code "
            strSQLQuery += "And Progroup.Pc_Code = Procategory.Pc_Code "
            strSQLQuery += "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            strSQLQuery += "And Patsurgery.Pk_Code Is Not Null "
            strSQLQuery += "And Patsurgery.Ip_No = ? "
            ' The last two surgery sub-selects do not join Ipparam, so each binds only ipNo.
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "Union All "
            strSQLQuery += "Select Procategory.Pc_Code,Pcc_Desc,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno, "
            strSQLQuery += "Nvl(Srn_Amount,0) Gross, Nvl(Srn_Discount,0) Discount,Nvl(Srn_Amount,0) - Nvl(Srn_Discount,0) Net, "
            strSQLQuery += "Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tax,Patsurgery.Pk_Code "
            strSQLQuery += "From Patsurgery,Surmast,Patsurdetl,Procategory "
            strSQLQuery += "Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            strSQLQuery += "And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno "
            strSQLQuery += "And Patsurdetl.Pc_Code = Procategory.Pc_Code "
            strSQLQuery += "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            strSQLQuery += "And Patsurgery.Pk_Code Is Not Null "
            strSQLQuery += "And Patsurgery.Ip_No = ? ) "
            ' The closing parenthesis ends the surgery union, and the Group By after it totals
            ' surgery per package and category.
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            strSQLQuery += "Group By Pk_Code,Pc_Code,Pcc_Desc ) "

            If pkCode <> "" Then
                ' With a package code, the outer rows stay split by source and category. HAVING
                ' then keeps only the requested package, and its value is bound as the 16th
                ' parameter, after all 15 inner ones.
                strSQLQuery += "Group By Trans,Pk_Code,Pc_Code,Pcc_Desc "
                strSQLQuery += "Having Pk_Code Is Not Null "
                strSQLQuery += " And Pk_Code = ? "
                oOleDbCommand.Parameters.AddWithValue("?", pkCode)
            Else
                ' Without a package code, all sources merge into one total row per package. The
                ' Trans, Pc_Code and Pcc_Desc columns are absent here, matching the shorter select
                ' chosen at the top.
                strSQLQuery += "Group By Pk_Code "
            End If


            oOleDbCommand.CommandText = strSQLQuery
            Using readerSet As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(readerSet)
            End Using
            oOleDbConnection.Close()
            Return oDataTable
        Catch Exception As Exception
            ' Any failure, including a database error or a missing session, is logged here and
            ' reported to the caller only as Nothing.
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Exception.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the entitlement rows of package pkCode for one kind, chosen by sMode. ROM gives
    ''' rooms with number of days, SVR gives services, VST gives visits, BIL gives bill items, PHB
    ''' gives medicines and SUR gives surcharge codes. Each kind is joined to the patient's package
    ''' record for admission ipNo, so rows appear only when that admission holds the package. The
    ''' start and end dates come from the patient's package, as text.
    ''' </summary>
    Public Function GetPackageMasterDetails(ByVal pkCode As String, ByVal ipNo As String, ByVal sMode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        Dim oDataTable As New DataTable
        Dim strSQLQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' Each branch renames its item column to Pd_Code, except ROM and SUR, and its quantity
            ' column to Qty, except SUR, so callers can read most modes the same way. ROM uses
            ' Distinct to collapse duplicate room rows produced by the join.
            If sMode = "ROM" Then
                strSQLQuery = "Select Distinct Rt_Code,Pk_Noofday Qty,To_Char(St_Date,'dd/MM/yyyy') St_Date,To_Char(End_Date,'dd/MM/yyyy') End_Date From Packagedetail_Room,Patient_Packagedetl Where Packagedetail_Room.Pk_Code = Patient_Packagedetl.Pk_Code And Packagedetail_Room.Pk_Code = ? And Patient_Packagedetl.Ip_No = ?"
            ElseIf sMode = "SVR" Then
                strSQLQuery = "Select Pd_Code,Pkn_Qty Qty,To_Char(St_Date,'dd/MM/yyyy') St_Date,To_Char(End_Date,'dd/MM/yyyy') End_Date From Packagedetail_Service,Patient_Packagedetl Where Packagedetail_Service.Pk_Code = Patient_Packagedetl.Pk_Code And Packagedetail_Service.Pk_Code = ? And Patient_Packagedetl.Ip_No = ?"
            ElseIf sMode = "VST" Then
                strSQLQuery = "Select Vs_Code Pd_Code,Pk_Noofvisit Qty,To_Char(St_Date,'dd/MM/yyyy') St_Date,To_Char(End_Date,'dd/MM/yyyy') End_Date From Packagedetail_Ipvisit,Patient_Packagedetl Where Packagedetail_Ipvisit.Pk_Code = Patient_Packagedetl.Pk_Code And Packagedetail_Ipvisit.Pk_Code = ? And Patient_Packagedetl.Ip_No = ?"
            ElseIf sMode = "BIL" Then
                strSQLQuery = "Select Pd_Code,Pkn_Qty Qty,To_Char(St_Date,'dd/MM/yyyy') St_Date,To_Char(End_Date,'dd/MM/yyyy') End_Date From Packagedetail_Op,Patient_Packagedetl Where Packagedetail_Op.Pk_Code = Patient_Packagedetl.Pk_Code And Packagedetail_Op.Pk_Code = ? And Patient_Packagedetl.Ip_No = ?"
            ElseIf sMode = "PHB" Then
                strSQLQuery = "Select It_Code Pd_Code,Itn_Qty Qty,To_Char(St_Date,'dd/MM/yyyy') St_Date,To_Char(End_Date,'dd/MM/yyyy') End_Date From Packagedetail_Medicine,Patient_Packagedetl Where Packagedetail_Medicine.Pk_Code = Patient_Packagedetl.Pk_Code And Packagedetail_Medicine.Pk_Code = ? And Patient_Packagedetl.Ip_No = ?"
            ElseIf sMode = "SUR" Then
                ' SUR returns no Qty column, so callers reading Qty must not use this mode.
                strSQLQuery = "Select Sr_Code,To_Char(St_Date,'dd/MM/yyyy') St_Date,To_Char(End_Date,'dd/MM/yyyy') End_Date From Packagedetail_Surcharge,Patient_Packagedetl Where Packagedetail_Surcharge.Pk_Code = Patient_Packagedetl.Pk_Code And Packagedetail_Surcharge.Pk_Code = ? And Patient_Packagedetl.Ip_No = ?"
            End If
            ' Every query above has exactly two markers, package code first and admission number
            ' second, so one binding pair serves all modes. If sMode matches no branch, the
            ' command text stays empty, execution throws, and the method returns Nothing.
            oOleDbCommand.Parameters.AddWithValue("?", If(pkCode, ""))
            oOleDbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            oOleDbCommand.CommandText = strSQLQuery
            Using readerSet As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(readerSet)
            End Using
            ' The table holds the rows loaded before the connection closes. Dispose in Finally
            ' then releases the connection and command objects.
            oOleDbConnection.Close()
            Return oDataTable
        Catch Exception As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Exception.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            ' Nothing signals a failure, including an unrecognised sMode. An admission without the
            ' package yields an empty table instead.
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try


    End Function

End Class
