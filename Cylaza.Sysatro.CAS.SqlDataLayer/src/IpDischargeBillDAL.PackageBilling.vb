' Reads and writes an inpatient's package-billing data over OleDb, using Oracle SQL (Nvl, To_Date,
' Initcap, Sysdate, (+) outer joins). GetPackageBillingDetails chooses one of five query shapes by
' a mode code, binds the IP number to every "?" placeholder, can add an inclusive date range, and
' loads the rows into a DataTable; on any error it logs and returns Nothing.
' SavePatientPackageDetails works inside one transaction: it sets the admission's package flag,
' inserts or updates each package row (backing up the old row first), then backs up and deletes
' stored packages missing from the list. On error it rolls back, logs and rethrows. Each method
' opens its own connection from AppSettings.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IpDischargeBillDAL
    ''' <summary>
    ''' Returns billable lines for one IP number, chosen by sMode: "SVR" services, "VST" visits,
    ''' "BIL" bills less refunds, "PHB" pharmacy bills less returns, "SUR" surgery charges. Any
    ''' other mode leaves the SQL empty, so ExecuteReader throws and the method returns Nothing. The
    ''' date range applies only to SVR, BIL and PHB. It is used only when both dates differ from the
    ''' default #12:00:00 AM#; if only one date is set, no date filter is added.
    ''' </summary>
    Public Function GetPackageBillingDetails(ByVal ipNo As String, ByVal sMode As String, Optional ByVal dFdte As Date = #12:00:00 AM#, Optional ByVal dTdte As Date = #12:00:00 AM#) As DataTable
        Dim ObjAppSettings As New AppSettings()
        Dim strSql As String
        Dim ConnObj As New OleDbConnection()
        Dim Objcmd As New OleDbCommand()
        Dim dTable As New DataTable()
        Dim objdbfn As New ClassDbFunctions()
        strSql = ""
        Try
            ConnObj.ConnectionString = ObjAppSettings.GetConnectionString()
            ConnObj.Open()
            Objcmd.Connection = ConnObj
            If sMode = "SVR" Then
                ' Joins each service to its product, group and category. Nvl(Svc_Cancel,'N') = 'N'
                ' keeps rows whose cancel flag is null as well as 'N'.
                strSql = "Select To_Char(Patservice.Svd_Date,'dd/MM/yyyy') Billdate,Patservice.Sv_Slno Billslno,Patservice.Svc_No Billno, " & _
                "Patservice.Pd_Code Itemcode,Initcap(Prodescription.Pdc_Desc) Item, Nvl(Patservice.Svn_Qty,0) Qty,Nvl(Patservice.Svn_Rate,0) Rate, " & _
                "Nvl(Patservice.Svn_Disamt,0) Discount,Pk_Code ,Initcap(Progroup.PGC_DESC) Progroup,Initcap(Procategory.PCC_DESC) Category " & _
                "From Patservice,Prodescription ,Progroup ,Procategory  " & _
                "Where Patservice.Pd_Code = Prodescription.Pd_Code And Patservice.Ip_No = ? " & _
                "And Nvl(Patservice.Svc_Cancel,'N') = 'N' " & _
                "And  Prodescription.PG_CODE = Progroup.PG_CODE And Progroup.PC_CODE = Procategory.PC_CODE "
                ' OleDb binds parameters by position, not by name, so one AddWithValue is needed
                ' for each "?" in the order the placeholders appear. A null ipNo is sent as an
                ' empty string.
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                ' The bounds are written into the SQL as text from GetDateString and cover whole
                ' days. With a from date of the 5th and a to date of the 7th, the range runs from
                ' the 5th at 00:00:00 to the 7th at 23:59:59. The filter must be added before the
                ' Order By that follows.
                If dFdte <> #12:00:00 AM# And dTdte <> #12:00:00 AM# Then
                    strSql = strSql & "And Patservice.Svd_Date >= To_Date('" & objdbfn.GetDateString(dFdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSql = strSql & "And Patservice.Svd_Date <= To_Date('" & objdbfn.GetDateString(dTdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' Trunc drops the time of day, so rows from the same day sort by bill number and
                ' then item, with the newest day first.
                strSql = strSql & "Order By Trunc(Patservice.Svd_Date) desc,Billno,Item "
            ElseIf sMode = "VST" Then
                ' Visit rows carry Net = rate minus discount, for example 500 - 50 = 450. This
                ' mode ignores the date arguments.
                strSql = "Select To_Char(Patvisit.Vsd_Date,'dd/MM/yyyy') Billdate,Patvisit.Vs_Slno Billslno, " & _
                "Visitype.Vs_Code Itemcode,Initcap(Visitype.Vsc_Desc) Visittype,Initcap(Doctor.Doc_Name) Doctor, Nvl(Vsn_Rate,0) Gross,Nvl(Vsn_Disamt,0) Discount,Nvl(Vsn_Rate,0) - Nvl(Vsn_Disamt,0) Net,Pk_Code " & _
                "From Patvisit,Visitype,Doctor " & _
                "Where Patvisit.Vs_Code = Visitype.Vs_Code And Patvisit.Do_Code = Doctor.Do_Code " & _
                "And Patvisit.Ip_No = ? " & _
                "And Nvl(Patvisit.Vsc_Cancel,'N') = 'N' " & _
                "Order By Trunc(Patvisit.Vsd_Date) desc,Billslno,Visittype "
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
            ElseIf sMode = "BIL" Then
                ' The inner query unions bill lines with their refund lines. Refund quantities and
                ' amounts are multiplied by -1 and take the bill line's date, serial, count and
                ' number, so both fall into one group and the sums give the net. Example: 3 sold
                ' at 100 with 30 discount gives Net 270; 1 refunded at 100 with 10 discount gives
                ' -90; the group shows Qty 2 and Net 180.
                strSql = "Select To_Char(Billdate,'dd/MM/yyyy') Billdate,Billno,Billslno,Billcnt,Item,Itemcode,Pk_Code, Sum(Qty) Qty,Sum(Rate) Rate,Sum(Discount) Discount, Sum(Net) Net ,Category,Progroup" & _
                " From ( " & _
                "Select Billdetl.Bmd_Date Billdate,Billdetl.Bmc_Slno Billslno,Billdetl.Bmc_Cnt Billcnt, Billdetl.Bm_No Billno,Initcap(Prodescription.Pdc_Desc) Item,Billdetl.Pd_Code Itemcode, " & _
                "Nvl(Billdetl.Pdn_Qty,0) Qty,Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Gross, Nvl(Billdetl.Pdn_Rate,0) Rate,Nvl(Billdetl.Bmn_Disamt,0) Discount, " & _
                "(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0) Net,Billdetl.Pk_Code   ,Initcap(Progroup.PGC_DESC) Progroup,Initcap(Procategory.PCC_DESC) Category   " & _
                "From Billmast,Billdetl,Prodescription ,Progroup ,Procategory " & _
                "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Billmast.Ip_No = ? " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code  " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code  " & _
                "And Billmast.Bmc_Cacr = 'I' " & _
                "Union All " & _
                "Select Billdetl.Bmd_Date Billdate,Billdetl.Bmc_Slno Billslno,Billdetl.Bmc_Cnt Billcnt, Billdetl.Bm_No Billno,Initcap(Prodescription.Pdc_Desc) Item,Refundbilldetl.Pd_Code Itemcode, " & _
                "Nvl(Refundbilldetl.Rfn_Qty,0) * -1 Qty,Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0) * -1 Gross, Nvl(Refundbilldetl.Pdn_Rate,0) Rate,Nvl(Refundbilldetl.Rfn_Disamt,0) * -1 Discount, " & _
                "((Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0)) - Nvl(Refundbilldetl.Rfn_Disamt,0)) * -1 Net,Billdetl.Pk_Code  ,Initcap(Progroup.PGC_DESC) Progroup,Initcap(Procategory.PCC_DESC) Category   " & _
                "From Billmast,Billdetl,Refundbilldetl,Prodescription ,Progroup ,Procategory  " & _
                "Where Billmast.Bmc_Slno =Billdetl.Bmc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno " & _
                "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt " & _
                "And Prodescription.Pd_Code = Refundbilldetl.Pd_Code " & _
                "And Billmast.Ip_No = ? " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code  " & _
                " And Billmast.Bmc_Cacr = 'I' ) Bil "
                ' Two placeholders, one in each union branch, so the IP number is bound twice.
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                ' The derived table Bil has no outer Where yet, so the filter begins with Where.
                ' It tests the raw Billdate before grouping.
                If dFdte <> #12:00:00 AM# And dTdte <> #12:00:00 AM# Then
                    strSql = strSql & "Where Billdate >= To_Date('" & objdbfn.GetDateString(dFdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSql = strSql & "And Billdate <= To_Date('" & objdbfn.GetDateString(dTdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' Rows are grouped on the day as text, which merges lines from the same day
                ' whatever their time. The Order By turns that text back into a date so the sort
                ' is by date. Sorted as text, "31/..." would land above "01/..." of the following
                ' month.
                strSql = strSql & "Group By To_Char(Billdate,'dd/MM/yyyy'),Billno,Billslno,Billcnt,Itemcode,Item,Pk_Code,Progroup,Category Order By To_Date(To_Char(Bil.Billdate,'dd/MM/yyyy'),'dd/MM/yyyy') desc,Billno,Item"
            ElseIf sMode = "PHB" Then
                ' Pharmacy bill lines are unioned with medicine returns, which are negated. The
                ' drug-request tables and Pharmacy are outer-joined with (+), so lines without a
                ' request or pharmacy still appear and OnAdvice falls back to 'N'. On the sale
                ' side, Gross adds the discount back onto the stored amount: amount 90 with
                ' discount 10 gives Gross 100 and Net 90.
                strSql = "Select To_Char(Billdate,'dd/MM/yyyy') Billdate,Billno,Billslno,Itemcode,Item,Batchno, " & _
                "Doctype,Itc_Slno,Itc_Docno,Pk_Code,Sum(Qty) Qty,Sum(Loose) Loose, Sum(Gross) Gross,Sum(Discount) Discount,Sum(Net) Net,Category ,OnAdvice,Phc_Name" & _
                " From ( " & _
                "Select Pbilldetl.Bmd_Date Billdate,Pbilldetl.Bm_No Billno,Pbilldetl.Bmc_Slno Billslno, " & _
                "Pbilldetl.It_Code Itemcode,Pbilldetl.Itc_Doctype Doctype,Pbilldetl.Itc_Slno,Pbilldetl.Itc_Docno, " & _
                "Initcap(Meddesc.Itc_Desc) Item,Pbilldetl.Itc_Batchno Batchno,Nvl(Pbilldetl.Bdn_Qty,0) Qty,Nvl(Pbilldetl.Bdn_Loose,0) Loose, " & _
                "Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0) Gross,Nvl(Pbilldetl.Bmn_Disamt,0) Discount, " & _
                "Nvl(Pbilldetl.Bdn_Amount,0) Net,Pk_Code ,initcap(Medcategory.Mcc_Desc) Category    " & _
                ",NVL(patdrgreqmst.DRC_DISCHARGEADVICE,'N') OnAdvice,Initcap(Phc_Name) Phc_Name " & _
                "From Pbillmast,Pbilldetl,Meddesc,Medcategory  , patdrgbilldet ,patdrgreqmst,Pharmacy " & _
                "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Ou_Code = Pharmacy.Ou_Code(+) " & _
                "And Pbilldetl.It_Code = Meddesc.It_Code And Pbillmast.Ip_No = ?  " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                "And Meddesc.Mc_Code = Medcategory.Mc_Code  " & _
                "And  Pbilldetl.BMC_SLNO = patdrgbilldet.BMC_SLNO(+)  " & _
                " And patdrgbilldet.DR_SLNO = patdrgreqmst.DR_SLNO(+) " & _
                " And Pbilldetl.It_Code  = PATDRGBILLDET.IT_CODE(+) " & _
                "And Pbillmast.Bmc_Cacr = 'I'" & _
                "Union All " & _
                "Select Pbillmast.Bmd_Date Billdate,Pbillmast.Bm_No Billno,Mretdetl.Bmc_Slno Billslno, " & _
                "Mretdetl.It_Code Itemcode,Mretdetl.Itc_Doctype Doctype,Mretdetl.Itc_Slno,Mretdetl.Itc_Docno, " & _
                "Initcap(Meddesc.Itc_Desc) Item,Mretdetl.Itc_Batchno,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty,Nvl(Mretdetl.Mrn_Loose,0) * -1 Loose, " & _
                "Nvl(Mretdetl.Mrn_Amount,0) * -1 Gross,Nvl(Mretdetl.Mrn_Disamt,0) * -1 Discount, " & _
                "(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)) * -1 Net,Pk_Code,initcap(Medcategory.Mcc_Desc) Category  ,NVL(patdrgreqmst.DRC_DISCHARGEADVICE,'N') OnAdvice,Initcap(Phc_Name) Phc_Name " & _
                "From Mretdetl,Pbillmast,Pbilldetl,Meddesc,Medcategory , patdrgbilldet ,patdrgreqmst,Pharmacy  " & _
                "Where Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno And Pbillmast.Ou_Code = Pharmacy.Ou_Code(+) " & _
                "And Mretdetl.It_Code = Meddesc.It_Code And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno " & _
                "And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno " & _
                "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno " & _
                "And Pbillmast.Ip_No = ? And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' " & _
                "And Meddesc.Mc_Code = Medcategory.Mc_Code And Pbilldetl.BMC_SLNO = patdrgbilldet.BMC_SLNO(+) " & _
                "And patdrgbilldet.DR_SLNO = patdrgreqmst.DR_SLNO(+)  " & _
                "And Pbilldetl.It_Code  = PATDRGBILLDET.IT_CODE(+) " & _
                "And Pbillmast.Bmc_Cacr = 'I') Phb "
                ' Two placeholders, one in each union branch.
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                ' Same whole-day filter as in BIL, applied to the derived table Phb.
                If dFdte <> #12:00:00 AM# And dTdte <> #12:00:00 AM# Then
                    strSql = strSql & "Where Billdate >= To_Date('" & objdbfn.GetDateString(dFdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSql = strSql & "And Billdate <= To_Date('" & objdbfn.GetDateString(dTdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' Sorts by pharmacy name first, then newest date, bill number and item.
                strSql = strSql & " Group By To_Char(Billdate,'dd/MM/yyyy'),Billno,Billslno,Itemcode,Item,Batchno,Doctype,Itc_Slno,Itc_Docno,Pk_Code,Category,onAdvice,Phc_Name Order By Phc_Name,To_Date(To_Char(Phb.Billdate,'dd/MM/yyyy'),'dd/MM/yyyy') desc,Billno,Item "
            ElseIf sMode = "SUR" Then
                ' Three branches gather a surgery's charges by serial: operation plus theatre
                ' fees, other charges from Patsurother, and detail charges from Patsurdetl.
                ' Grouping totals them. Example: 1000 + 500 with discounts 100 + 50 gives Gross
                ' 1500 and Net 1350; adding another charge of amount 200 with discount 20 (Gross
                ' 220) makes Gross 1720, Discount 170 and Net 1550.
                strSql = "Select Sr_Code,To_Char(Billdate,'dd/MM/yyyy') Billdate,Billslno,Surgery,Pk_Code,Sum(Gross) Gross,Sum(Discount) Discount, Sum(Net) Net " & _
                "From ( " & _
                "Select Patsurgery.Sr_Code,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno," & _
                "Nvl(Srn_Operation,0) + Nvl(Srn_Theater,0) Gross, " & _
                "Nvl(Srn_Operdis,0) + Nvl(Srn_Theardis,0) Discount, " & _
                "(Nvl(Srn_Operation,0) + Nvl(Srn_Theater,0)) - (Nvl(Srn_Operdis,0) + Nvl(Srn_Theardis,0)) Net,Patsurgery.Pk_Code " & _
                "From Patsurgery,Surmast Where Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Patsurgery.Ip_No = ? " & _
                "Union All " & _
                "Select Patsurgery.Sr_Code,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno," & _
                "Nvl(Pdn_Amount,0) + Nvl(Srn_Discount,0) Gross, " & _
                "Nvl(Srn_Discount,0) Discount,Nvl(Pdn_Amount,0) Net,Patsurgery.Pk_Code " & _
                "From Patsurgery,Surmast,Patsurother Where Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                "And Patsurgery.Sr_Slno = Patsurother.Sr_Slno And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Patsurgery.Ip_No = ? " & _
                "Union All " & _
                "Select Patsurgery.Sr_Code,Patsurgery.Srd_Date Billdate,Initcap(Src_Desc) Surgery,Patsurgery.Sr_Slno Billslno," & _
                "Nvl(Srn_Amount,0) Gross, " & _
                "Nvl(Srn_Discount,0) Discount,Nvl(Srn_Amount,0) - Nvl(Srn_Discount,0) Net,Patsurgery.Pk_Code " & _
                "From Patsurgery,Surmast,Patsurdetl Where Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                "And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Patsurgery.Ip_No = ? " & _
                ") Sur Group By Sr_Code,To_Char(Billdate,'dd/MM/yyyy'),Surgery,Billslno,Pk_Code Order By To_Date(To_Char(Sur.Billdate,'dd/MM/yyyy'),'dd/MM/yyyy') desc,Billslno,Surgery "
                ' Three placeholders, one in each branch of the surgery union.
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
            End If
            Objcmd.CommandText = strSql
            ' Load reads every row into the table. Using closes the reader before the connection
            ' is closed.
            Using dr As OleDbDataReader = Objcmd.ExecuteReader()
                dTable.Load(dr)
            End Using
            ConnObj.Close()
            Return dTable
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, which exists only while a web
            ' request is being served.
            ObjAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because failures are not rethrown here.
            Return Nothing
        Finally
            ' Runs on success and on failure, so the command and connection are always released.
            Objcmd.Dispose()
            ConnObj.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the full package list for an admission in one transaction and returns "True" on
    ''' success. Each row is matched on its own Ipno and Pkcode. The admission flag and the removal
    ''' of missing packages use the ipNo argument, so the two are expected to agree. An empty list
    ''' sets the flag to 'N' and backs up and deletes every stored package for ipNo.
    ''' </summary>
    Public Function SavePatientPackageDetails(ByVal _ListPackage As List(Of PatientPackageDto), Optional ByVal ipNo As String = "") As String
        Dim ObjAppSettings As New AppSettings()
        Dim strSql As String
        Dim ConnObj As New OleDbConnection()
        Dim ECLTrans As OleDbTransaction
        Dim Objcmd As New OleDbCommand()
        Dim objdbfn As New ClassDbFunctions()
        Dim RecCount As Integer
        Dim strSno As String
        Dim strMessage As String
        Dim lstCodes As New List(Of String)()
        strSql = ""
        strSno = ""
        Try
            ConnObj.ConnectionString = ObjAppSettings.GetConnectionString()
            ConnObj.Open()
            Objcmd.Connection = ConnObj
            ' A command on a connection with an open transaction must have that transaction
            ' assigned, or OleDb refuses to execute it.
            ECLTrans = ConnObj.BeginTransaction
            Objcmd.Transaction = ECLTrans
            ' Pkc_Status becomes 'N' when no packages are sent and 'Y' otherwise.
            If _ListPackage.Count = 0 Then
                strSql = "Update Ipadmiss Set Pkc_Status = 'N' Where Ip_No = ? "
                Objcmd.CommandText = strSql
                Objcmd.Parameters.Clear()
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                Objcmd.ExecuteNonQuery()
            Else
                strSql = "Update Ipadmiss Set Pkc_Status = 'Y' Where Ip_No = ? "
                Objcmd.CommandText = strSql
                Objcmd.Parameters.Clear()
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                Objcmd.ExecuteNonQuery()
            End If
            For Each _package As PatientPackageDto In _ListPackage
                Dim blockdetail As PatientPackageDto
                blockdetail = _package
                ' Builds one placeholder per package, for example "?,?,?" for three packages.
                ' lstCodes collects the matching codes in the same order, so the Not In lists
                ' below can bind them by position.
                strSno = strSno & IIf(strSno = "", "?", ",?")
                lstCodes.Add(If(blockdetail.Pkcode, ""))
                ' Checks whether this IP number and package code already have a row, to choose
                ' between insert and update.
                strSql = "Select Nvl(Count(*),0) From Patient_Packagedetl Where Ip_No = ? And Pk_Code = ? "
                Objcmd.CommandText = strSql
                Objcmd.Parameters.Clear()
                Objcmd.Parameters.AddWithValue("?", If(blockdetail.Ipno, ""))
                Objcmd.Parameters.AddWithValue("?", If(blockdetail.Pkcode, ""))
                RecCount = Objcmd.ExecuteScalar()
                If RecCount = 0 Then
                    ' Start and end dates are written as invariant "dd/MM/yyyy" text and parsed
                    ' with the same mask, so the server's culture does not change them. The
                    ' creating user comes from the session's "UserCode".
                    strSql = "Insert Into Patient_Packagedetl (Ip_No,Pt_No,Pk_Code,St_Date,End_Date,Pkg_Duration,Us_Code,Crt_Date,Pkn_Amount) " & _
                    "Values(?,?,?, " & _
                    "to_date('" & blockdetail.StartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), " & _
                    "to_date('" & blockdetail.EndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), " & _
                    "?,?,Sysdate,?)"
                    Objcmd.CommandText = strSql
                    Objcmd.Parameters.Clear()
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Ipno, ""))
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Ptno, ""))
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Pkcode, ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(blockdetail.Duration), ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("UserCode")), ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(blockdetail.PknAmount), ""))
                    ' New rows store only Pkn_Amount. Pkn_Actualamount and Pkn_Discountper are
                    ' written only by the update path.
                    Objcmd.ExecuteNonQuery()
                Else
                    ' Copies the existing row into the backup table before it is changed. The copy
                    ' must run before the update, or the backup would hold the new values.
                    strSql = "Insert Into Patient_Packagedetl_Backup (Ip_No,Pt_No,Pk_Code,St_Date,End_Date,Pkg_Duration,Us_Code,Crt_Date,Pkn_Amount,Edit_Us_Code,Edd_Date) " & _
                    "(Select Ip_No,Pt_No,Pk_Code,St_Date,End_Date,Pkg_Duration,Us_Code,Crt_Date,Pkn_Amount,Edit_Us_Code,Edd_Date From Patient_Packagedetl " & _
                    "Where Ip_No = ? And Pk_Code = ?)"
                    Objcmd.CommandText = strSql
                    Objcmd.Parameters.Clear()
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Ipno, ""))
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Pkcode, ""))
                    Objcmd.ExecuteNonQuery()
                    ' Overwrites the dates, duration, amounts and discount percent, and stamps the
                    ' editing user and Edd_Date.
                    strSql = "Update Patient_Packagedetl Set St_Date = to_date('" & blockdetail.StartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), " & _
                    "End_Date = to_date('" & blockdetail.EndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), " & _
                    "Pkg_Duration = ?,Edit_Us_Code = ?,Pkn_Amount = ?, " & _
                    "Pkn_Actualamount = ?,Pkn_Discountper = ?, " & _
                    "Edd_Date = Sysdate Where Ip_No = ? And Pk_Code = ? "
                    Objcmd.CommandText = strSql
                    Objcmd.Parameters.Clear()
                    Objcmd.Parameters.AddWithValue("?", If(CStr(blockdetail.Duration), ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("UserCode")), ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(blockdetail.PknAmount), ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(blockdetail.ActPknAmount), ""))
                    Objcmd.Parameters.AddWithValue("?", If(CStr(blockdetail.DiscountPer), ""))
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Ipno, ""))
                    Objcmd.Parameters.AddWithValue("?", If(blockdetail.Pkcode, ""))
                    Objcmd.ExecuteNonQuery()
                End If
                blockdetail = Nothing
            Next
            ' Counts stored packages for ipNo whose codes were not submitted. For example, if A, B
            ' and C are stored and A and C are sent, the count is 1 (B). With an empty list, no
            ' Not In is added and every row for ipNo is counted.
            strSql = "Select Count(*) From Patient_Packagedetl Where Ip_No = ? "
            If strSno <> "" Then
                strSql = strSql & " And Pk_Code Not In (" & strSno & ")"
            End If
            Objcmd.CommandText = strSql
            Objcmd.Parameters.Clear()
            ' ipNo binds first and the codes follow in list order, matching the placeholder order
            ' in the SQL.
            Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
            For Each strCode As String In lstCodes
                Objcmd.Parameters.AddWithValue("?", strCode)
            Next
            RecCount = Objcmd.ExecuteScalar()
            If RecCount <> 0 Then
                ' Backs up the rows about to be deleted. Unlike the backup made before an update,
                ' this copy does not include Pkn_Amount.
                strSql = "Insert Into Patient_Packagedetl_Backup (Ip_No,Pt_No,Pk_Code,St_Date,End_Date,Pkg_Duration,Us_Code,Crt_Date,Edit_Us_Code,Edd_Date) " & _
                        "(Select Ip_No,Pt_No,Pk_Code,St_Date,End_Date,Pkg_Duration,Us_Code,Crt_Date,Edit_Us_Code,Edd_Date From Patient_Packagedetl " & _
                        "Where Ip_No = ? "
                If strSno <> "" Then
                    strSql = strSql & " And Pk_Code Not In (" & strSno & ") "
                End If
                ' Closes the subquery parenthesis after the optional Not In clause.
                strSql = strSql & " )"
                Objcmd.CommandText = strSql
                Objcmd.Parameters.Clear()
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                For Each strCode As String In lstCodes
                    Objcmd.Parameters.AddWithValue("?", strCode)
                Next
                Objcmd.ExecuteNonQuery()
                ' Uses the same filter and bindings as the backup, so the deleted rows are the
                ' ones just copied, within the same transaction.
                strSql = "Delete From Patient_Packagedetl " & _
                    "Where Ip_No = ? "
                If strSno <> "" Then
                    strSql = strSql & " And Pk_Code Not In (" & strSno & ")"
                End If
                Objcmd.CommandText = strSql
                Objcmd.Parameters.Clear()
                Objcmd.Parameters.AddWithValue("?", If(ipNo, ""))
                For Each strCode As String In lstCodes
                    Objcmd.Parameters.AddWithValue("?", strCode)
                Next
                Objcmd.ExecuteNonQuery()
            End If
            ' Commits only after the flag, the upserts, the backups and the deletes have all
            ' succeeded.
            ECLTrans.Commit()
            ConnObj.Close()
            strMessage = "True"
            Return strMessage
        Catch ex1 As Exception
            ' ECLTrans is still Nothing if the failure happened before BeginTransaction. Otherwise
            ' the rollback undoes every change made in this call.
            If ECLTrans IsNot Nothing Then ECLTrans.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex1.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex1, "", "")
            ' Unlike the read method, failures reach the caller, wrapped with the original
            ' exception as the inner exception.
            Throw New Exception("Failed ", ex1)
        Finally
            ConnObj.Close()
        End Try
    End Function

End Class
