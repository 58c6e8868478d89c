' Reads inpatient package contents, room-rent tax slabs, uncollected pastry credit bills and
' split-bill totals, checks package date overlaps, and calls database routines for bill conversion
' and IP number lookup, all through OleDb against an Oracle-style database. Each method is
' independent: it builds its own connection from AppSettings, sets positional "?" parameters in
' the order their placeholders appear in the SQL text, and fills a DataTable or reads one scalar.
' GET_PASTRYDATA alone connects through GetConnectionStringPastry. On failure every method logs
' through SaveTextToFile, reading HttpContext.Current.Request, so each expects to run inside a web
' request. Most then return Nothing, False or "", while GetOverlappedPackages rethrows.
Imports System
Imports System.Data
Imports System.Math
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.CustomExceptions
Imports Cylaza.Sysatro.CAS.CustomExceptionExtensions



Partial Public Class IpDischargeBillDAL

#Region "[INP BILLING]"


    ''' <summary>
    ''' Returns one row per component of package pkCode, built as a Union All of six branches: room,
    ''' visit, surgery, service, billing and pharmacy. Room and visit rows are limited to Pk_Status
    ''' 'Y'; the other four branches take every detail row for the package. Returns Nothing on
    ''' failure, so callers must test for Nothing rather than for an empty table.
    ''' </summary>
    Public Function GetPackageDataDetails(ByVal pkCode As String) As DataTable

        Dim appSettingLib As New AppSettings
        Dim cnClsPaymentDAL As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmdClsPaymentDAL As New OleDb.OleDbCommand
        Dim dtPackageDataDetails As New DataTable
        Dim strSql As String = ""
        Try
            cnClsPaymentDAL.ConnectionString = appSettingLib.GetConnectionString
            cnClsPaymentDAL.Open()

            cmdClsPaymentDAL.Connection = cnClsPaymentDAL

            ' Union All matches columns by position, so every branch must yield the same seven
            ' columns in this order: Type, Desc1, Desc2, Qty, Loose, Include, pd_code. Surgery
            ' rows always have Qty 1, and only pharmacy rows carry a non-zero Loose. Include is
            ' fixed at 'Y' except for billing and pharmacy, which take PACKAGEMASTER's procedure
            ' and medicine flags.
            strSql = "Select 'Room Details' Type,Initcap(Rtc_Desc) Desc1,Initcap(Rcc_Desc) Desc2,Pk_Noofday Qty,0 Loose,'Y' Include,roomtype.rt_code pd_code " & _
                        " From Roomtype,Roomcategory,Packagedetail_Room" & _
                        " Where Roomtype.Rt_Code = Packagedetail_Room.Rt_Code And Roomcategory.Rc_Code = Packagedetail_Room.Rc_Code" & _
                        " And Packagedetail_Room.Pk_Code = ? And packagedetail_Room.Pk_Status = 'Y'" & _
                        " Union All" & _
                        " Select 'Visit Details' Type,Initcap(Vsc_Desc) Desc1,'' Desc2,Pk_Noofvisit Qty,0 Loose,'Y' Include,visitype.vs_code pd_code " & _
                        " From Packagedetail_Ipvisit,Visitype" & _
                        " Where Packagedetail_Ipvisit.Vs_Code = Visitype.Vs_Code And Packagedetail_Ipvisit.Pk_Code = ? And Packagedetail_Ipvisit.Pk_Status = 'Y'" & _
                        " Union All" & _
                        " Select 'Surgery Details' Type,Initcap(Src_Desc) Desc1,'' Desc2,1 Qty,0 Loose,'Y' Include,surmast.sr_code pd_code " & _
                        " From Packagedetail_Surcharge,Surmast" & _
                        " Where Packagedetail_Surcharge.Sr_Code = Surmast.Sr_Code And Packagedetail_Surcharge.Pk_Code = ?" & _
                        " Union All" & _
                        " Select 'Service Details' Type,Initcap(Pdc_Desc) Desc1,'' Desc2,Pkn_Qty Qty,0 Loose,'Y' Include,prodescription.pd_code pd_code" & _
                        " From Packagedetail_Service,Prodescription" & _
                        " Where Packagedetail_Service.Pd_Code = Prodescription.Pd_Code And Packagedetail_Service.Pk_Code = ?" & _
                         " Union All" & _
                         " Select 'Billing Details' Type,Initcap(Pdc_Desc) Desc1,'' Desc2,Pkn_Qty Qty,0 Loose, PACKAGEMASTER.PKC_INCLUDEPROCEDURE Include, prodescription.pd_code pd_code " & _
                        " From Packagedetail_Op,Prodescription,PACKAGEMASTER " & _
                        " Where Packagedetail_Op.Pd_Code = Prodescription.Pd_Code And  " & _
                        " Packagedetail_Op.Pk_Code = PACKAGEMASTER.Pk_Code And" & _
                        " Packagedetail_Op.Pk_Code = ?" & _
                        " Union All" & _
                        " Select 'Pharmacy Details' Type,Initcap(Itc_Desc) Desc1,'' Desc2, Packagedetail_Medicine.Itn_Qty Qty,Packagedetail_Medicine.Itn_Loose Loose, PACKAGEMASTER.PKC_INCLUDEMEDICINE Include,meddesc.it_code pd_code " & _
                        " From Packagedetail_Medicine,Meddesc,PACKAGEMASTER " & _
                        " Where Packagedetail_Medicine.It_Code = Meddesc.It_Code And Packagedetail_Medicine.Pk_Code = PACKAGEMASTER.Pk_Code " & _
                        " And Packagedetail_Medicine.Pk_Code = ?"

            cmdClsPaymentDAL.CommandText = strSql
            ' OleDb binds "?" markers by position, so six identical values are added, one per
            ' branch. Adding or removing a branch requires changing this count to match. A Nothing
            ' pkCode is sent as an empty string.
            For paramIndex As Integer = 1 To 6
                cmdClsPaymentDAL.Parameters.AddWithValue("?", If(pkCode, ""))
            Next
            Using dr = cmdClsPaymentDAL.ExecuteReader
                ' Load takes the DataTable's column names from the SQL aliases, so callers read
                ' columns such as "Type" and "Include".
                dtPackageDataDetails.Load(dr)
            End Using

            cnClsPaymentDAL.Close()

            Return dtPackageDataDetails

        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClsPaymentDAL.Dispose()
            cnClsPaymentDAL.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the text "True" when no Patient_Packagedetl row for ipNo overlaps stDate to endDate,
    ''' and "False" otherwise. Take a stored range of 01/03 to 10/03. A new range of 05/03 to 15/03
    ''' has its start inside that range, so the count is 1 and the result is "False". A range of
    ''' 11/03 to 12/03 meets none of the three tests and gives "True". A range of 28/02 to 12/03
    ''' encloses the stored one and gives "False".
    ''' </summary>
    Public Function GetOverlappedPackages(ByVal ipNo As String, ByVal stDate As Date, ByVal endDate As Date) As String

        Dim appSettingLib As New AppSettings
        Dim cnClsPaymentDAL As New OleDb.OleDbConnection
        Dim cmdClsPaymentDAL As New OleDb.OleDbCommand
        Dim countInst As Integer
        Dim strSql As String = ""
        Dim objClsLogin As New ClassDbFunctions

        Try
            cnClsPaymentDAL.ConnectionString = appSettingLib.GetConnectionString
            cnClsPaymentDAL.Open()

            cmdClsPaymentDAL.Connection = cnClsPaymentDAL

            ' Both dates are written with the invariant culture in the same dd/MM/yyyy mask
            ' that To_Date reads, so the server's date settings do not change the parse. Time
            ' of day is dropped. A row counts when stDate or endDate lies inside its St_Date
            ' to End_Date range, or when that range lies inside stDate to endDate, bounds
            ' included.
            strSql = "Select Count(*) From Patient_Packagedetl Where ((To_Date('" & stDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') >= St_Date And To_Date('" & stDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') <= End_Date)" & _
            " Or (To_Date('" & endDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') >= St_Date And To_Date('" & endDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') <= End_Date)" & _
            " Or (St_Date >= To_Date('" & stDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') And End_Date <= To_Date('" & endDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')))" & _
            " And Ip_No = ? "


            cmdClsPaymentDAL.CommandText = strSql
            cmdClsPaymentDAL.Parameters.AddWithValue("?", If(ipNo, ""))

            ' Count(*) always returns exactly one non-null number, which is converted implicitly
            ' to Integer.
            countInst = cmdClsPaymentDAL.ExecuteScalar

            ' The result is a string, not a Boolean, so callers must compare the text "True" or
            ' "False".
            If countInst > 0 Then
                Return "False"
            Else
                Return "True"
            End If

        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods here, this one rethrows after logging, wrapping the error
            ' with the original as InnerException, so callers must catch it.
            Throw New Exception("Failed ", ex)
        Finally
            cnClsPaymentDAL.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns each Roomrenttax_Slab row whose amount band contains dAmount, joined to Tax, with
    ''' tax code, split percentage and sale percentage. Both bounds are inclusive, so with bands
    ''' 0–5000 and 5000–10000 an amount of 5000 returns two rows. A null bound reads as 0, so a band
    ''' with no upper bound matches only amounts of 0 or less. Returns Nothing on failure.
    ''' </summary>
    Public Function GetSlabDetails(ByVal dAmount As Double) As DataTable
        Dim appSettingLib As New AppSettings
        Dim cmdClsIPDirectDAL As New OleDbCommand
        Dim cnClsIPDirectDAL As New OleDbConnection
        Dim strSql As String = ""
        Dim dtResult As New DataTable

        Try

            cnClsIPDirectDAL.ConnectionString = appSettingLib.GetConnectionString
            cnClsIPDirectDAL.Open()

            cmdClsIPDirectDAL.Connection = cnClsIPDirectDAL

            ' The amount is written into the SQL text with the invariant culture, so the decimal
            ' separator is always a period whatever the thread culture. For example, 1234.5
            ' becomes "1234.5", not "1234,5".
            strSql = "Select Rsc_Txcode,Rsn_Taxsplitper,Txn_Salper From Roomrenttax_Slab,Tax Where Tax.Tx_Code = Roomrenttax_Slab.Rsc_Txcode And ((" & dAmount.ToString(CultureInfo.InvariantCulture) & " >= Nvl(Rsn_amountfrom,0) And " & dAmount.ToString(CultureInfo.InvariantCulture) & " <= Nvl(Rsn_Amountto,0))) "

            cmdClsIPDirectDAL.CommandText = strSql

            Using dr = cmdClsIPDirectDAL.ExecuteReader
                dtResult.Load(dr)
            End Using

            cnClsIPDirectDAL.Close()

            Return dtResult

        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClsIPDirectDAL.Dispose()
            cnClsIPDirectDAL.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs PROC_BILLCONVERSION for the IP number and reports True when the block finishes. Any
    ''' exception is logged and turned into False, so the caller gets no error detail.
    ''' </summary>
    Public Function SaveCoveredAllProcedures(ByVal sIpno As String) As Boolean

        Dim appSettingLib As New AppSettings
        Dim cnPackageDAL As New OleDb.OleDbConnection
        Dim cmdPackageDAL As New OleDb.OleDbCommand
        Dim objClsLogin As New ClassDbFunctions
        Dim strSql = ""

        Try

            cnPackageDAL.ConnectionString = appSettingLib.GetConnectionString
            cnPackageDAL.Open()

            cmdPackageDAL.Connection = cnPackageDAL

            ' The procedure call and the COMMIT run in one anonymous PL/SQL block, so its changes
            ' are committed in the same round trip without an OleDbTransaction. If the call raises
            ' an error, the block stops before reaching the COMMIT.
            strSql = "BEGIN "
            strSql = strSql & " PROC_BILLCONVERSION (?);"
            strSql = strSql & " COMMIT; "
            strSql = strSql & " END;"

            cmdPackageDAL.CommandText = strSql
            cmdPackageDAL.Parameters.AddWithValue("?", If(sIpno, ""))

            cmdPackageDAL.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cnPackageDAL.Close()
        End Try

    End Function

    ''' <summary>
    ''' Totals the uncollected, uncancelled 'PT' pay-type PSBILLHDR bills for one IP number. It uses
    ''' the separate pastry connection string. The aggregate has no GROUP BY, so exactly one row
    ''' always comes back, with zeros when nothing matches. GROSS is credit plus discount, and
    ''' NetAmount, PTPAY and NONINSURD all equal the credit total. For bills with credit 900 and
    ''' discount 100, and credit 500 and discount 0, the row holds GROSS 1500, DISCOUNT 100 and
    ''' NetAmount 1400. Copay, tax and split columns are fixed at 0 and Pk_code is empty, giving the
    ''' same column shape as other bill summary rows.
    ''' </summary>
    Public Function GET_PASTRYDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable

        Dim appSettingLib As New AppSettings
        Dim cnClassSplitDischargeDAL As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmdClassSplitDischargeDAL As New OleDb.OleDbCommand
        Dim dtGetPastryData As New DataTable
        Dim strSql As String = ""

        Try
            cnClassSplitDischargeDAL.ConnectionString = appSettingLib.GetConnectionStringPastry
            cnClassSplitDischargeDAL.Open()
            cmdClassSplitDischargeDAL.Connection = cnClassSplitDischargeDAL

            strSql = strSql & "SELECT NVL(SUM(NVL(PSBILLHDR.creditamount,0)+NVL(PSBILLHDR.DISCAMOUNT,0)) ,0)GROSS, "
            strSql = strSql & "  NVL(SUM(NVL(PSBILLHDR.DISCAMOUNT,0)),0) DISCOUNT, "
            strSql = strSql & "  NVL(SUM(NVL(PSBILLHDR.creditamount,0)),0) NetAmount, "
            strSql = strSql & "  NVL(SUM(NVL(PSBILLHDR.creditamount,0)),0) PTPAY, "
            strSql = strSql & "  NVL(SUM(NVL(PSBILLHDR.creditamount,0)),0) NONINSURD, "
            strSql = strSql & "  0 COPAY, "
            strSql = strSql & "  0 TAXINSCH, "
            strSql = strSql & "  0 TAXINSCR, "
            strSql = strSql & "  0 TAXNONINSCH, "
            strSql = strSql & "  0 TAXNONINSCR, "
            strSql = strSql & "  0 SPLIT1CH,0 SPLIT2CH, "
            strSql = strSql & "  0 SPLIT1CR,0 SPLIT2CR, "
            strSql = strSql & "  0 TAXCH,0 TAXCR,'' Pk_code "
            strSql = strSql & " FROM PSBILLHDR "
            strSql = strSql & "WHERE  PSBILLHDR.IP_NO               = ? "
            strSql = strSql & "AND PSBILLHDR.paytype='PT' and nvl(PSBILLHDR.cancelled,'N')='N' AND collected='N' "
            ' The IP number is bound before the optional filter text is appended, matching the
            ' first "?" in the statement. Any slno parameters then follow in order.
            cmdClassSplitDischargeDAL.Parameters.AddWithValue("?", If(ipno, ""))

            If dmcSlno <> "" Then
                ' Nvl(dmc_slno, x) = x accepts bills carrying this serial and also bills with no
                ' serial yet. With dmcSlno "D1", a null row becomes "D1" and matches, while a "D2"
                ' row does not. Both markers take the same value.
                strSql = strSql & "AND NVL (PSBILLHDR.dmc_slno, ?) = ? "
                cmdClassSplitDischargeDAL.Parameters.AddWithValue("?", dmcSlno)
                cmdClassSplitDischargeDAL.Parameters.AddWithValue("?", dmcSlno)
            Else
                ' Without a serial, only bills whose dmc_slno is null, or a single space, are
                ' counted.
                strSql = strSql + "AND NVL (PSBILLHDR.dmc_slno, ' ') = ' ' "
            End If

            ' CommandText is set only after the conditional clause has been appended, so the text
            ' and the parameter list agree.
            cmdClassSplitDischargeDAL.CommandText = strSql

            Using dr = cmdClassSplitDischargeDAL.ExecuteReader
                dtGetPastryData.Load(dr)
            End Using

            cnClassSplitDischargeDAL.Close()

            Return dtGetPastryData

        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClassSplitDischargeDAL.Dispose()
            cnClassSplitDischargeDAL.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds per-bill totals for discharge serial dmcSlno from five sources: pharmacy bills,
    ''' pharmacy returns, patient services, service bills and room rent. Rows are grouped by
    ''' Billtype, bill day, bill number and serial, with summed Discount, Gross, Ptpay and Net.
    ''' Returns Nothing on failure.
    ''' </summary>
    Public Function GetSplitBillDetails(ByVal dmcSlno As String) As DataTable

        Dim appSettingLib As New AppSettings
        Dim objConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand

        Dim dtResult As New DataTable
        Dim strSql As String = ""
        Dim pc_Code As String
        Dim dtProgroup As New DataTable
        Dim isPc_Code As String
        Dim isCnt As Integer
        Try
            objConn.ConnectionString = appSettingLib.GetConnectionString
            objConn.Open()
            cmd.Connection = objConn

            ' This query text is run once by itself and then embedded as the IN subquery of the
            ' three service and room branches. Those rows are therefore limited to the product
            ' categories of the two diet product codes configured in Dietparam.
            isPc_Code = "Select Pc_Code "
            isPc_Code = isPc_Code & "From ( "
            isPc_Code = isPc_Code & "Select Progroup.Pc_Code "
            isPc_Code = isPc_Code & "From Dietparam,Progroup,Prodescription "
            isPc_Code = isPc_Code & "Where Dietparam.Dpc_Ptdietpdcode = Prodescription.Pd_Code "
            isPc_Code = isPc_Code & "And Prodescription.Pg_Code = Progroup.Pg_Code "
            isPc_Code = isPc_Code & "Union All "
            isPc_Code = isPc_Code & "Select Progroup.Pc_Code "
            isPc_Code = isPc_Code & "From Dietparam,Progroup,Prodescription "
            isPc_Code = isPc_Code & "Where Dietparam.Dpc_Bystanddietpdcode = Prodescription.Pd_Code "
            isPc_Code = isPc_Code & "And Prodescription.Pg_Code = Progroup.Pg_Code) "
            cmd.CommandText = isPc_Code
            Using objDr = cmd.ExecuteReader
                dtProgroup.Load(objDr)
            End Using
            If dtProgroup.Rows.Count > 0 Then
                For isCnt = 0 To dtProgroup.Rows.Count - 1
                    pc_Code = CType(IIf(IsDBNull(dtProgroup.Rows(isCnt)("Pc_Code")), "", dtProgroup.Rows(isCnt)("Pc_Code")), String)
                Next

            End If

            ' The outer query groups the union. Trunc drops the time of day, so all items of one
            ' bill on one day sum into a single row. Order By 1,2,3 sorts by Billtype, date, then
            ' Bmc_Slno, so 'PB' rows come before 'SV' rows.
            strSql = "Select Billtype,Trunc(Bmd_Date) Bmd_Date,Bmc_Slno,Bm_No,Sum(Discount) Discount,Sum(Gross) Gross,Sum(Ptpay) Ptpay,Sum(Net) Net From ("
            strSql = strSql & "Select 'PB' Billtype,Pbillmast.Bmc_Slno,Pbillmast.Bmd_Date,Pbillmast.Bm_No,Nvl(Pbilldetl.Bmn_Disamt,0) Discount,"
            strSql = strSql & "Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0) Gross,Nvl(Pbilldetl.Bdn_Amount,0) Net, "
            ' When Rpc_Scheme is 'N' or null the patient pays the full amount; otherwise the
            ' copayment column is used. For an amount of 1000 with copayment 200, Ptpay is 200
            ' under a scheme and 1000 without one.
            strSql = strSql & "Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),Nvl(Pbilldetl.Rpn_Copayment,0)) Ptpay, "
            ' Pharmacy rows take their Pc_Code from Ipparam for the session's HoCode. This scalar
            ' subquery must return at most one row.
            strSql = strSql & "(Select Ipc_Phcode From Ipparam "
            strSql = strSql & "Where Mh_Code = ?) Pc_Code "
            strSql = strSql & "From Pbillmast,Pbilldetl "
            strSql = strSql & "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            strSql = strSql & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            strSql = strSql & "And Pbillmast.Bmc_Cacr = 'I' "
            strSql = strSql & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
            strSql = strSql & "And Pbillmast.Dmc_Slno = ? "

            strSql = strSql & "Union All "
            ' Return rows contribute nothing to Gross, Net or Discount. Their Ptpay is negated,
            ' and they share the bill's serial, date and number, so they fall into the same group
            ' as the bill. For example, a 1000 bill with 300 returned shows Ptpay 700.
            strSql = strSql & "Select 'PB' Billtype,Pbillmast.Bmc_Slno,Pbillmast.Bmd_Date,Pbillmast.Bm_No,0 Discount,"
            strSql = strSql & "0 Gross,0 Net, "
            strSql = strSql & "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Nvl(Mretdetl.Rpn_Rtcopayment,0)) * -1 Ptpay, "
            strSql = strSql & "(Select Ipc_Phcode From Ipparam "
            strSql = strSql & "Where Mh_Code = ?) Pc_Code "
            strSql = strSql & "From Pbillmast,Pbilldetl,Mretdetl "
            strSql = strSql & "Where Pbillmast.Bmc_Slno          = Mretdetl.Bmc_Slno "
            strSql = strSql & "And Pbilldetl.Bmc_Slno            = Mretdetl.Bmc_Slno "
            strSql = strSql & "And Pbilldetl.It_Code             = Mretdetl.It_Code "
            strSql = strSql & "And Pbilldetl.Itc_Docno           = Mretdetl.Itc_Docno "
            strSql = strSql & "And Pbilldetl.Itc_Doctype         = Mretdetl.Itc_Doctype "
            strSql = strSql & "And Pbilldetl.Itc_Slno            = Mretdetl.Itc_Slno "
            strSql = strSql & "And Mretdetl.Mrc_Cacr             = 'I' "
            strSql = strSql & "And Nvl(Mretdetl.Mrc_Cancel,'N')  = 'N' "
            strSql = strSql & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            strSql = strSql & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
            strSql = strSql & "And Pbillmast.Dmc_Slno = ? "

            strSql = strSql & "Union All "
            ' Gross is qty × rate and Net is Gross minus discount. For qty 2, rate 150 and
            ' discount 20, Gross is 300 and Net is 280.
            strSql = strSql & "Select 'SV' Billtype,Patservice.Sv_Slno Bmc_Slno,Svd_Date,Patservice.Svc_No Bm_No,(Nvl(Svn_Disamt,0)) Discount, (Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Gross, "
            strSql = strSql & "(((Nvl(Patservice.Svn_Rate,0) * Nvl(Patservice.Svn_Qty,0) - Nvl(Svn_Disamt,0)))) Net, "
            strSql = strSql & "(Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),Nvl(Patservice.Ip_Copayment,0))) Ptpay,Progroup.Pc_Code "
            strSql = strSql & "From Patservice,Prodescription,Progroup "
            strSql = strSql & "Where Patservice.Pd_Code = Prodescription.Pd_Code "
            strSql = strSql & "And Progroup.Pg_Code = Prodescription.Pg_Code "
            strSql = strSql & "And Nvl(Svc_Cancel,'N') = 'N' "
            strSql = strSql & "And Nvl(Patservice.Pk_Code,'N') = 'N' "
            strSql = strSql & "And Dmc_Slno = ? "
            strSql = strSql & "And Progroup.Pc_Code In (" & isPc_Code & ") "

            strSql = strSql & "Union All "
            strSql = strSql & "Select 'SV' Billtype,Billmast.Bmc_Slno,Billmast.Bmd_Date,Billmast.Bm_No,(Nvl(Billdetl.Bmn_Disamt,0)) Discount, "
            strSql = strSql & " (Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) Gross,  "
            strSql = strSql & "(((Nvl(Billdetl.Pdn_Rate,0) * Nvl(Billdetl.Pdn_Qty,0) - Nvl(Billdetl.Bmn_Disamt,0)) )) Net, "
            strSql = strSql & " Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0)) Ptpay, "
            strSql = strSql & " Progroup.Pc_Code "
            strSql = strSql & "From Billdetl,Billmast,Progroup,Prodescription "
            strSql = strSql & "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno "
            strSql = strSql & "And Billdetl.Pd_Code = Prodescription.Pd_Code "
            strSql = strSql & "And Prodescription.Pg_Code = Progroup.Pg_Code "
            ' Service bill lines are taken when they carry no package code, or when both the line
            ' and its bill master carry one.
            strSql = strSql & "And (Nvl(Billdetl.Pk_Code,'N') = 'N' "
            strSql = strSql & "Or (Billdetl.Pk_Code Is Not Null "
            strSql = strSql & "And Billmast.Pk_Code Is Not Null)) "
            strSql = strSql & "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            strSql = strSql & "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' "
            strSql = strSql & "And Progroup.Pc_Code In (" & isPc_Code & ") "
            strSql = strSql & "And Billmast.Dmc_Slno = ? "

            strSql = strSql & "Union All "
            ' Room rent rows use the discharge serial as Bmc_Slno, the occupancy date as the bill
            ' date and no bill number. Rows whose days × amount is not above 0 are dropped.
            strSql = strSql & "Select 'SV' Billtype,Disrmrentdetl.Dmc_Slno,Rmall.Rmd_Occupdate Bmd_Date,Null Bm_No, "
            strSql = strSql & "Nvl(Disrmrentdetl.Rdn_Disamt,0) Discount, "
            strSql = strSql & "Nvl(Disrmrentdetl.Rdn_Days,0) * Nvl(Disrmrentdetl.Rdn_Amount,0) Gross, "
            strSql = strSql & "(Nvl(Disrmrentdetl.Rdn_Days,0) * Nvl(Disrmrentdetl.Rdn_Amount,0)) - Nvl(Disrmrentdetl.Rdn_Disamt,0) Net, "
            strSql = strSql & "Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) - Nvl(Rdn_Disamt,0),Nvl(Rdn_Copayamt,0)) Ptpay, "
            strSql = strSql & "Disrmrentdetl.Pc_Code "
            strSql = strSql & "From Disrmrentdetl,Rmall "
            strSql = strSql & "Where Rmall.Rm_Slno = Disrmrentdetl.Rm_Slno "
            strSql = strSql & "And Rmall.Ip_No = Disrmrentdetl.Ip_No "
            strSql = strSql & "And Rmall.Rmc_Occupby = Disrmrentdetl.Rmc_Occupby "
            strSql = strSql & "And Nvl(Rmall.Pk_Code,'N') = 'N' "
            strSql = strSql & "And Disrmrentdetl.Pc_Code In (" & isPc_Code & ") "
            strSql = strSql & "And Disrmrentdetl.Dmc_Slno = ? "
            strSql = strSql & "And (Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) > 0 "
            strSql = strSql & ") Group By Billtype,Trunc(Bmd_Date),Bm_No,Bmc_Slno "
            strSql = strSql & "Order By 1,2,3 "
            cmd.CommandText = strSql
            ' Seven markers in text order: HoCode, slno, HoCode, then slno four times. The
            ' embedded diet subquery contains no markers, so it does not shift these positions. A
            ' missing session HoCode binds as an empty string.
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            cmd.Parameters.AddWithValue("?", If(dmcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            cmd.Parameters.AddWithValue("?", If(dmcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(dmcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(dmcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(dmcSlno, ""))
            Using objDr = cmd.ExecuteReader
                dtResult.Load(objDr)
            End Using
            objConn.Close()
            Return dtResult
        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the value of the database function FIND_IPNO for the patient code and MhCode.
    ''' Selecting from dual always yields one row. A null result cannot convert to String, so it is
    ''' caught here, and like any other failure it returns an empty string.
    ''' </summary>
    Public Function FindInPatientNo(ByVal PatientCode As String, ByVal MhCode As String) As String

        Dim appSettingLib As New AppSettings
        Dim cnPackageDAL As New OleDb.OleDbConnection
        Dim cmdPackageDAL As New OleDb.OleDbCommand
        Dim cmdResult As String
        Dim strSql As String = ""

        Try

            cnPackageDAL.ConnectionString = appSettingLib.GetConnectionString
            cnPackageDAL.Open()

            cmdPackageDAL.Connection = cnPackageDAL

            strSql = " select FIND_IPNO(?,?) from dual "

            cmdPackageDAL.CommandText = strSql
            cmdPackageDAL.Parameters.AddWithValue("?", If(PatientCode, ""))
            cmdPackageDAL.Parameters.AddWithValue("?", If(MhCode, ""))

            cmdResult = cmdPackageDAL.ExecuteScalar

            Return cmdResult

        Catch ex As Exception
            appSettingLib.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmdPackageDAL.Dispose()
            cnPackageDAL.Dispose()
        End Try
    End Function

#End Region


End Class
