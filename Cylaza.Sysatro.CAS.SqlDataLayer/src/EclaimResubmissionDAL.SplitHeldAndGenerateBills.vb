' Runs Oracle queries over OleDb for e-claim resubmission. It finds a bill's matching PBL bill
' rows under insurer or third-party filters, counts a bill's denial lines by save status, checks
' whether all of a bill's denial lines are held, reads the hospital table's central-hospital
' column and lists a bill's denial lines with their descriptions. Every public method opens its
' own connection from AppSettings, sets sClinicalUser from it, reads results into DataTables, and
' on any exception logs through SaveTextToFile and returns Nothing. Most filter values are bound
' as positional ? parameters, so each method adds them in exactly the order their ? markers appear
' in the final SQL text. AddInListParameters expands comma lists into one marker per item.
Imports System.Data.OleDb
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Configuration
Imports System.Data
Imports System.Web
Partial Public Class EclaimResubmissionDAL
#Region "SPLIT BILLS"
    ''' <summary>
    ''' Returns bill rows with patient, visit, insurance and claim-submission columns, or Nothing
    ''' after logging an error. A row is kept only when the bill is in module PBL, has Bmc_Cacr 'R',
    ''' is not cancelled and has a positive amount. Patient and Ins_Claimstatus are outer-joined
    ''' (the latter only to 'PH' rows with status 'S'), so a bill with no such rows still appears
    ''' with blank columns.
    ''' </summary>
    Public Function GetPharmacysplitBills(ByVal _dto As Core.EclaimResubmissionDto) As DataTable
        Dim apset As New AppSettings
        Dim cn As String = ""
        Dim ds As String = ""
        Dim Msg As String = ""
        Dim dt As New DataTable
        Dim command As New OleDbCommand
        Dim Connection4 As New OleDbConnection
        Dim da As OleDbDataAdapter
        ' The Multi setting defaults to "N" when absent from configuration; it only matters
        ' together with Hosmulti = "Y" in the TPA blocks below.
        Dim str_Multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(str_Multi) = True Then
            str_Multi = "N"
        End If

        Try
            sClinicalUser = apset.GetClinicalUser()
            Connection4.ConnectionString = apset.GetConnectionString
            Connection4.Open()
            command.Connection = Connection4
            ' ds holds the optional hospital filter; its ? is bound third, right after bill number
            ' and year, so it must stay ahead of every clause appended later.
            If _dto.Hosmulti = "Y" Then
                ds = " AND Pbillmast.MH_Code=? "
            Else
                ds = ""
            End If
            ' Both branches build the same text, with ds joined at the end either way; the year is
            ' compared with the first four characters of Moduleno.
            If _dto.split = "Y" Then
                cn = "Select V.PT_NO,V.Moduleno BillSlno,Initcap(V.Ptname) Patname,initcap(ptc_pttype)ptype,to_char(nvl(V.BILLDATE,''),'dd/MM/yyyy') BILLDATE, " & _
    "(Patinsurance.ins_slno)ins_slno,(V.vsc_slno)ip_no,Pbillmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate,nvl(PTC_PATIENTIMAGENAME,'') PatientPhoto,nvl(Pbillmast.SC_CODE,'')SC_CODE,to_char(nvl(Ins_Date,''),'dd/MM/yyyy')InssubDate,nvl(Ins_Policyno,'')Ins_Policyno " & _
    "From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,Ins_Claimstatus " & _
    "Where Pbillmast.Bmc_Slno =  V.Moduleno " & _
    "And Patinsurance.Po_Code = Policymaster.Po_Code " & _
    "And Pbillmast.Pt_No = Patient.Pt_No(+) " & _
    "And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' " & _
    "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
    "And V.Billno=? " & _
    "And substr(V.Moduleno,1,4)=?  and Pbillmast.Bmc_Slno =Ins_Claimstatus.Ins_Mainslno(+) and INS_MODULE(+)='PH' and INS_STATUS(+)='S' " & ds
            Else
                cn = "Select V.PT_NO,V.Moduleno BillSlno,Initcap(V.Ptname) Patname,initcap(ptc_pttype)ptype,to_char(nvl(V.BILLDATE,''),'dd/MM/yyyy') BILLDATE, " & _
    "(Patinsurance.ins_slno)ins_slno,(V.vsc_slno)ip_no,Pbillmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate,nvl(PTC_PATIENTIMAGENAME,'') PatientPhoto,nvl(Pbillmast.SC_CODE,'')SC_CODE,to_char(nvl(Ins_Date,''),'dd/MM/yyyy')InssubDate,nvl(Ins_Policyno,'')Ins_Policyno " & _
    "From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,Ins_Claimstatus " & _
    "Where Pbillmast.Bmc_Slno =  V.Moduleno " & _
    "And Patinsurance.Po_Code = Policymaster.Po_Code " & _
    "And Pbillmast.Pt_No = Patient.Pt_No(+) " & _
    "And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' " & _
    "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
    "And V.Billno=? " & _
    "And substr(V.Moduleno,1,4)=?  and Pbillmast.Bmc_Slno =Ins_Claimstatus.Ins_Mainslno(+) and INS_MODULE(+)='PH' and INS_STATUS(+)='S' "
                cn = cn & ds
            End If
            ' Bound in ? order: bill number, then year, then hospital code only when ds was added;
            ' a Nothing value is sent as an empty string.
            command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            command.Parameters.AddWithValue("?", If(_dto.Year, ""))
            If _dto.Hosmulti = "Y" Then
                command.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
            End If
            ' The top-up flag picks which insurance serial on the bill links to Patinsurance:
            ' bmc_copayded_insslno for top-ups, Ins_Slno otherwise. The same flag picks the amount
            ' column tested at the end.
            If _dto.TopUp = True Then
                cn = cn & "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                cn = cn & "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
            End If
            ' The TPA and insurer blocks are separate Ifs, so with both flags set both sets of
            ' clauses are appended. With neither set, only the Po_Code join ties policy to patient
            ' insurance.
            If _dto.Tpa = True And _dto.network = False Then
                ' In a multi-hospital setup the policy is matched on TP code and restricted to the
                ' hospital code in session "HoCode"; otherwise policy and patient insurance are
                ' matched on insurer code. The session value must exist, because ToString is
                ' called on it; if it is missing, the exception is logged and Nothing is returned.
                If str_Multi = "Y" And _dto.Hosmulti = "Y" Then
                    cn = cn & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                Else
                    cn = cn & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                ' TpCode is wrapped in quotes so AddInListParameters keeps it as one value even if
                ' it holds commas or spaces. For example, T01 becomes 'T01', adds one parameter
                ' T01 and yields a single ?, while Incodelist is split on its commas.
                cn = cn & "And Patinsurance.Tp_Code In (" & AddInListParameters(command, "'" & _dto.TpCode & "'") & ") "
                cn = cn & "And Patinsurance.In_Code In (" & AddInListParameters(command, _dto.Incodelist) & ") "
            ElseIf _dto.Tpa = True And _dto.network = True Then
                If str_Multi = "Y" And _dto.Hosmulti = "Y" Then
                    cn = cn & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                Else
                    cn = cn & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                cn = cn & "And Patinsurance.Tp_Code In (" & AddInListParameters(command, "'" & _dto.TpCode & "'") & ") "
                cn = cn & "And Policymaster.Po_Code In (" & AddInListParameters(command, _dto.Pocodelist) & ") "
            End If
            ' Direct-insurer bills require a null TP code. The non-network form takes one quoted
            ' insurer code; the network form binds InCode on its own and narrows to the listed
            ' policy codes.
            If _dto.Insurance = True And _dto.network = False Then
                cn = cn & "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (" & AddInListParameters(command, "'" & _dto.InCode & "'") & ") "
            ElseIf _dto.Insurance = True And _dto.network = True Then
                cn = cn & "And Patinsurance.Tp_Code Is Null "
                ' InCode is added before the policy list because its ? precedes the IN list in the
                ' appended text.
                command.Parameters.AddWithValue("?", If(_dto.InCode, ""))
                cn = cn & "And Policymaster.In_Code = ? And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddInListParameters(command, _dto.Pocodelist) & ") "
            End If
            ' Only rows with a positive BMN_COPAYDED_CREDIT (top-ups) or Bmn_Credit (otherwise)
            ' are returned; a NULL counts as zero and is excluded.
            If _dto.TopUp = True Then
                cn = cn & "And Nvl(BMN_COPAYDED_CREDIT,0) > 0 "
            Else
                cn = cn & "And Nvl(Bmn_Credit,0) > 0 "
            End If
            command.CommandText = cn
            ' Load reads every row before the reader is disposed, so the connection can be closed
            ' before the table is returned.
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt.Load(Reader4)
            End Using
            Connection4.Close()
            Return dt
        Catch ex As Exception
            ' Errors are logged with class, method, message and the current request URL, then
            ' swallowed; callers see Nothing and must check for it.
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Command and connection are disposed whether the query succeeded or failed.
            command.Dispose()
            Connection4.Dispose()
        End Try
    End Function
#End Region

#Region "Denialstatus"
    ''' <summary>
    ''' Returns a one-row table whose count column is the number of denial lines for the bill with
    ''' status 'Y' and savestatus 'Y' in the date range and rem_no, or Nothing on error.
    ''' substr(billno,5) drops the first four characters of the stored billno, so a stored 12340567
    ''' matches Billno 0567.
    ''' </summary>
    Public Function EclaimDenialSavestatusY(ByVal _dto As Core.EclaimResubmissionDto) As DataTable
        Dim apset As New AppSettings
        Dim dtstr1 As String = ""
        Dim cn As String = ""
        Dim command As New OleDbCommand
        Dim Connection4 As New OleDbConnection
        Dim dt As New DataTable
        Try
            sClinicalUser = apset.GetClinicalUser()
            Connection4.ConnectionString = apset.GetConnectionString
            Connection4.Open()
            cn = "select count(*)count  from eclaimdenial where substr(billno,5)=? and status='Y' and savestatus='Y' "
            command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            ' With GenerateBill set, already generated lines are counted too; otherwise only lines
            ' whose genstatus is NULL or 'N' are counted.
            If _dto.GenerateBill = True Then
            Else
                cn = cn + " AND nvl(genstatus,'N')='N' "
            End If
            ' Dates are formatted into the text, not bound, so they add no ? marker. The range
            ' runs from 00:00:00 on Fdate to 23:59:59 on Tdate, so equal dates cover one whole
            ' day, and rem_no's ? follows Billno's.
            cn = cn & "And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
    "And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and rem_no=?"
            command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
            command.Connection = Connection4
            command.CommandText = cn
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt.Load(Reader4)
            End Using
            Connection4.Close()
            Return dt
        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection4.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the count of savestatus 'N' lines for the bill; when that count is zero it returns
    ''' the count of savestatus 'H' lines instead. For example, N count 3 returns 3, while N count 0
    ''' with 2 held lines returns 2. A result of 0 means neither kind was found.
    ''' </summary>
    Public Function EclaimDenialSavestatusN(ByVal _dto As Core.EclaimResubmissionDto) As DataTable
        Dim apset As New AppSettings
        Dim dtstr1 As String = ""
        Dim cn As String = ""
        Dim command As New OleDbCommand
        Dim Connection4 As New OleDbConnection
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try
            sClinicalUser = apset.GetClinicalUser()
            Connection4.ConnectionString = apset.GetConnectionString
            Connection4.Open()
            cn = "select count(*)count  from eclaimdenial where substr(billno,5)=? and status='Y' and savestatus='N' "
            command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            If _dto.GenerateBill = True Then
            Else
                cn = cn + " AND nvl(genstatus,'N')='N' "
            End If
            cn = cn & "And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
    "And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and rem_no=?"
            command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
            command.Connection = Connection4
            command.CommandText = cn
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt.Load(Reader4)
            End Using
            ' Val turns the count text into a number; the held-line query runs only when the 'N'
            ' count is exactly 0.
            If dt.Rows.Count > 0 Then
                If Val(dt.Rows(0).Item(0).ToString()) = 0 Then
                    ' This query has no genstatus clause whatever GenerateBill is, so generated
                    ' and ungenerated held lines are counted alike.
                    cn = "select count(*)count  from eclaimdenial where substr(billno,5)=? and status='Y' and savestatus='H' " & _
               "And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
    "And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and rem_no=?"
                    ' The command is reused, so its parameters are cleared and rebound in the new
                    ' ? order: bill number, then rem_no.
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                    command.Connection = Connection4
                    command.CommandText = cn
                    Using Reader4 As OleDbDataReader = command.ExecuteReader()
                        dt1.Load(Reader4)
                    End Using
                    Connection4.Close()
                    Return dt1
                Else
                    Connection4.Close()
                    Return dt
                End If
            Else
                Connection4.Close()
                Return dt
            End If
        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection4.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the bill has at least one status 'Y' denial line in the range and all
    ''' of them have savestatus 'H'. For example, 3 total and 3 held gives True, 3 total and 2 held
    ''' gives False, and 0 total gives False. On error, Return Nothing becomes False in this Boolean
    ''' function.
    ''' </summary>
    Public Function GetHoldedBills(ByVal _dto As Core.EclaimResubmissionDto) As Boolean
        Dim apset As New AppSettings
        Dim cn As String = ""
        Dim ds As String = ""
        Dim hstr As String = ""
        Dim Count_Total As Integer
        Dim Count_Holded As Integer
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim command As New OleDbCommand
        Dim Connection4 As New OleDbConnection
        Dim da As OleDbDataAdapter
        Dim str_Multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(str_Multi) = True Then
            str_Multi = "N"
        End If
        Try
            sClinicalUser = apset.GetClinicalUser()
            Connection4.ConnectionString = apset.GetConnectionString
            Connection4.Open()
            command.Connection = Connection4
            hstr = _dto.Hosmulti
            cn = "select count(*)count  from eclaimdenial where substr(billno,5)=? and status='Y' "
            command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            If _dto.GenerateBill = True Then
            Else
                cn = cn + " AND nvl(genstatus,'N')='N' "
            End If
            cn = cn & "And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
    "And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and rem_no=?"
            command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
            ' With Hosmulti "Y" both counts are limited to the hospital code in session "hoCode",
            ' and a missing value binds as an empty string. Its ? is last in the text, so it is
            ' added last.
            If hstr = "Y" Then
                cn = cn + " and eclaimdenial.mh_code=? "
                command.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            End If
            command.Connection = Connection4
            command.CommandText = cn
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt.Load(Reader4)
            End Using
            ' Count_Total stays 0 if no row is read, which the final check treats as not held.
            If dt.Rows.Count > 0 Then
                Count_Total = Val(dt.Rows(0).Item(0).ToString())
            End If
            ' This count applies the same genstatus filter as the total count.
            cn = "select count(*)count  from eclaimdenial where substr(billno,5)=? and status='Y'and savestatus='H' " & _
                "And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
    "And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and rem_no=?"
            If _dto.GenerateBill = False Then
                cn = cn + " AND nvl(genstatus,'N')='N' "
            End If
            ' The second query reuses the command, so parameters are rebound: bill number, rem_no,
            ' then hospital code. The genstatus clause carries no marker.
            command.Parameters.Clear()
            command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
            If hstr = "Y" Then
                cn = cn + " and eclaimdenial.mh_code=? "
                command.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            End If
            command.Connection = Connection4
            command.CommandText = cn
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt1.Load(Reader4)
            End Using
            If dt1.Rows.Count > 0 Then
                Count_Holded = Val(dt1.Rows(0).Item(0).ToString())
            End If
            Connection4.Close()
            If Count_Total <> 0 Then
                If Count_Total = Count_Holded Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection4.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns HOC_CENTRALHOSPITAL from every row of hospital, unfiltered, or Nothing on error;
    ''' callers read the value from the table.
    ''' </summary>
    Public Function GetMultihosp() As DataTable
        Dim apset As New AppSettings
        Dim cn As String = ""
        Dim ds As String = ""
        Dim dt As New DataTable
        Dim command As New OleDbCommand
        Dim Connection4 As New OleDbConnection
        Dim da As OleDbDataAdapter
        Try
            sClinicalUser = apset.GetClinicalUser()
            Connection4.ConnectionString = apset.GetConnectionString
            Connection4.Open()
            cn = "select HOC_CENTRALHOSPITAL from hospital"
            command.Connection = Connection4
            command.CommandText = cn
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt.Load(Reader4)
            End Using
            Connection4.Close()
            Return dt
        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection4.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one bill's denial lines, joined to their denial description and ordered by serial
    ''' number then bill number; lines whose code has no Eclaimdenialcode row are dropped. The two
    ''' branches differ only in that, without GenerateBill, lines with any non-null genstatus are
    ''' excluded, 'N' included, unlike the count methods.
    ''' </summary>
    Public Function GetGenerateBills(ByVal _dto As Core.EclaimResubmissionDto) As DataTable
        Dim apset As New AppSettings
        Dim cn As String = ""
        Dim ds As String = ""
        Dim hstr As String = ""
        Dim dt As New DataTable
        Dim command As New OleDbCommand
        Dim Connection4 As New OleDbConnection
        Dim da As OleDbDataAdapter
        Dim str_Multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(str_Multi) = True Then
            str_Multi = "N"
        End If
        Try
            sClinicalUser = apset.GetClinicalUser()
            Connection4.ConnectionString = apset.GetConnectionString
            Connection4.Open()
            command.Connection = Connection4
            hstr = _dto.Hosmulti
            If _dto.GenerateBill = True Then
                ds = "Select (serialno)Slno,Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,Netamount,Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status,  eclaimcomment,eclaimtype,correctionamt,correctioncopay,COPAY,eclaimwriteoff,internalcomment,savestatus,pd_code,ACTIVITYID,edc_rejcatcode,initcap(CANCELREASON.RSC_DESC) RSC_DESC From Eclaimdenial,Eclaimdenialcode,CANCELREASON Where " & _
                " Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) And Substr(Billno,5)=? And substr(billno,1,4)=? And module=? and REM_NO =? "
                command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                ' The year is the first four characters of BillSlno, compared with the start of
                ' the stored billno; for example, ABCD0099 gives ABCD. A BillSlno shorter than
                ' four characters makes Substring throw, so the method logs and returns Nothing.
                command.Parameters.AddWithValue("?", _dto.BillSlno.Substring(0, 4))
                command.Parameters.AddWithValue("?", If(_dto.Modules, ""))
                command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                ' Top-up requests get only lines with ECC_TOPUPCLAIM 'Y'; others get 'N' or
                ' unflagged lines, since NULL reads as 'N'.
                If _dto.TopUp = True Then
                    ds = ds + " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'Y' "
                Else
                    ds = ds + " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'N' "
                End If
                ' NegAmount drops lines with a negative copay; a NULL copay counts as 0 and is
                ' kept.
                If _dto.NegAmount = True Then
                    ds = ds + " AND nvl(copay,0) >= 0 "
                End If
                ' The hospital ? is the only marker after rem_no, so it is bound fifth.
                If hstr = "Y" Then
                    ds = ds + " and eclaimdenial.mh_code=? "
                    command.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                End If
                ' CANCELREASON is outer-joined, so lines without a rejection category are kept
                ' with a null RSC_DESC.
                ds = ds + " and  Eclaimdenial.edc_rejcatcode = CANCELREASON.RS_CODE(+) "
                ds = ds + "order by Slno,Billno"
            Else
                ds = "Select (serialno)Slno,Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,Netamount,Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status,  eclaimcomment,eclaimtype,correctionamt,correctioncopay,COPAY,eclaimwriteoff,internalcomment,savestatus,pd_code,ACTIVITYID,edc_rejcatcode,initcap(CANCELREASON.RSC_DESC) RSC_DESC  From Eclaimdenial,Eclaimdenialcode,CANCELREASON Where " & _
                " Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) And Substr(Billno,5)=? And substr(billno,1,4)=? And module=? And genstatus is null and REM_NO =? "
                command.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                command.Parameters.AddWithValue("?", _dto.BillSlno.Substring(0, 4))
                command.Parameters.AddWithValue("?", If(_dto.Modules, ""))
                command.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                If _dto.TopUp = True Then
                    ds = ds + " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'Y' "
                Else
                    ds = ds + " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'N' "
                End If
                If _dto.NegAmount = True Then
                    ds = ds + " AND nvl(copay,0) >= 0 "
                End If
                If hstr = "Y" Then
                    ds = ds + " and eclaimdenial.mh_code=? "
                    command.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                End If
                ds = ds + " and  Eclaimdenial.edc_rejcatcode = CANCELREASON.RS_CODE(+) "
                ds = ds + "order by Slno,Billno"
            End If
            command.Connection = Connection4
            command.CommandText = ds
            Using Reader4 As OleDbDataReader = command.ExecuteReader()
                dt.Load(Reader4)
            End Using
            Connection4.Close()
            Return dt
        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection4.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Splits a comma-separated list into values, binds each as its own ? parameter and returns the
    ''' comma-joined markers for use inside IN (...). Outside quotes whitespace is dropped and a
    ''' comma ends a value; inside single quotes every character is kept. For example, 'A1',
    ''' 'B''2',C 3 adds A1, B'2 and C3 and returns ?,?,?. Parameters are appended to the end of the
    ''' command's list, so the call must come where its markers fall in the SQL.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal command As OleDbCommand, ByVal list As String) As String
        Dim values As New List(Of String)
        Dim current As New System.Text.StringBuilder()
        Dim inQuote As Boolean = False
        Dim text As String = If(list, "")
        Dim i As Integer = 0
        While i < text.Length
            Dim c As Char = text(i)
            If inQuote Then
                If c = "'"c Then
                    ' Inside a quoted value a doubled quote stands for one quote: one is kept and
                    ' the pair is skipped.
                    If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                        current.Append(c)
                        i += 1
                    Else
                        inQuote = False
                    End If
                Else
                    current.Append(c)
                End If
            ElseIf c = "'"c Then
                inQuote = True
            ElseIf c = ","c Then
                ' A comma outside quotes closes the current value even when it is empty, so A,,B
                ' yields A, an empty value and B.
                values.Add(current.ToString())
                current.Length = 0
            ElseIf Not Char.IsWhiteSpace(c) Then
                current.Append(c)
            End If
            i += 1
        End While
        ' The last value is added after the loop, so n unquoted commas give n+1 values, and an
        ' empty or Nothing list still binds one empty value and returns a single ?.
        values.Add(current.ToString())
        Dim placeholders As New List(Of String)
        For Each value As String In values
            command.Parameters.AddWithValue("?", value)
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function
End Class
