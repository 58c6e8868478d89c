' Reads patient billing data from an Oracle database through OleDb: the payment mode that applies
' to a patient, open visit serial numbers, the patient type for a counter, the bill number setting
' and insurance policy details. Each method opens its own connection from AppSettings, binds
' values to positional "?" parameters, loads rows into a DataTable or reads one scalar, and
' disposes command and connection in Finally. On any exception a method logs it through
' AppSettings.SaveTextToFile and returns Nothing, so callers must check for Nothing as well as for
' an empty table. The payment-mode method reads the hospital code from session key "HoCode", so it
' needs a web request with session state.
Imports System.Data.OleDb
Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Resolves the pay type through a chain of steps, each tried only while payType is still
    ''' empty: insurance policy, insured default, patient payment-type record, patient-type default,
    ''' and finally the patient master. The result is the DataTable of the last step that ran, with
    ''' columns Paytype, Sc_Code, Cu_Code, Scc_Desc and Cuc_Name. Only Patient_Paymenttype rows fill
    ''' the scheme and customer columns; the other steps return empty literals there. cModule "LB"
    ''' selects the lab columns (Blop/Blip) and any other value selects the pharmacy columns
    ''' (Phop/Phip).
    ''' </summary>
    Public Function GetPaymentModeForPatient(ByVal ptNo As String, ByVal insSlno As String, ByVal ipOp As String, ByVal ptCode As String, ByVal cModule As String, Optional ByVal doCode As String = "") As DataTable

        ' payType is never initialised, so it starts as Nothing; VB string comparison treats
        ' Nothing as equal to "", so the later payType = "" tests hold before any assignment. A
        ' null Paytype column also gives "" through ToString, so a null value passes on to the
        ' next step.
        Dim payType As String
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        Dim sqlstring As String

        Dim rowCount As Integer
        Dim optBasedon As String
        Dim insAppDept As String = ""

        ' The first insurance load fills this fresh table; every later step creates a new
        ' DataTable first, so the returned table only holds the row of the step that set payType.
        dt = New DataTable
        rowCount = 0

        Try

            cnn.ConnectionString = appSett.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn

            'If insAppDept yes then check applicable for the doctor's department then go for default
            'Individual field apply take priority over application based on:
            'last fall back option
            'default type from patient type
            'default from patient details

            If insSlno <> "" Then
                ' Reads the hospital's pay-mode setting; Nvl turns a null setting into 'N'. Only
                ' the value 'I' changes the path below.
                insAppDept = "Select Nvl(Mhc_Paymodebasedon,'N') Mhc_Paymodebasedon From Multihospital Where Mh_Code = ?"
                cmd.CommandText = insAppDept
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                optBasedon = cmd.ExecuteScalar() & ""

                ' The department check runs only for OP visits when the setting is 'I'; IP visits
                ' and any other setting go straight to the policy's pay type in the Else branch.
                If ipOp = "OP" And optBasedon = "I" Then
                    'For Insurance paymode need to check if to be applied for doctor department
                    insAppDept = "Select Nvl(Count(*),0) From Patinsurancedept "
                    ' Counts Patinsurancedept rows for this patient and insurance serial whose
                    ' department matches the department of the doctor's speciality. If doCode is
                    ' left at its default "", the subquery finds no doctor, the count is 0 and the
                    ' cash row below is used.
                    insAppDept = insAppDept & "Where Dp_Code In (Select Dp_Code From Doctor,Speciality "
                    insAppDept = insAppDept & "Where Doctor.Sp_Code = Speciality.Sp_Code And Doctor.Do_Code = ?) "
                    insAppDept = insAppDept & "And Pt_No = ? And Ins_Slno = ? "
                    cmd.CommandText = insAppDept
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", doCode & "")
                    cmd.Parameters.AddWithValue("?", ptNo & "")
                    cmd.Parameters.AddWithValue("?", insSlno & "")
                    ' ExecuteScalar returns the count as an Object, which is converted to Integer
                    ' on assignment.
                    rowCount = cmd.ExecuteScalar
                    If rowCount > 0 Then
                        If cModule = "LB" Then
                            ' Oracle Decode returns the OP column when the bound ipOp equals 'OP'
                            ' and the IP column otherwise; for example ipOp "IP" with cModule "LB"
                            ' reads Ptc_Blip_Paytype. The empty literal columns keep the shape the
                            ' same as the other steps.
                            sqlstring = "Select Decode(?,'OP',Ptc_Blop_Paytype,Ptc_Blip_Paytype) Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Patinsurance Where Ins_Slno = ? "
                        Else
                            sqlstring = "Select Decode(?,'OP',Ptc_Phop_Paytype,Ptc_Phip_Paytype) Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Patinsurance Where Ins_Slno = ? "
                        End If
                        cmd.CommandText = sqlstring
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", ipOp & "")
                        cmd.Parameters.AddWithValue("?", insSlno & "")
                        Using reader As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(reader)
                        End Using
                        ' If the insurance serial has no Patinsurance row, or its column is null,
                        ' payType stays empty and the insured default below takes over.
                        If dt.Rows.Count > 0 Then
                            payType = dt.Rows(0).Item("Paytype").ToString
                        End If
                    Else
                        'Insurance not to be applied because doctor dept not in list
                        sqlstring = "Select 'C' Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Dual"
                        ' Dual always yields one row, so payType becomes 'C' here and no later
                        ' step runs.
                        cmd.CommandText = sqlstring
                        cmd.Parameters.Clear()
                        Using reader As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(reader)
                        End Using
                        If dt.Rows.Count > 0 Then
                            payType = dt.Rows(0).Item("Paytype").ToString
                        End If
                    End If
                Else
                    If cModule = "LB" Then
                        sqlstring = "Select Decode(?,'OP',Ptc_Blop_Paytype,Ptc_Blip_Paytype) Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Patinsurance Where Ins_Slno = ? "
                    Else
                        sqlstring = "Select Decode(?,'OP',Ptc_Phop_Paytype,Ptc_Phip_Paytype) Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Patinsurance Where Ins_Slno = ? "
                    End If
                    cmd.CommandText = sqlstring
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", ipOp & "")
                    cmd.Parameters.AddWithValue("?", insSlno & "")
                    Using reader As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(reader)
                    End Using
                    If dt.Rows.Count > 0 Then
                        payType = dt.Rows(0).Item("Paytype").ToString
                    End If
                End If
            End If

            ' With insurance, an empty payType gets a fixed default; without insurance, only IP
            ' visits are handled in this block.
            If payType = "" Then
                If insSlno <> "" Then
                    ' Insured patients get 'O' for OP and 'I' for any other ipOp value; because
                    ' Dual returns one row, payType is always set here and the remaining steps are
                    ' skipped for insured patients.
                    dt = New DataTable
                    If ipOp = "OP" Then
                        sqlstring = "Select 'O' Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Dual"
                        cmd.CommandText = sqlstring
                        cmd.Parameters.Clear()
                        Using reader As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(reader)
                        End Using
                    Else
                        sqlstring = "Select 'I' Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Dual"
                        cmd.CommandText = sqlstring
                        cmd.Parameters.Clear()
                        Using reader As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(reader)
                        End Using
                    End If
                    If dt.Rows.Count > 0 Then
                        payType = dt.Rows(0).Item("Paytype").ToString
                    End If
                Else
                    ' Uninsured IP patient: looks up active payment-type records marked IP
                    ' applicable for this patient and the session hospital. The (+) outer joins
                    ' keep a record that has no matching customer or scheme, leaving Scc_Desc and
                    ' Cuc_Name null. All matching rows are returned, but only the first row's
                    ' Paytype is read.
                    If ipOp = "IP" Then
                        dt = New DataTable
                        If cModule = "LB" Then
                            sqlstring = "Select Ptc_Blip_Paytype Paytype,Patient_Paymenttype.Sc_Code,Patient_Paymenttype.Cu_Code,Scc_Desc,Cuc_Name From Patient_Paymenttype,Customer,Schememast Where Patient_Paymenttype.Cu_Code = Customer.Cu_Code(+) And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) And Pt_No = ? And Mh_Code = ? " & "And Ptc_Status = 'Y' And Nvl(Ptc_Ipapplicable,'N') = 'Y' "
                        Else
                            sqlstring = "Select Ptc_Phip_Paytype Paytype,Patient_Paymenttype.Sc_Code,Patient_Paymenttype.Cu_Code,Scc_Desc,Cuc_Name From Patient_Paymenttype,Customer,Schememast Where Patient_Paymenttype.Cu_Code = Customer.Cu_Code(+) And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) And Pt_No = ? And Mh_Code = ? " & "And Ptc_Status = 'Y' And Nvl(Ptc_Ipapplicable,'N') = 'Y' "
                        End If
                        cmd.CommandText = sqlstring
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", ptNo & "")
                        cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                        Using reader As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(reader)
                        End Using
                        If dt.Rows.Count > 0 Then
                            payType = dt.Rows(0).Item("Paytype").ToString
                        End If
                        ' No record, or a null pay type, falls back to a fixed 'I', so an
                        ' uninsured IP patient always leaves this block with payType set.
                        If payType = "" Then
                            dt = New DataTable
                            sqlstring = "Select 'I' Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Dual"
                            cmd.CommandText = sqlstring
                            cmd.Parameters.Clear()
                            Using reader As OleDbDataReader = cmd.ExecuteReader
                                dt.Load(reader)
                            End Using
                            If dt.Rows.Count > 0 Then
                                payType = dt.Rows(0).Item("Paytype").ToString
                            End If
                        End If
                    End If
                End If
            End If

            ' By the paths above, this step is reached with payType still empty when the patient
            ' has no insurance serial and ipOp is not "IP".
            If payType = "" Then
                dt = New DataTable
                If ipOp = "IP" Then
                    If cModule = "LB" Then
                        sqlstring = "Select Ptc_Blip_Paytype Paytype,Patient_Paymenttype.Sc_Code,Patient_Paymenttype.Cu_Code,Scc_Desc,Cuc_Name From Patient_Paymenttype,Customer,Schememast Where Patient_Paymenttype.Cu_Code = Customer.Cu_Code(+) And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) And Pt_No = ? And Mh_Code = ? " & "And Ptc_Status = 'Y' And Nvl(Ptc_Ipapplicable,'N') = 'Y' "
                    Else
                        sqlstring = "Select Ptc_Phip_Paytype Paytype,Patient_Paymenttype.Sc_Code,Patient_Paymenttype.Cu_Code,Scc_Desc,Cuc_Name From Patient_Paymenttype,Customer,Schememast Where Patient_Paymenttype.Cu_Code = Customer.Cu_Code(+) And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) And Pt_No = ? And Mh_Code = ? " & "And Ptc_Status = 'Y' And Nvl(Ptc_Ipapplicable,'N') = 'Y' "
                    End If
                Else
                    If cModule = "LB" Then
                        ' The OP form drops the IP-applicable filter and instead requires today's
                        ' date, truncated to midnight, to lie within Ptd_Validfrom and Ptd_Validto
                        ' inclusive.
                        sqlstring = "Select Ptc_Blop_Paytype Paytype,Patient_Paymenttype.Sc_Code,Patient_Paymenttype.Cu_Code,Scc_Desc,Cuc_Name From Patient_Paymenttype,Customer,Schememast Where Patient_Paymenttype.Cu_Code = Customer.Cu_Code(+) And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) And Pt_No = ? And Mh_Code = ? " & "And Ptc_Status = 'Y' " & "And Trunc(Sysdate) Between Ptd_Validfrom And Ptd_Validto"
                    Else
                        sqlstring = "Select Ptc_Phop_Paytype Paytype,Patient_Paymenttype.Sc_Code,Patient_Paymenttype.Cu_Code,Scc_Desc,Cuc_Name From Patient_Paymenttype,Customer,Schememast Where Patient_Paymenttype.Cu_Code = Customer.Cu_Code(+) And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) And Pt_No = ? And Mh_Code = ? " & "And Ptc_Status = 'Y' " & "And Trunc(Sysdate) Between Ptd_Validfrom And Ptd_Validto"
                    End If
                End If
                ' Bound in order: patient number first, then hospital code, matching the two "?"
                ' marks in the chosen query.
                cmd.CommandText = sqlstring
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ptNo & "")
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                Using reader As OleDbDataReader = cmd.ExecuteReader
                    dt.Load(reader)
                End Using
                If dt.Rows.Count > 0 Then
                    payType = dt.Rows(0).Item("Paytype").ToString
                End If
            End If

            If payType = "" Then
                dt = New DataTable
                ' Patient-type default: Decode maps cModule 'PH' to Ptc_Phtr and 'LB' to Ptc_Lbtr;
                ' any other cModule yields null, so payType stays empty and the patient master is
                ' tried. ptCode is used only in this step.
                sqlstring = "Select Decode(?,'PH',Ptc_Phtr,'LB',Ptc_Lbtr) Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Pattype Where Pt_Code = ?"
                cmd.CommandText = sqlstring
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", cModule & "")
                cmd.Parameters.AddWithValue("?", ptCode & "")
                Using reader As OleDbDataReader = cmd.ExecuteReader
                    dt.Load(reader)
                End Using
                If dt.Rows.Count > 0 Then
                    payType = dt.Rows(0).Item("Paytype").ToString
                End If
            End If

            If payType = "" Then
                dt = New DataTable
                ' Last step: the patient master's Ptc_Type. If the patient has no row here, an
                ' empty table is returned.
                sqlstring = "Select Ptc_Type Paytype,'' Sc_Code,'' Cu_Code,'' Scc_Desc,'' Cuc_Name From Patient Where Pt_No = ?"
                cmd.CommandText = sqlstring
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ptNo & "")
                Using reader As OleDbDataReader = cmd.ExecuteReader
                    dt.Load(reader)
                End Using
                If dt.Rows.Count > 0 Then
                    payType = dt.Rows(0).Item("Paytype").ToString
                End If
            End If
            ' The table is returned, not payType; callers read Paytype and the other columns from
            ' its first row.
            GetPaymentModeForPatient = dt


        Catch ex As Exception
            ' The log entry combines the class and method names, obtained by reflection, with the
            ' exception message and the current request's raw URL.
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPaymentModeForPatient = Nothing
        Finally
            ' Runs on both success and failure; every reader has already been closed by its Using
            ' block.
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the patient's visits at the given hospital whose doctor entries are not yet
    ''' bill-generated, sorted by serial descending, so row 0 holds the highest visit serial. Nvl
    ''' reports missing bill flags as 'N'.
    ''' </summary>
    Public Function GetPatientVisitSlNo(ByVal ptNo As String, ByVal mhCode As String, ByVal visitdate As DateTime) As DataTable
        Dim appSett As New AppSettings

        Dim command As OleDbCommand
        Dim sqlstring As String = ""
        Dim conn As OleDbConnection
        Dim da As DataTable

        command = New OleDbCommand()
        conn = New OleDbConnection()
        da = New DataTable

        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()

            command.Connection = conn

            sqlstring = "   select vsc_slno,nvl(visit_doctors.VSC_BILLSTATUS,'N') VSC_BILLSTATUS,do_code, "
            sqlstring = sqlstring & "nvl(VSD_BILLGENERATED,'N') VSD_BILLGENERATED from  visitkey,visit_doctors  "
            sqlstring = sqlstring & "where visitkey.vsc_slno = visit_doctors.VSC_SLNOUNIQ(+) and "
            sqlstring = sqlstring & "vsd_billgenerated='N' and pt_no= ?  And "
            sqlstring = sqlstring & "visitkey.VSC_MHCODE = ? "
            sqlstring = sqlstring & "order by vsc_slno desc  "

            command.CommandText = sqlstring
            ' OleDb binds "?" marks by position, so ptNo must be added before mhCode to match the
            ' query order.
            command.Parameters.AddWithValue("?", ptNo & "")
            command.Parameters.AddWithValue("?", mhCode & "")
            Using reader As OleDbDataReader = command.ExecuteReader()
                da.Load(reader)
            End Using

            GetPatientVisitSlNo = da
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPatientVisitSlNo = Nothing
        Finally
            command.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the PTC_CODE of the OPD counter whose OPDC_CODE equals counter; an unknown counter
    ''' gives an empty table rather than Nothing.
    ''' </summary>
    Public Function GetPatientCode(ByVal counter As String) As DataTable
        Dim appSett As New AppSettings
        Dim cmd As OleDbCommand
        Dim sqlstring As String = ""
        Dim conn As OleDbConnection
        Dim da As DataTable

        cmd = New OleDbCommand()
        conn = New OleDbConnection
        da = New DataTable

        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlstring = " select PTC_CODE  from opdmaster where OPDC_CODE= ? "

            cmd.CommandText = sqlstring
            cmd.Parameters.AddWithValue("?", counter & "")
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                da.Load(reader)
            End Using

            GetPatientCode = da


        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPatientCode = Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns phc_billno from phaparam for the given OuCode as a string, or Nothing if the query
    ''' or the conversion fails.
    ''' </summary>
    Public Function GetBillNoType(ByVal OuCode As String) As String
        Dim appSett As New AppSettings
        Dim cmd As New OleDbCommand
        Dim sqlstring As String = ""
        Dim conn As New OleDbConnection
        Dim strResult As String

        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlstring = " select phc_billno from phaparam where ou_code= ? "

            cmd.CommandText = sqlstring
            cmd.Parameters.AddWithValue("?", OuCode & "")
            ' ExecuteScalar returns the first column of the first row; CStr of a DBNull value
            ' raises InvalidCastException, which the Catch turns into a Nothing result.
            strResult = CStr(cmd.ExecuteScalar())

            GetBillNoType = strResult

        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetBillNoType = Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the insurance policy rows for a patient. When ipno is empty, policies are found
    ''' through the patient's visits at the hospital; otherwise through the admission record for
    ''' that ipno and hospital, and ptno is not used. Both forms return policy, insurer, scheme,
    ''' co-payment and customer columns.
    ''' </summary>
    Public Function GetPatientInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal ipno As String) As DataTable
        Dim appSett As New AppSettings
        Dim cmd As New OleDbCommand
        Dim sqlstring As String = ""
        Dim conn As New OleDbConnection
        Dim da As DataTable

        da = New DataTable

        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            If ipno = "" Then

                sqlstring = sqlstring & "SELECT POC_NAME ,nvl(visitkey.sc_code,'')sc_code, "
                sqlstring = sqlstring & "  INS_POLICYNO, "
                sqlstring = sqlstring & "  patinsurance.INS_SLNO, "
                sqlstring = sqlstring & "  insurancemaster.inc_desc, "
                sqlstring = sqlstring & "  schememast.scc_desc, "
                sqlstring = sqlstring & "  schememast.sc_code,patinsurance.in_code, "
                sqlstring = sqlstring & "  ptc_copayded_insslno, "
                ' Co-payment settings default to 'N' and '0' when unset, so callers always receive
                ' a value.
                sqlstring = sqlstring & "  nvl(IP_COPERBASEDON ,'N')IP_COPERBASEDON, "
                sqlstring = sqlstring & "  nvl(IP_COPAYMENTPER ,'0')IP_COPAYMENTPER, "
                ' Chooses the billing customer: a policy with no TPA code (Nvl gives 'N') uses the
                ' insurer's customer code, otherwise the TPA's. For example, a null Tp_Code yields
                ' Insurancemaster.Cu_Code.
                sqlstring = sqlstring & "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code "
                sqlstring = sqlstring & "FROM patinsurance , "
                sqlstring = sqlstring & "  POLICYMASTER , "
                sqlstring = sqlstring & "  visitkey, "
                sqlstring = sqlstring & "  insurancemaster, "
                sqlstring = sqlstring & "  schememast, "
                sqlstring = sqlstring & "  Tpamaster "
                sqlstring = sqlstring & "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                sqlstring = sqlstring & "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                sqlstring = sqlstring & "AND patinsurance.INS_SLNO  =visitkey.INS_SLNO "
                sqlstring = sqlstring & "AND patinsurance.in_code   = insurancemaster.in_code "
                ' Outer join on Tpamaster, so policies without a TPA are still returned.
                sqlstring = sqlstring & "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                sqlstring = sqlstring & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                sqlstring = sqlstring & "AND visitkey.pt_no         = ? "
                sqlstring = sqlstring & "AND visitkey.VSC_MHCODE    = ? "
                ' Parameters are added before CommandText is set; this works because OleDb binds
                ' them by position only when the command runs.
                cmd.Parameters.AddWithValue("?", ptno & "")
                cmd.Parameters.AddWithValue("?", mhcode & "")
            Else
                sqlstring = sqlstring & "SELECT POC_NAME , "
                sqlstring = sqlstring & "  INS_POLICYNO, "
                sqlstring = sqlstring & "  patinsurance.INS_SLNO, "
                sqlstring = sqlstring & "  insurancemaster.inc_desc, "
                sqlstring = sqlstring & "  schememast.scc_desc, "
                sqlstring = sqlstring & "  schememast.sc_code,patinsurance.in_code, "
                sqlstring = sqlstring & "  ptc_copayded_insslno, "
                sqlstring = sqlstring & "  nvl(IP_COPERBASEDON ,'N')IP_COPERBASEDON, "
                sqlstring = sqlstring & "  nvl(IP_COPAYMENTPER ,'0')IP_COPAYMENTPER, "
                sqlstring = sqlstring & "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code "
                sqlstring = sqlstring & "FROM patinsurance , "
                sqlstring = sqlstring & "  POLICYMASTER , "
                sqlstring = sqlstring & "  ipadmiss, "
                sqlstring = sqlstring & "  insurancemaster, "
                sqlstring = sqlstring & "  schememast, "
                sqlstring = sqlstring & "  Tpamaster "
                sqlstring = sqlstring & "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                sqlstring = sqlstring & "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                ' Admission form: joins the policy through ipadmiss.INS_SLNO, so only the policy
                ' recorded on that admission is returned.
                sqlstring = sqlstring & "AND patinsurance.INS_SLNO  =ipadmiss.INS_SLNO "
                sqlstring = sqlstring & "AND patinsurance.in_code   = insurancemaster.in_code "
                sqlstring = sqlstring & "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                sqlstring = sqlstring & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                sqlstring = sqlstring & "AND ipadmiss.ipno         = ? "
                sqlstring = sqlstring & "AND ipadmiss.IPC_MHCODE    = ? "
                cmd.Parameters.AddWithValue("?", ipno & "")
                cmd.Parameters.AddWithValue("?", mhcode & "")
            End If

            ' Both branches leave exactly two parameters bound, in the same order as the "?" marks
            ' of the query they built.
            cmd.CommandText = sqlstring
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                da.Load(reader)
            End Using

            GetPatientInsurance = da


        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPatientInsurance = Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

End Class
