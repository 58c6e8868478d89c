' Reads insurance-billed patient bills from an Oracle database through OleDb, for resubmitting
' claims, plus one hospital-wide claim-split flag. Each bill method takes an EclaimResubmissionDto
' and works on one bill source: inpatient discharge bills, general bills, outpatient bills or
' receipts. Each builds its SQL text clause by clause, adding a positional OleDb parameter each
' time it appends a "?". Each opens its own connection and loads the result into a DataTable. On
' any exception it logs the failure with the current request URL and returns Nothing instead of
' rethrowing, so callers must check for Nothing before using the table.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Net.NetworkInformation
Imports System.Web
Imports System.Configuration
Imports System.Collections.Generic


Partial Public Class EclaimResubmissionDAL

    ''' <summary>
    ''' Returns the Hoc_Claimsplit column from every row of Hospital, with Nvl turning a null value
    ''' into 'N'. A table with one row and column holding "Y", "N" or another stored value is
    ''' typical, but the row count follows whatever Hospital holds.
    ''' </summary>
    Public Function CheckForClaimSplit() As DataTable
        Dim myapp As New AppSettings

        Dim Conn As New OleDb.OleDbConnection
        Dim cmd = New OleDb.OleDbCommand
        Dim Dt As New DataTable

        Dim SqlQry As String = ""
        Dim sDoctorcode As String = ""

        Dim I As Integer

        Try
            ' Assigns the class-level sClinicalUser as a side effect before the query runs, and
            ' each method here does this.
            sClinicalUser = myapp.GetClinicalUser()
            Conn.ConnectionString = myapp.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn

            SqlQry = "Select Nvl(Hoc_Claimsplit,'N') Hoc_Claimsplit From Hospital"


            cmd.CommandText = SqlQry
            ' Dt.Load consumes the whole reader inside the Using block, so the reader is closed
            ' before Conn.Close runs and the connection can be released.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(reader)

            End Using
            Conn.Close()
            Return Dt
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so this path assumes it runs inside a web
            ' request.
            myapp.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returning Nothing on failure, rather than an empty table, lets a caller tell a
            ' failed query apart from a query that found no rows.
            Return Nothing
        Finally
            ' Finally disposes both objects on success and on failure; the earlier Conn.Close on
            ' the success path makes this a second, harmless release.
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Finds an inpatient discharge bill (Disbillmast joined to Ipadmiss) by bill number and year
    ''' and returns it only if it still carries an outstanding credit amount. The TopUp, Tpa,
    ''' Insurance, network and Hosmulti flags on the DTO pick the join and filter clauses.
    ''' </summary>
    Public Function GetIpcBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim myapp As New AppSettings

        Dim Conn As New OleDb.OleDbConnection
        Dim cmd = New OleDb.OleDbCommand
        Dim Dt As New DataTable

        Dim SqlQry As String = ""
        Dim sDoctorcode As String = ""

        Dim I As Integer
        Dim sMultiHospital As String
        Dim sOphospitalcode As String = ""

        ' The "Multi" app setting defaults to "N" when absent; only the exact string "Y" enables
        ' the POLICYMASTER.MH_CODE filter further down.
        sMultiHospital = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sMultiHospital) Then sMultiHospital = "N"
        Try
            sClinicalUser = myapp.GetClinicalUser()
            Conn.ConnectionString = myapp.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn

            ' The hospital filter text is kept separate here and appended after the two base
            ' parameters, so its "?" lands third in the marker order.
            If _dto.Hosmulti = "Y" Then
                sOphospitalcode = " AND Disbillmast.MH_Code=? "
            Else
                sOphospitalcode = ""

            End If



            ' Patient and Ins_Claimstatus use Oracle (+) outer joins, so a bill with no patient
            ' row or no claim-status row is still returned with nulls. The INS_MODULE(+) and
            ' INS_STATUS(+) conditions narrow only which claim-status row joins, not which bills
            ' come back.
            SqlQry = "Select patient.PT_NO,initcap(patient.ptc_ptname)patname,initcap(ptc_pttype)ptype,'' BILLDATE,(disbillmast.dmc_slno)BillSlno, (Patinsurance.ins_slno)ins_slno,(Disbillmast.Ip_No)Ip_No,Disbillmast.DO_CODE Do_Code,Ipadmiss.IPD_DATE admitdate,nvl(PTC_PATIENTIMAGENAME,'') PatientPhoto,nvl(Ipadmiss.SC_CODE,'')SC_CODE,to_char(nvl(Ins_Date,''),'dd/MM/yyyy')InssubDate,nvl(Ins_Policyno,'')Ins_Policyno From Disbillmast,Ipadmiss,Patinsurance,Patient,Policymaster,Ins_Claimstatus Where Disbillmast.Ip_No = Ipadmiss.Ip_No And Disbillmast.Pt_No = Patient.Pt_No(+) And Patinsurance.Po_Code = Policymaster.Po_Code And Disbillmast.Dmc_Cacr In ('R') And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.dm_no=? And substr(disbillmast.dmc_slno,1,4)=?  and Disbillmast.Dmc_Slno =Ins_Claimstatus.Ins_Mainslno(+) and INS_MODULE(+)='IP' and INS_STATUS(+)='S' "
            ' OleDb binds parameters by position, not name, so each AddWithValue must follow the
            ' order of the "?" markers in the text. Here dm_no comes before the year check. A null
            ' Billno or Year is bound as an empty string.
            cmd.Parameters.AddWithValue("@Billno", If(_dto.Billno, ""))
            cmd.Parameters.AddWithValue("@Year", If(_dto.Year, ""))
            ' The hospital clause has to be appended, and its parameter added, before any later
            ' clause that contains a marker.
            SqlQry &= sOphospitalcode
            If _dto.Hosmulti = "Y" Then cmd.Parameters.AddWithValue("@MHcode", If(_dto.MHcode, ""))

            ' TopUp decides which insurance row is joined. It uses the co-pay-deducted insurance
            ' serial on the bill instead of the admission's own Ins_Slno, and the credit filter at
            ' the end switches to the matching column.
            If _dto.TopUp Then
                SqlQry += " And Disbillmast.dmc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                SqlQry += " And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno "
            End If

            ' With Tpa set, network decides the extra filter. When network is False the filter is
            ' a list of insurer codes from Incodelist. When network is True it is a list of policy
            ' codes from Pocodelist.
            If _dto.Tpa = True And _dto.network = False Then
                ' The TP_Code match and MH_CODE marker are used only when both the config flag and
                ' the DTO flag are "Y". The HoCode value comes from the session, so
                ' Session("HoCode") must exist, or ToString fails and the method returns Nothing.
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If

                ' TpCode is bound as one value, so "In (?)" matches a single code, not a list.
                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                ' Worked example with Hosmulti "Y", Multi "Y", Tpa and no network, and Incodelist
                ' "'A','B'". The parameters bind in this order: Billno, Year, MHcode, HoCode,
                ' TpCode, Incode0, Incode1, which gives seven markers.
                SqlQry &= "And Patinsurance.In_Code In (" & BindCodeList(cmd, _dto.Incodelist, "@Incode") & ") "

            ElseIf _dto.Tpa = True And _dto.network = True Then
                ' Same join choice as the non-network branch, but the list filter below applies to
                ' policy codes instead of insurer codes.
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If


                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "

            End If
            ' This If does not depend on the Tpa checks, so a DTO with both Tpa and Insurance set
            ' gets both groups of clauses and parameters added.
            If _dto.Insurance = True And _dto.network = False Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (?) "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
            ElseIf _dto.Insurance = True And _dto.network = True Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null "
                SqlQry &= "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "
            End If

            ' Only bills whose selected credit column, with null treated as 0, is above zero are
            ' returned.
            If _dto.TopUp Then
                SqlQry += " And Nvl(DMN_COPAYDED_CREDIT, 0) > 0"
            Else
                SqlQry += " And Nvl(Dmn_Credit, 0) > 0"
            End If


            cmd.CommandText = SqlQry
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(reader)

            End Using
            Conn.Close()
            Return Dt
        Catch ex As Exception
            myapp.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Finds a general bill (Billmast matched to the Vw_Billsdetails view rows of module 'BIL') by
    ''' year and bill number. It applies the same Tpa, Insurance and network filters as the
    ''' inpatient query, limits Bmd_Date to a whole-day range and keeps only bills with a positive
    ''' credit amount. TopUp is not consulted here.
    ''' </summary>
    Public Function GetBilBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim myapp As New AppSettings

        Dim Conn As New OleDb.OleDbConnection
        Dim cmd = New OleDb.OleDbCommand
        Dim Dt As New DataTable

        Dim SqlQry As String = ""
        Dim sDoctorcode As String = ""

        Dim I As Integer
        Dim sOphospitalcode As String = ""

        Dim sMultiHospital As String
        sMultiHospital = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sMultiHospital) Then sMultiHospital = "N"
        Try
            sClinicalUser = myapp.GetClinicalUser()
            Conn.ConnectionString = myapp.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            If _dto.Hosmulti = "Y" Then
                sOphospitalcode = " AND Billmast.MH_Code=? "
            Else
                sOphospitalcode = ""

            End If


            ' Unlike the inpatient and outpatient queries, Ins_Claimstatus joins here on the
            ' serial alone, with no module or status condition.
            SqlQry = "Select V.PT_NO,V.Moduleno BillSlno,Initcap(V.Ptname) Patname,initcap(ptc_pttype)ptype,to_char(nvl(V.BILLDATE,''),'dd/MM/yyyy') BILLDATE, (Billmast.ins_slno)ins_slno,(Billmast.Ip_No)Ip_No,Billmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate,nvl(PTC_PATIENTIMAGENAME,'') PatientPhoto,nvl(billmast.SC_CODE,'')SC_CODE,to_char(nvl(Ins_Date,''),'dd/MM/yyyy')InssubDate,nvl(Ins_Policyno,'')Ins_Policyno From Billmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,Ins_Claimstatus Where Billmast.Bmc_Slno =  V.Moduleno And Billmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.Po_Code = Policymaster.Po_Code And Billmast.Pt_No = Patient.Pt_No(+) And V.Module = 'BIL' And Billmast.Bmc_Cacr In ('R') And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And substr(V.Moduleno,1,4)=? And V.Billno=?  and Billmast.Bmc_Slno =Ins_Claimstatus.Ins_Mainslno(+)  "
            ' In this query the year check comes before V.Billno=?, so Year must be bound before
            ' Billno.
            cmd.Parameters.AddWithValue("@Year", If(_dto.Year, ""))
            cmd.Parameters.AddWithValue("@Billno", If(_dto.Billno, ""))
            SqlQry &= sOphospitalcode
            If _dto.Hosmulti = "Y" Then cmd.Parameters.AddWithValue("@MHcode", If(_dto.MHcode, ""))
            If _dto.Tpa = True And _dto.network = False Then
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Patinsurance.In_Code In (" & BindCodeList(cmd, _dto.Incodelist, "@Incode") & ") "

            ElseIf _dto.Tpa = True And _dto.network = True Then
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If

                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "
            End If
            If _dto.Insurance = True And _dto.network = False Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (?) "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
            ElseIf _dto.Insurance = True And _dto.network = True Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null "
                SqlQry &= "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "

            End If
            ' The dates are written into the SQL text as dd/MM/yyyy literals, not as parameters,
            ' so this clause adds no markers. Fdate starts at 00:00:00 and Tdate ends at 23:59:59,
            ' so a range whose two dates fall on the same day covers that whole day.
            SqlQry &= "And Bmd_Date >= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And Nvl(Bmn_Credit,0) > 0 "

            cmd.CommandText = SqlQry
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(reader)

            End Using
            Conn.Close()
            Return Dt
        Catch ex As Exception
            myapp.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Finds an outpatient bill (Opbillmast matched to Vw_Billsdetails rows of module 'OPC') by
    ''' bill number and year, under the same TopUp, Tpa, Insurance, network and hospital filters as
    ''' the inpatient query. No date or credit condition is added.
    ''' </summary>
    Public Function GetOpcBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim myapp As New AppSettings

        Dim Conn As New OleDb.OleDbConnection
        Dim cmd = New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sMultiHospital As String
        Dim SqlQry As String = ""
        Dim sDoctorcode As String = ""
        Dim sOphospitalcode As String = ""
        Dim I As Integer
        sMultiHospital = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sMultiHospital) Then sMultiHospital = "N"
        Try
            sClinicalUser = myapp.GetClinicalUser()
            Conn.ConnectionString = myapp.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            If _dto.Hosmulti = "Y" Then
                sOphospitalcode = " AND Opbillmast.MH_Code=? "
            Else
                sOphospitalcode = ""

            End If

            ' The visit serial V.Vsc_Slno is returned under the alias ip_no, and again as visitno,
            ' so callers reading Ip_No get the visit number for outpatient bills.
            SqlQry = "Select Patient.PT_NO,(V.Moduleno) BillSlno,Initcap(Patient.Ptc_Ptname) Patname,initcap(ptc_pttype)ptype,to_char(nvl(V.BILLDATE,''),'dd/MM/yyyy') BILLDATE, (V.Vsc_Slno)ip_no,(Patinsurance.ins_slno)ins_slno,Opbillmast.DO_CODE Do_code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate,nvl(PTC_PATIENTIMAGENAME,'') PatientPhoto,nvl(opbillmast.SC_CODE,'')SC_CODE,to_char(nvl(Ins_Date,''),'dd/MM/yyyy')InssubDate,nvl(Ins_Policyno,'')Ins_Policyno From Opbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,Ins_Claimstatus Where Opbillmast.Opc_Slno =  V.Moduleno And Patinsurance.Po_Code = Policymaster.Po_Code And Opbillmast.Pt_No = Patient.Pt_No(+) And Opc_Cacr In ('R') And V.Module = 'OPC' And V.billno=? And substr(V.Moduleno,1,4)=? And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  and Opbillmast.Opc_Slno =Ins_Claimstatus.Ins_Mainslno(+) and INS_MODULE(+)='OP' and INS_STATUS(+)='S' "
            cmd.Parameters.AddWithValue("@Billno", If(_dto.Billno, ""))
            cmd.Parameters.AddWithValue("@Year", If(_dto.Year, ""))
            SqlQry &= sOphospitalcode
            If _dto.Hosmulti = "Y" Then cmd.Parameters.AddWithValue("@MHcode", If(_dto.MHcode, ""))
            ' TopUp joins Patinsurance through the bill's co-pay-deducted insurance serial instead
            ' of its own Ins_Slno; no credit check follows either way.
            If _dto.TopUp Then
                SqlQry += "And Opbillmast.opc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                SqlQry += "And Opbillmast.Ins_Slno = Patinsurance.Ins_Slno "
            End If
            If _dto.Tpa = True And _dto.network = False Then
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Patinsurance.In_Code In (" & BindCodeList(cmd, _dto.Incodelist, "@Incode") & ") "

            ElseIf _dto.Tpa = True And _dto.network = True Then
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If

                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "

            End If
            If _dto.Insurance = True And _dto.network = False Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (?) "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
            ElseIf _dto.Insurance = True And _dto.network = True Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null "
                SqlQry &= "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "
            End If
            ' The final text ends with a clause whose markers were matched one for one by the
            ' AddWithValue calls above; adding a clause without its parameter would shift every
            ' later binding.
            cmd.CommandText = SqlQry
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(reader)

            End Using
            Conn.Close()
            Return Dt
        Catch ex As Exception
            myapp.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds a receipt (Receiptmast matched to Vw_Billsdetails rows of module 'OPR') by bill number
    ''' and year. It always joins insurance through the receipt's own Ins_Slno, and it applies the
    ''' same Tpa, Insurance, network and hospital filters as the other queries, with no TopUp, date
    ''' or credit condition.
    ''' </summary>
    Public Function GetOprBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim myapp As New AppSettings

        Dim Conn As New OleDb.OleDbConnection
        Dim cmd = New OleDb.OleDbCommand
        Dim Dt As New DataTable

        Dim SqlQry As String = ""
        Dim sDoctorcode As String = ""

        Dim I As Integer
        Dim sMultiHospital As String
        Dim sOphospitalcode As String = ""
        sMultiHospital = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sMultiHospital) Then sMultiHospital = "N"
        Try
            sClinicalUser = myapp.GetClinicalUser()
            Conn.ConnectionString = myapp.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            If _dto.Hosmulti = "Y" Then
                sOphospitalcode = " AND Receiptmast.MH_Code=? "
            Else
                sOphospitalcode = ""

            End If

            ' As in the outpatient query, Ip_No here holds the visit serial from the view, and
            ' Ins_Claimstatus joins without module or status conditions.
            SqlQry = "Select V.PT_NO,(V.Moduleno) BillSlno,Initcap(V.Ptname) Patname,initcap(ptc_pttype)ptype,to_char(nvl(V.BILLDATE,''),'dd/MM/yyyy') BILLDATE, (Receiptmast.ins_slno)ins_slno,(V.Vsc_Slno)Ip_No,Receiptmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate,nvl(PTC_PATIENTIMAGENAME,'') PatientPhoto,nvl(Receiptmast.SC_CODE,'')SC_CODE,to_char(nvl(Ins_Date,''),'dd/MM/yyyy')InssubDate,nvl(Ins_Policyno,'')Ins_Policyno From Receiptmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,Ins_Claimstatus Where Receiptmast.Rpc_Slno =  V.Moduleno And Receiptmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.Po_Code = Policymaster.Po_Code And Receiptmast.Pt_No = Patient.Pt_No(+) And V.Module = 'OPR' And Receiptmast.Rpc_Cacr In ('R') And V.Billno=? And substr(V.Moduleno,1,4)=? And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'  and Receiptmast.Rpc_Slno =Ins_Claimstatus.Ins_Mainslno(+)   "
            cmd.Parameters.AddWithValue("@Billno", If(_dto.Billno, ""))
            cmd.Parameters.AddWithValue("@Year", If(_dto.Year, ""))
            SqlQry &= sOphospitalcode
            If _dto.Hosmulti = "Y" Then cmd.Parameters.AddWithValue("@MHcode", If(_dto.MHcode, ""))
            If _dto.Tpa = True And _dto.network = False Then
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Patinsurance.In_Code In (" & BindCodeList(cmd, _dto.Incodelist, "@Incode") & ") "

            ElseIf _dto.Tpa = True And _dto.network = True Then
                If sMultiHospital = "Y" And _dto.Hosmulti = "Y" Then
                    SqlQry &= "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                Else
                    SqlQry &= "And Patinsurance.In_Code = Policymaster.In_Code "
                End If

                SqlQry &= "And Patinsurance.Tp_Code In (?) "
                cmd.Parameters.AddWithValue("@TpCode", If(_dto.TpCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "

            End If
            If _dto.Insurance = True And _dto.network = False Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (?) "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
            ElseIf _dto.Insurance = True And _dto.network = True Then
                SqlQry &= "And Patinsurance.Tp_Code Is Null "
                SqlQry &= "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code "
                cmd.Parameters.AddWithValue("@InCode", If(_dto.InCode, ""))
                SqlQry &= "And Policymaster.Po_Code In (" & BindCodeList(cmd, _dto.Pocodelist, "@Pocode") & ") "
            End If

            cmd.CommandText = SqlQry
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(reader)

            End Using
            Conn.Close()
            Return Dt
        Catch ex As Exception
            myapp.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Turns a comma-separated code list into one OleDb parameter per item and returns the matching
    ''' "?" markers for an IN list. The parameters are added at the current end of cmd, so the call
    ''' must happen at the point in the SQL text where the markers are inserted.
    ''' </summary>
    Private Function BindCodeList(ByVal cmd As OleDb.OleDbCommand, ByVal sList As String, ByVal sName As String) As String
        Dim sMarkers As New List(Of String)
        Dim iIndex As Integer = 0
        ' A null list is treated as empty, and splitting an empty string gives one empty item.
        ' Such input therefore still binds one empty-string parameter and returns a single "?".
        For Each sItem As String In If(sList, "").Split(","c)
            Dim sValue As String = sItem.Trim()
            ' Items written as SQL literals have their outer quotes removed and doubled quotes
            ' collapsed. For example, " 'B''2' " becomes B'2, while an unquoted item such as C7 is
            ' bound as typed, after trimming.
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
            End If
            ' Names run sName0, sName1 and so on. They only label the parameters, because OleDb
            ' matches them by position.
            cmd.Parameters.AddWithValue(sName & iIndex.ToString(), sValue)
            sMarkers.Add("?")
            iIndex += 1
        Next
        ' For the list "'A','B','C'" this returns "?,?,?" after adding @Incode0 to @Incode2 with
        ' the values A, B and C.
        Return String.Join(",", sMarkers.ToArray())
    End Function

End Class
