' Reads the figures an inpatient discharge bill needs from an Oracle database through OLE DB:
' room-rent days, main surgeries up to a date, the other charges and procedure categories of one
' surgery, the admission's insurance and scheme rows, and lists of active schemes and customers.
' Each method opens its own connection from AppSettings.GetConnectionString and builds SQL with
' positional ? placeholders, adding parameters in the same order the placeholders appear. It then
' loads the result into a DataTable or reads a scalar. On any exception a method logs through
' AppSettings.SaveTextToFile with the current request's raw URL and returns Nothing, so callers
' test for Nothing. The Finally blocks dispose the command and connection on every path.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.SqlDataLayer.CommonDB
Imports System.Globalization
Imports System.Web
Partial Public Class IpDischargeBillDAL
#Region "Get details for Bill"

    ''' <summary>
    ''' Gets the room-day count from the database function F_GETROOMDAYS and returns it as a string.
    ''' NVL turns a null function result into '0', and sResult starts at "0", so a DBNull scalar
    ''' also yields "0". The four arguments are bound by position in the order rmslno, occcupby,
    ''' ipno, mhcode, which must match the function's argument order. Null arguments are sent as
    ''' empty strings.
    ''' </summary>
    Public Function GetPatientRommRentDays(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String) As String
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim sResult As String = "0"
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSQL = " SELECT  NVL(F_GETROOMDAYS(? ,? ,?,?),'0')  FROM DUAL "
            oCommand.Parameters.AddWithValue("rmslno", If(rmslno, ""))
            oCommand.Parameters.AddWithValue("occcupby", If(occcupby, ""))
            oCommand.Parameters.AddWithValue("ipno", If(ipno, ""))
            oCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            oCommand.CommandText = sSQL
            ' ExecuteScalar runs here for the DBNull test and again on the next line for the
            ' value, each time with the same query and parameters.
            If Not IsDBNull(oCommand.ExecuteScalar()) Then
                sResult = CStr(oCommand.ExecuteScalar())
            End If

            Return sResult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing rather than "0" on failure, so a caller cannot treat every result as
            ' a number.
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' To Get the Patient MainSurgery(Increment Main Surgeryies only) in Surmast
    ''' </summary>
    ''' <param name="ipno">Requested Patients IpNo</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>A Datatable</remarks>

    Public Function GetMainSurgeryDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal dmcSlno As String = "") As DataTable
        ' Lists the non-cancelled Patsurgery rows of one admission (ipno and mhcode) dated on or
        ' before fromdate, each with its Surmast description. Amount is operation plus theatre
        ' charge minus both discounts, so operation 5000, theatre 1000 and discounts 300 and 200
        ' give 5500. Tottax adds the operation and theatre tax columns. The copay and discount
        ' columns are also returned one by one, with nulls shown as 0. Each Sr_Slno returned can
        ' be passed as srslno to GetOtherSurgery and GetSurgeryProcedureDetails.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSQL = "SELECT Sr_Slno, "
            sSQL = sSQL & "    Srd_Date, "
            sSQL = sSQL & "    Surmast.Src_Desc, "
            ' NVL on every term stops Amount from becoming null when one charge or discount is
            ' missing. Without it, a null theatre discount would blank the whole amount.
            sSQL = sSQL & "    ((NVL(Srn_Operation,0) + NVL(Srn_Theater,0)) - (NVL(Srn_Operdis,0)+NVL(Srn_Theardis,0))) Amount, "
            sSQL = sSQL & "    NVL(Srn_Opercopayamt,0) Srn_Opercopayamt, "
            sSQL = sSQL & "    NVL(Srn_Thercopayamt,0) Srn_Thercopayamt, "
            sSQL = sSQL & "    NVL(Srn_Operdis,0) Srn_Operdis, "
            sSQL = sSQL & "    NVL(Srn_Theardis,0) Srn_Theardis, "
            sSQL = sSQL & "    NVL(Srn_Opertottax,0) + NVL(Srn_Theattottax,0) Tottax "
            sSQL = sSQL & "  FROM Patsurgery, "
            sSQL = sSQL & "    Surmast "
            ' The (+) marks an Oracle outer join, so a surgery with no Surmast row is still
            ' listed, with a null Src_Desc.
            sSQL = sSQL & "  WHERE Patsurgery.Sr_Code          = Surmast.Sr_Code(+) "
            sSQL = sSQL & "  AND Patsurgery.Src_Cancel        IS NULL "
            ' With a dmcSlno, Nvl(Dmc_Slno, ?) = ? matches rows whose Dmc_Slno equals it and also
            ' rows where Dmc_Slno is null, because a null is replaced by that same value. For
            ' dmcSlno "7", rows with 7 or null pass and a row with 8 does not. Each ? needs its
            ' own parameter, and both are added before the mhcode and ipno parameters to keep
            ' positional order.
            If dmcSlno <> "" Then
                sSQL = sSQL & "And Nvl(Patsurgery.Dmc_Slno, ?) = ? "
                oCommand.Parameters.AddWithValue("dmcSlno1", dmcSlno)
                oCommand.Parameters.AddWithValue("dmcSlno2", dmcSlno)
            Else
                ' Without a dmcSlno, only rows whose Dmc_Slno is null or a single space pass.
                sSQL = sSQL & "And Nvl(Patsurgery.Dmc_Slno, ' ') = ' ' "
            End If
            ' The date goes into the SQL as text rather than as a parameter. InvariantCulture with
            ' dd/MM/yyyy matches the To_Date mask whatever the server culture, and the 23:59:59
            ' suffix keeps surgeries from any time on fromdate itself, such as one at 18:00.
            sSQL = sSQL & "  AND Patsurgery.Srd_Date   <= To_Date('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' This placeholder comes after the optional dmcSlno ones and before ipno, so
            ' parameters must be added in that same sequence.
            sSQL = sSQL & "  AND Patsurgery.Ptc_Mhcode         = ? "
            oCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            sSQL = sSQL & "  AND Patsurgery.Ip_No              = ? "
            oCommand.Parameters.AddWithValue("ipno", If(ipno, ""))
            oCommand.CommandText = sSQL
            ' DataTable.Load reads every row before the Using block closes the reader. The
            ' connection is closed only afterwards in Finally.
            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' To GET the PatientOtherSurgeryList for Bill Report
    ''' </summary>
    ''' <param name="ipno">Ip no</param>
    ''' <param name="mhcode">Mh Code</param>
    ''' <param name="srslno">Sr Slno</param>
    ''' <returns>Suceess- Dt on the `Method, Fail - Nothing</returns>
    ''' <remarks>DataTable</remarks>
    Public Function GetOtherSurgery(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String) As DataTable
        ' Totals the other charges recorded against one surgery serial number, giving one row per
        ' PD_CODE with its PRODESCRIPTION text, sorted by description. Only srslno is bound into
        ' the query. AMOUNT and Tottax are sums in which null values count as 0. The join is an
        ' inner join, so a charge whose PD_CODE has no PRODESCRIPTION row is left out of the
        ' result.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""

        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSQL = "SELECT SUM( NVL (PATSUROTHER.PDN_AMOUNT, 0)) AMOUNT, "
            sSQL = sSQL & "  patsurother.PD_CODE, "
            sSQL = sSQL & "  PRODESCRIPTION.PDC_DESC,Sum(Nvl(Psn_Tottax,0)) Tottax "
            sSQL = sSQL & "FROM patsurother, "
            sSQL = sSQL & "  PRODESCRIPTION "
            sSQL = sSQL & "WHERE patsurother.PD_CODE = PRODESCRIPTION.PD_CODE "
            sSQL = sSQL & "  AND patsurother.SR_SLNO =? "
            oCommand.Parameters.AddWithValue("srslno", If(srslno, ""))
            ' PDC_DESC is grouped along with PD_CODE because it is selected without an aggregate.
            ' Each code still gives one row as long as it has one description.
            sSQL = sSQL & "group by patsurother.PD_CODE,PRODESCRIPTION.PDC_DESC "
            sSQL = sSQL & "ORDER BY PRODESCRIPTION.PDC_DESC ASC "
            oCommand.CommandText = sSQL

            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' To GET the Surgery Procedure Details for Bill Report
    ''' </summary>
    ''' <param name="ipno">Ip no</param>
    ''' <param name="mhcode">Mh Code</param>
    ''' <param name="srslno">Sr Slno</param>
    ''' <returns>Suceess- Dt on the `Method, Fail - Nothing</returns>
    ''' <remarks>DataTable</remarks>
    Public Function GetSurgeryProcedureDetails(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String) As DataTable
        ' Sums the procedure lines of one surgery per category, giving AMOUNT as amount minus
        ' discount. Lines of 800 less 50 and 400 with no discount give 1150. Rows are limited by
        ' srslno and PDC_MHCODE, bound in that order to match the two placeholders. The outer join
        ' on PROCATEGORY keeps categories without a master row, with a null PCC_DESC that sorts
        ' last in ascending order.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSQL = "SELECT PATSURDETL.PC_CODE, "
            sSQL = sSQL & "  PROCATEGORY.PCC_DESC,NVL (patsurdetl.RPN_COPAYMENT, 0)RPN_COPAYMENT, "
            sSQL = sSQL & "  SUM((NVL (PATSURDETL.SRN_AMOUNT, 0) - NVL (patsurdetl.srn_discount, 0))) AMOUNT, "
            sSQL = sSQL & "  PATSURDETL.PDC_MHCODE,Sum(Nvl(Psn_Tottax,0)) Tottax "
            sSQL = sSQL & "FROM PATSURDETL , "
            sSQL = sSQL & "  PROCATEGORY "
            sSQL = sSQL & "WHERE PATSURDETL.PC_CODE=PROCATEGORY.PC_CODE(+)  "
            sSQL = sSQL & "  AND PATSURDETL.SR_SLNO  =? and PATSURDETL.PDC_MHCODE=?  "
            oCommand.Parameters.AddWithValue("srslno", If(srslno, ""))
            oCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            sSQL = sSQL & "GROUP BY PATSURDETL.PC_CODE, "
            sSQL = sSQL & "  PROCATEGORY.PCC_DESC, "
            ' RPN_COPAYMENT is grouped on its raw value, so two lines in one category with
            ' different copayments give two rows. A null copayment and a 0 copayment form separate
            ' groups, though both show as 0.
            sSQL = sSQL & "  PATSURDETL.PDC_MHCODE, patsurdetl.RPN_COPAYMENT "
            sSQL = sSQL & "ORDER BY PROCATEGORY.PCC_DESC ASC "
            oCommand.CommandText = sSQL
            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using

            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get the Patient Insurance Details for the requested patient
    ''' </summary>
    ''' <param name="ipno">requested patients Ipno</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>A Datatable</remarks>

    Public Function GetPatientInsurance(ByVal ipno As String, ByVal mhcode As String) As DataTable
        ' Returns the insurance rows linked to an admission through ipadmiss.INS_SLNO, joined to
        ' policy, insurer, scheme, TPA and billing customer. Which query runs depends on the Multi
        ' application setting and on HOSPITAL.HOC_CENTRALHOSPITAL. The hospital filters read
        ' Session("HoCode"), so this needs a live web request with that session value set. If the
        ' value is missing, ToString throws, and the method logs the error and returns Nothing.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim sSQL1 As String = ""
        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            ' sClinicalUser is a member of the class outside this method. It is set from
            ' AppSettings on each call.
            sClinicalUser = oAppSettings.GetClinicalUser()
            oCommand.Connection = oConnection
            sSQL1 = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oCommand.CommandText = sSQL1
            ' Convert.ToString turns a null or DBNull scalar into an empty string, so an empty
            ' HOSPITAL table acts like a value other than "Y".
            Dim ssinglemultiyn As Object = Convert.ToString(oCommand.ExecuteScalar())
            Dim ismulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            ' A missing Multi key counts as "N". Any other value, not just "Y", takes the Else
            ' branch.
            If IsNothing(ismulti) Then ismulti = "N"
            ' Single query: the TPA join is outer, so rows without a Tp_Code are kept. Decode
            ' picks the insurer's Cu_Code when Tp_Code is null and the TPA's Cu_Code otherwise.
            ' That same expression selects the joined Customer row.
            If ismulti = "N" Then
                sSQL = sSQL & "SELECT POC_NAME , "
                sSQL = sSQL & "  INS_POLICYNO, "
                sSQL = sSQL & "  patinsurance.INS_SLNO, "
                sSQL = sSQL & "  insurancemaster.inc_desc, "
                sSQL = sSQL & "  schememast.scc_desc, "
                sSQL = sSQL & "  schememast.sc_code,patinsurance.in_code, "
                sSQL = sSQL & "  Ptc_Copayded_Insslno, "
                sSQL = sSQL & "  nvl(IP_COPERBASEDON ,'N')IP_COPERBASEDON, "
                sSQL = sSQL & "  nvl(IP_COPAYMENTPER ,'0')IP_COPAYMENTPER, "
                sSQL = sSQL & "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code, "
                sSQL = sSQL & "  Nvl(Ptc_Iprecalcrequired,'N') Ptc_Iprecalcrequired,Nvl(Ind_Ipmaxlimit,0) Ind_Ipmaxlimit,Tpamaster.TPA_NAME, "
                sSQL = sSQL & "  Customer.Cuc_Name,nvl(schememast.scc_covercanteen,'N')  scc_covercanteen,Schememast.Scc_Desc "
                sSQL = sSQL & "FROM patinsurance , "
                sSQL = sSQL & "  POLICYMASTER , "
                sSQL = sSQL & "  ipadmiss, "
                sSQL = sSQL & "  insurancemaster, "
                sSQL = sSQL & "  schememast, "
                sSQL = sSQL & "  Tpamaster, "
                sSQL = sSQL & "  Customer "
                sSQL = sSQL & "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                sSQL = sSQL & "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                sSQL = sSQL & "AND patinsurance.INS_SLNO  =ipadmiss.INS_SLNO "
                sSQL = sSQL & "AND patinsurance.in_code   = insurancemaster.in_code "
                sSQL = sSQL & "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                sSQL = sSQL & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                sSQL = sSQL & "AND Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) = Customer.Cu_Code "
                sSQL = sSQL & "AND ipadmiss.ip_no         =? "
                oCommand.Parameters.AddWithValue("ipno", If(ipno, ""))
                sSQL = sSQL & "AND ipadmiss.IPC_MHCODE    =? "
                oCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
                ' ssinglemultiyn is declared As Object, so this is a late-bound comparison with
                ' "Y". Only then are patient insurance and policy master limited to the session's
                ' hospital code. Each of the two placeholders gets its own copy of the value.
                If ssinglemultiyn = "Y" Then
                    sSQL = sSQL & "   AND PATINSURANCE.PTC_MHCODE=? "
                    oCommand.Parameters.AddWithValue("hocode1", HttpContext.Current.Session("HoCode").ToString().Trim())
                    sSQL = sSQL & "AND POLICYMASTER.MH_CODE    = ? "
                    oCommand.Parameters.AddWithValue("hocode2", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                ' Sorting by INS_SLNO gives the insurance rows in serial-number order.
                sSQL = sSQL & "  order by INS_SLNO asc "
            Else
                ' Multi query: a UNION ALL of rows without a TPA (TP_CODE IS NULL) and rows with
                ' one (IS NOT NULL). The two halves cannot return the same insurance row twice.
                ' Each half binds its own four values in the order ipno, mhcode, HoCode, HoCode,
                ' eight in all. The hospital-code filter always applies here, and this branch has
                ' no ORDER BY.
                sSQL = sSQL & "SELECT POC_NAME , "
                sSQL = sSQL & "  INS_POLICYNO, "
                sSQL = sSQL & "  patinsurance.INS_SLNO, "
                sSQL = sSQL & "  insurancemaster.inc_desc, "
                sSQL = sSQL & "  schememast.scc_desc, "
                sSQL = sSQL & "  schememast.sc_code,patinsurance.in_code, "
                sSQL = sSQL & "  Ptc_Copayded_Insslno, "
                sSQL = sSQL & "  nvl(IP_COPERBASEDON ,'N')IP_COPERBASEDON, "
                sSQL = sSQL & "  nvl(IP_COPAYMENTPER ,'0')IP_COPAYMENTPER, "
                sSQL = sSQL & "  Insurancemaster.Cu_Code, "
                ' The literal '' TPA_NAME gives the first half the same column count and order as
                ' the second, which UNION ALL requires. Its customer is always the insurer's.
                sSQL = sSQL & "  Nvl(Ptc_Iprecalcrequired,'N') Ptc_Iprecalcrequired,Nvl(Ind_Ipmaxlimit,0) Ind_Ipmaxlimit,'' TPA_NAME, "
                sSQL = sSQL & "  Customer.Cuc_Name,nvl(schememast.scc_covercanteen,'N')  scc_covercanteen,Schememast.Scc_Desc "
                sSQL = sSQL & "FROM patinsurance , "
                sSQL = sSQL & "  POLICYMASTER , "
                sSQL = sSQL & "  ipadmiss, "
                sSQL = sSQL & "  insurancemaster, "
                sSQL = sSQL & "  schememast, "
                sSQL = sSQL & "  CUSTOMER "
                sSQL = sSQL & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                sSQL = sSQL & "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                sSQL = sSQL & "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                sSQL = sSQL & "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                sSQL = sSQL & "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                sSQL = sSQL & "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                sSQL = sSQL & "AND ipadmiss.ip_no         =? "
                oCommand.Parameters.AddWithValue("ipno1", If(ipno, ""))
                sSQL = sSQL & "AND ipadmiss.IPC_MHCODE    =? "
                oCommand.Parameters.AddWithValue("mhcode1", If(mhcode, ""))
                sSQL = sSQL & "AND PATINSURANCE.PTC_MHCODE = ? "
                oCommand.Parameters.AddWithValue("hocode1", HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL = sSQL & "AND POLICYMASTER.MH_CODE   = ? "
                oCommand.Parameters.AddWithValue("hocode2", HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL = sSQL & "AND PATINSURANCE.TP_CODE   IS NULL "
                sSQL = sSQL & "UNION ALL "
                sSQL = sSQL & "SELECT POC_NAME , "
                sSQL = sSQL & "  INS_POLICYNO, "
                sSQL = sSQL & "  patinsurance.INS_SLNO, "
                sSQL = sSQL & "  insurancemaster.inc_desc, "
                sSQL = sSQL & "  schememast.scc_desc, "
                sSQL = sSQL & "  schememast.sc_code,patinsurance.in_code, "
                sSQL = sSQL & "  ptc_copayded_insslno, "
                sSQL = sSQL & "  nvl(IP_COPERBASEDON ,'N')IP_COPERBASEDON, "
                sSQL = sSQL & "  nvl(IP_COPAYMENTPER ,'0')IP_COPAYMENTPER, "
                sSQL = sSQL & "  CUSTOMER.Cu_Code, "
                sSQL = sSQL & "  Nvl(Ptc_Iprecalcrequired,'N') Ptc_Iprecalcrequired,Nvl(Ind_Ipmaxlimit,0) Ind_Ipmaxlimit,Tpamaster.TPA_NAME, "
                sSQL = sSQL & "  Customer.Cuc_Name,nvl(schememast.scc_covercanteen,'N')  scc_covercanteen,Schememast.Scc_Desc "
                sSQL = sSQL & "FROM PATINSURANCE, "
                sSQL = sSQL & "  INSURANCEMASTER, "
                sSQL = sSQL & "  POLICYMASTER, "
                sSQL = sSQL & "  SCHEMEMAST, "
                sSQL = sSQL & "  TPAMASTER, "
                sSQL = sSQL & "  CUSTOMER, "
                sSQL = sSQL & " ipadmiss "
                sSQL = sSQL & "WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE "
                sSQL = sSQL & "AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE "
                ' TPA rows must also match the policy's TP_CODE, so a policy set up under a
                ' different TPA is excluded.
                sSQL = sSQL & "AND PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE "
                sSQL = sSQL & "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                sSQL = sSQL & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                ' The billing customer is the insurer's when INC_BILLINGCUSTOMERINTPA is 'Y' and
                ' the TPA's otherwise, with a null flag treated as 'N'.
                sSQL = sSQL & "AND decode(nvl(INSURANCEMASTER.INC_BILLINGCUSTOMERINTPA,'N'),'Y', INSURANCEMASTER.CU_CODE,TPAMASTER.CU_CODE)  = CUSTOMER.CU_CODE "
                sSQL = sSQL & "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                sSQL = sSQL & "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                sSQL = sSQL & "AND ipadmiss.ip_no         =? "
                oCommand.Parameters.AddWithValue("ipno2", If(ipno, ""))
                sSQL = sSQL & "AND ipadmiss.IPC_MHCODE    =? "
                oCommand.Parameters.AddWithValue("mhcode2", If(mhcode, ""))
                sSQL = sSQL & "AND PATINSURANCE.PTC_MHCODE = ? "
                oCommand.Parameters.AddWithValue("hocode3", HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL = sSQL & "AND POLICYMASTER.MH_CODE   = ? "
                oCommand.Parameters.AddWithValue("hocode4", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' The parameters were added while the text was built, so the text is set only once
            ' every placeholder has its value.
            oCommand.CommandText = sSQL
            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get the Patient Scheme Details for the requested patient
    ''' </summary>
    ''' <param name="ipno">requested patients Ipno</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>A Datatable</remarks>
    Public Function GetPatientScheme(ByVal ipno As String, ByVal mhcode As String) As DataTable
        ' Reads the scheme stored on the admission itself through ipadmiss.sc_code, along with
        ' scc_covercanteen, which defaults to 'N'. This is separate from the policy-derived scheme
        ' in GetPatientInsurance. The inner join means an admission with no scheme, or with an
        ' unknown code, returns an empty table rather than Nothing.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sSQL = sSQL & "SELECT schememast.scc_desc, "
            sSQL = sSQL & "  schememast.sc_code,nvl(schememast.scc_covercanteen,'N') scc_covercanteen  "
            sSQL = sSQL & "FROM schememast, "
            sSQL = sSQL & "  ipadmiss "
            sSQL = sSQL & "WHERE schememast.sc_code = ipadmiss.sc_code "
            sSQL = sSQL & "AND ipadmiss.ip_no       =? "
            oCommand.Parameters.AddWithValue("ipno", If(ipno, ""))
            sSQL = sSQL & "AND ipadmiss.IPC_MHCODE    =? "
            oCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            oCommand.CommandText = sSQL
            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    '' Gets All Scheme

    Public Function GetScheme() As DataTable
        ' Lists every scheme with SCC_STATUS 'Y', renamed to SCHEMECODE, SCHEMENAME, SCHEMEALIAS
        ' and SCHEMEREMARKS and sorted by name. Callers reading this table must use those aliases,
        ' not the column names. The query takes no parameters.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            sSQL = ("SELECT SC_CODE SCHEMECODE,")
            sSQL = sSQL + ("SCC_DESC SCHEMENAME,")
            sSQL = sSQL + ("SCC_ALIAS SCHEMEALIAS,")
            sSQL = sSQL + ("SCC_REMARKS SCHEMEREMARKS")
            sSQL = sSQL + (" FROM SCHEMEMAST")
            sSQL = sSQL + (" WHERE SCHEMEMAST.SCC_STATUS = 'Y' ORDER BY SCC_DESC ASC")
            oCommand.CommandText = sSQL
            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' To Get the Patient Customer in Customer
    ''' </summary>
    ''' <returns>DataTable</returns>
    Public Function GetCustomer() As DataTable
        ' Lists the code and name of every customer with CUC_STATUS 'Y', in no set order. The
        ' WHERE 1=1 lets further AND conditions be appended without changing the opening clause.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim oDataTable As New DataTable
        Dim oCommand As New OleDbCommand
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            sSQL = sSQL + ("SELECT CU_CODE,CUC_NAME FROM CUSTOMER WHERE 1=1 AND CUC_STATUS ='Y'")
            oCommand.CommandText = sSQL
            Using dReader As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

#End Region

End Class
