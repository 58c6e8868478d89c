' Reads claim data from an Oracle database through OleDb: sender ids for a hospital, payer and
' receiver ids for an insurance code, and lists of IP and OP credit bills. The bill lists are
' filtered by claim status, audit flag, insurer or policy, and bill date. Every public method
' opens its own connection from AppSettings.GetConnectionString, builds SQL text with positional ?
' markers, binds values in the order the markers appear, loads the reader into a DataTable and
' disposes the command and connection in Finally. On any exception a method logs through
' AppSettings.SaveTextToFile and returns Nothing, so callers must tell Nothing (failure) apart
' from an empty table (no rows). The two bill queries share one filter scheme driven by
' EClaimGetinvoiceDto and use AddListParameters to turn comma-separated code lists into bound IN
' lists.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Configuration
Imports System.Web.UI
Imports System.Web
Imports System.Data.OleDb
Imports System.Data
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Partial Public Class EClaimDAL
    Inherits Page


    ''' <summary>
    ''' Returns the sender id column from Hospital or, when the setup has several hospitals, from
    ''' the MultiHospital row matching MHcode. When chkpharm is True, Hoc_Ossenderid is read but
    ''' aliased to Hoc_Senderid, so callers read one column name in either case. Only a hosMulti of
    ''' exactly "N" selects the Hospital table; any other value, including Nothing, takes the
    ''' MultiHospital branch and binds MHcode, with Nothing bound as an empty string.
    ''' </summary>
    Public Function GethospSenderID(ByVal chkpharm As Boolean, ByVal hosMulti As String, ByVal MHcode As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim oledbConnection As New OleDb.OleDbConnection()
        Dim oleDbCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim strSQLMain As String = ""
        Try
            oledbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oledbConnection.Open()
            oleDbCommand.Connection = oledbConnection
            If chkpharm = True Then
                If hosMulti = "N" Then
                    strSQLMain = "Select Hoc_Ossenderid As Hoc_Senderid From Hospital"
                Else
                    strSQLMain = "Select Hoc_Ossenderid As Hoc_Senderid From MultiHospital where MH_CODE=?"
                    oleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
                End If
            Else
                If hosMulti = "N" Then
                    strSQLMain = "Select Hoc_Senderid From Hospital"
                Else
                    strSQLMain = "Select Hoc_Senderid From MultiHospital where MH_CODE=?"
                    oleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
                End If
            End If
            oleDbCommand.CommandText = strSQLMain
            ' DataTable.Load reads every row before Using closes the reader, so the table stays
            ' usable after the connection is closed.
            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            oledbConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log line holds the declaring type, method name, exception message and the
            ' current request's RawUrl, so this path reads HttpContext.Current.Request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, is how failure reaches the caller.
            Return Nothing
        Finally
            ' Finally runs on both the return path and the exception path, so the connection is
            ' released even when Open or ExecuteReader throws; the explicit Close above only runs
            ' on success.
            oleDbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up Inc_Payerid and Inc_Receiverid for one insurance code in Insurancemaster. A Nothing
    ''' Inscode is bound as an empty string, and an unknown code yields an empty table rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetIncpayerID(ByVal Inscode As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim oledbConnection As New OleDb.OleDbConnection()
        Dim oleDbCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim strSQLMain As String = ""
        Try
            oledbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oledbConnection.Open()
            oleDbCommand.Connection = oledbConnection
            strSQLMain = "Select Inc_Payerid,Inc_Receiverid From Insurancemaster Where In_Code = ?"
            oleDbCommand.Parameters.AddWithValue("?", If(Inscode, ""))
            oleDbCommand.CommandText = strSQLMain
            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            oledbConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds one SQL statement over Disbillmast, Ipadmiss, Patinsurance, Patient and Policymaster
    ''' by appending condition fragments in a fixed order, binding each ? value at the moment its
    ''' fragment is appended. OleDb ignores the "?" names and binds purely by position. Any new
    ''' fragment must add its parameter at the same point it writes its marker, or every later value
    ''' shifts by one.
    ''' </summary>
    Public Function GetInvoiceIPdetails(ByVal _EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim oledbConnection As New OleDb.OleDbConnection()
        Dim oleDbCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim strSQLMain As String = ""
        Dim Multi As String
        ' The application setting Multi defaults to N when absent. The Policymaster MH_CODE filter
        ' further down is added only when both this setting and the DTO's Hospmulti are Y.
        Multi = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Multi) Then
            Multi = "N"
        End If
        Try
            oledbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oledbConnection.Open()
            oleDbCommand.Connection = oledbConnection

            ' Net adds Dmn_Netamt to both sales-tax amounts, each taken as 0 when null; for
            ' example, a net of 1000 with taxes 50 and null gives 1050.
            strSQLMain = "Select 'O' Type,Ipadmiss.Ip_No,Disbillmast.Dmc_Slno Slno,Dm_No BillNo,Disbillmast.Dmc_Cacr BillMode,(Nvl(Dmn_Netamt,0)+(nvl(DMN_SALESTAXCH,0)+nvl(DMN_SALESTAXCR,0))) Net, Nvl(Dmn_Ptpayable,0) Ptpay,Nvl(Dmn_Credit,0) Credit,Disbillmast.Pt_No,Ipadmiss.Ipd_Date StartDate,Ipadmiss.Ipd_Disc EndDate, "
            ' Falls back to the policy number when Inc_Memberid is null; because null is first
            ' replaced by N, a stored member id of exactly N also falls back.
            strSQLMain = strSQLMain & "Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, "
            strSQLMain = strSQLMain & "Patient.Ptc_Civilcardno,Disbillmast.Dmd_Date BillDate,Initcap(Patient.Ptc_Ptname) Ptname,Patinsurance.Ins_Slno,Ipadmiss.sc_code,DMC_HOLDREMARKS Hremarks,initcap(ptc_pttype)ptype, (Disbillmast.Ip_No)Ip_No,Disbillmast.DO_CODE Do_Code,Ipadmiss.IPD_DATE admitdate "
            ' The (+) is Oracle's outer-join marker, so a bill with no Patient row is still
            ' returned with null patient columns, while Ipadmiss, Patinsurance and Policymaster
            ' are inner joins.
            strSQLMain = strSQLMain & "From Disbillmast,Ipadmiss,Patinsurance,Patient,Policymaster Where Disbillmast.Ip_No = Ipadmiss.Ip_No And Disbillmast.Pt_No = Patient.Pt_No(+) And Patinsurance.Po_Code = Policymaster.Po_Code "
            If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                strSQLMain = strSQLMain & "And Disbillmast.MH_Code=? "
                oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
            End If
            ' With ChkTop set, the insurance row is the one recorded in dmc_copayded_insslno, and
            ' the later claim, credit and audit tests switch to the TOPUPCLAIM, COPAYDED_CREDIT
            ' and TPUPAUDIT columns; otherwise the admission's own Ins_Slno is used.
            If _EClaimGetinvoiceDto.ChkTop = True Then
                strSQLMain = strSQLMain & "And Disbillmast.dmc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                strSQLMain = strSQLMain & "And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno "
            End If
            ' Only bills with Dmc_Cacr R that are not cancelled are considered, with a null cancel
            ' flag counting as not cancelled.
            strSQLMain = strSQLMain & "And Disbillmast.Dmc_Cacr In ('R') And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' "
            ' With a sub reference number, bills match when they are linked to that number in
            ' Ins_Claimstatus for module IP and their Dmc_Claim (null read as T) is S. These can
            ' be OR-ed with still unclaimed bills. The two parentheses opened here close after the
            ' S test and at the final ") " below, so the OR stays inside the other And conditions.
            ' A Nothing subrefno makes Trim throw, which ends in the logged Nothing return.
            If _EClaimGetinvoiceDto.subrefno.Trim <> "" Then
                strSQLMain = strSQLMain & "And ((Disbillmast.Dmc_Slno In (Select Ins_Mainslno From Ins_Claimstatus Where Ins_Subno = ? "
                oleDbCommand.Parameters.AddWithValue("?", _EClaimGetinvoiceDto.subrefno.Trim)
                If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    strSQLMain = strSQLMain & "And Ins_Claimstatus.MH_Code=? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                strSQLMain = strSQLMain & "And Ins_Module = 'IP') And Nvl(Disbillmast.Dmc_Claim,'T') = 'S') "
                ' Chkpendbills widens the match to bills not yet claimed, tested on DMC_TOPUPCLAIM
                ' in the ChkTop variant and on Dmc_Claim with null read as N otherwise.
                If _EClaimGetinvoiceDto.Chkpendbills = True Then
                    If _EClaimGetinvoiceDto.ChkTop = True Then
                        strSQLMain = strSQLMain & "Or Disbillmast.DMC_TOPUPCLAIM = 'N' "
                    Else
                        strSQLMain = strSQLMain & "Or Nvl(Disbillmast.Dmc_Claim,'N') = 'N' "
                    End If
                End If
                strSQLMain = strSQLMain & ") "
            Else
                ' Without a sub reference, only unclaimed bills match; the ChkTop test has no Nvl,
                ' so a null DMC_TOPUPCLAIM does not match while a null Dmc_Claim does.
                If _EClaimGetinvoiceDto.ChkTop = True Then
                    strSQLMain = strSQLMain & "And Disbillmast.DMC_TOPUPCLAIM = 'N' "
                Else
                    strSQLMain = strSQLMain & "And Nvl(Disbillmast.Dmc_Claim,'N') = 'N' "
                End If
            End If

            ' The include block keeps rows whose Tp_Code is in TPAval, then either insurer codes
            ' in Ttextn or, with ChkNetwork, policy codes in sSelected. When both Multi and
            ' Hospmulti are Y, Policymaster is joined on TP_Code plus a bound MH_CODE instead of
            ' on In_Code.
            If _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    strSQLMain = strSQLMain & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                Else
                    strSQLMain = strSQLMain & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                ' AddListParameters runs while this string is being built, so its parameters are
                ' appended right after any ? added above, matching the marker order in the text.
                strSQLMain = strSQLMain & "And Patinsurance.Tp_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.TPAval) & ") "
                strSQLMain = strSQLMain & "And Patinsurance.In_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.Ttextn) & ") "
            ElseIf _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    strSQLMain = strSQLMain & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                Else
                    strSQLMain = strSQLMain & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                strSQLMain = strSQLMain & "And Patinsurance.Tp_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.TPAval) & ") "
                strSQLMain = strSQLMain & "And Policymaster.Po_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.sSelected) & ") "
            End If

            ' The exclude block is tested independently of the include block and keeps rows with a
            ' null Tp_Code; without ChkNetwork it treats Insval as a comma list of insurer codes.
            If _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    strSQLMain = strSQLMain & "AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                strSQLMain = strSQLMain & "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.Insval) & ") "
            ElseIf _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    strSQLMain = strSQLMain & "AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                strSQLMain = strSQLMain & "And Patinsurance.Tp_Code Is Null "
                ' In the network branch, Insval is bound as one whole value for
                ' Policymaster.In_Code, not split into a list, and the policy codes come from
                ' sSelected.
                strSQLMain = strSQLMain & "And Policymaster.In_Code = ? "
                oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.Insval, ""))
                strSQLMain = strSQLMain & "And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.sSelected) & ") "
            End If

            ' The dates are written into the text as dd/MM/yyyy literals rather than bound. The
            ' 00:00:00 and 23:59:59 times make both ends cover whole days, so when Fdate and Tdate
            ' fall on the same day, every bill dated that day at any time matches.
            strSQLMain = strSQLMain & "And Disbillmast.Dmd_Date >= To_Date('" & Format(_EClaimGetinvoiceDto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Disbillmast.Dmd_Date <= To_Date('" & Format(_EClaimGetinvoiceDto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' Only bills with a positive credit amount are returned, read from DMN_COPAYDED_CREDIT
            ' in the ChkTop variant and from Dmn_Credit otherwise, with null counting as 0.
            If _EClaimGetinvoiceDto.ChkTop = True Then
                strSQLMain = strSQLMain & " And Nvl(DMN_COPAYDED_CREDIT, 0) > 0"
            Else
                strSQLMain = strSQLMain & " And Nvl(Dmn_Credit, 0) > 0"
            End If
            ' Bills must also carry the audit flag Y; a null flag is read as N and excluded.
            If _EClaimGetinvoiceDto.ChkTop = True Then
                strSQLMain = strSQLMain & "AND NVL(DISBILLMAST.DMC_TPUPAUDIT,'N')='" & "Y" & "' "
            Else
                strSQLMain = strSQLMain & "AND NVL(DISBILLMAST.DMC_AUDIT,'N')='" & "Y" & "' "
            End If
            oleDbCommand.CommandText = strSQLMain
            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            oledbConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Mirrors GetInvoiceIPdetails for OP bills, joining Opbillmast to the Vw_Billsdetails rows of
    ''' module OPC and to Patient, Patinsurance and Policymaster. The fixed select and join text
    ''' goes into strSQLMain and every optional filter into Conditionstr, which is appended last.
    ''' The MH_code value bound before Conditionstr is built still precedes all condition
    ''' parameters, just as its marker precedes them in the final text.
    ''' </summary>
    Public Function GetInvoiceOPBilldetails(ByVal _EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim oledbConnection As New OleDb.OleDbConnection()
        Dim oleDbCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim strSQLMain As String = ""
        Dim Settlstr As String
        Dim Conditionstr As String
        Dim Multi As String
        Multi = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Multi) Then
            Multi = "N"
        End If
        Try
            oledbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oledbConnection.Open()
            oleDbCommand.Connection = oledbConnection
            Settlstr = ""
            Conditionstr = ""
            ' Net here is Opn_Netamt plus OPN_TOTTAX, each null taken as 0; for example, 800 plus
            ' 40 gives 840. VisitDate is formatted in SQL as dd/MM/yyyy text, while StartDate
            ' keeps the raw V.Vsd_Date.
            strSQLMain = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno,V.Billdate,(Nvl(Opn_Netamt,0)+NVL (opbillmast.OPN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay, Nvl(Opn_Credit,0) Credit,V.Do_Code,Ins_Opapprovalcode,Initcap(Patient.Ptc_Ptname) Ptname,Patinsurance.Ins_Slno,Opbillmast.sc_code,OPC_HOLDREMARKS Hremarks,initcap(ptc_pttype)ptype, Opbillmast.DO_CODE Do_code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate From Opbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster Where Opbillmast.Opc_Slno =  V.Moduleno "
            ' ChkTop links the insurance row through opc_copayded_insslno; otherwise the bill's
            ' own Ins_Slno is used.
            If _EClaimGetinvoiceDto.ChkTop = True Then
                strSQLMain = strSQLMain & "And Opbillmast.opc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                strSQLMain = strSQLMain & "And Opbillmast.Ins_Slno = Patinsurance.Ins_Slno "
            End If
            If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                strSQLMain = strSQLMain & " AND Opbillmast.MH_code=?  "
                oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
            End If
            ' Keeps only OPC view rows for bills with Opc_Cacr R that are not cancelled; Patient
            ' is outer-joined through (+), so bills without a patient row still appear.
            strSQLMain = strSQLMain & " And Patinsurance.Po_Code = Policymaster.Po_Code And Opbillmast.Pt_No = Patient.Pt_No(+) And Opc_Cacr In ('R') And V.Module = 'OPC' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' "
            ' Uses the same claim-status grouping as the IP query, matched against Ins_Claimstatus
            ' rows of module OP.
            If _EClaimGetinvoiceDto.subrefno.Trim <> "" Then
                Conditionstr = Conditionstr & "And ((Opbillmast.Opc_Slno In (Select Ins_Mainslno From Ins_Claimstatus Where Ins_Subno = ? "
                oleDbCommand.Parameters.AddWithValue("?", _EClaimGetinvoiceDto.subrefno.Trim)
                If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    Conditionstr = Conditionstr & " AND Ins_Claimstatus.MH_code=?  "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                Conditionstr = Conditionstr & "And Ins_Module = 'OP') And Nvl(Opbillmast.Opc_Claim,'T') = 'S') "
                If _EClaimGetinvoiceDto.Chkpendbills = True Then
                    If _EClaimGetinvoiceDto.ChkTop = True Then
                        Conditionstr = Conditionstr & "Or Opbillmast.OPC_TOPUPCLAIM  = 'N' "
                    Else
                        Conditionstr = Conditionstr & "Or Nvl(Opbillmast.Opc_Claim,'N') = 'N' "
                    End If
                End If
                Conditionstr = Conditionstr & ") "
            Else
                If _EClaimGetinvoiceDto.ChkTop = True Then
                    Conditionstr = Conditionstr & "And Opbillmast.OPC_TOPUPCLAIM = 'N' "
                Else
                    Conditionstr = Conditionstr & "And Nvl(Opbillmast.Opc_Claim,'N') = 'N' "
                End If
            End If
            ' The include and exclude filters follow the IP query exactly, each appending its
            ' IN-list parameters at the point where its markers are written.
            If _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    Conditionstr = Conditionstr & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                Else
                    Conditionstr = Conditionstr & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                Conditionstr = Conditionstr & "And Patinsurance.Tp_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.TPAval) & ") "
                Conditionstr = Conditionstr & "And Patinsurance.In_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.Ttextn) & ") "
            ElseIf _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    Conditionstr = Conditionstr & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                Else
                    Conditionstr = Conditionstr & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                Conditionstr = Conditionstr & "And Patinsurance.Tp_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.TPAval) & ") "
                Conditionstr = Conditionstr & "And Policymaster.Po_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.sSelected) & ") "
            End If
            If _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    Conditionstr = Conditionstr & "AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                Conditionstr = Conditionstr & "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.Insval) & ") "
            ElseIf _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If Multi = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    Conditionstr = Conditionstr & "AND POLICYMASTER.MH_CODE    = ? "
                    oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.MHCode, ""))
                End If
                Conditionstr = Conditionstr & "And Patinsurance.Tp_Code Is Null "
                Conditionstr = Conditionstr & "And Policymaster.In_Code = ? "
                oleDbCommand.Parameters.AddWithValue("?", If(_EClaimGetinvoiceDto.Insval, ""))
                Conditionstr = Conditionstr & "And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddListParameters(oleDbCommand, _EClaimGetinvoiceDto.sSelected) & ") "
            End If
            ' The date range is applied to Opd_Date, with the same whole-day bounds at both ends
            ' as the IP query.
            Conditionstr = Conditionstr & "And Opd_Date >= To_Date('" & Format(_EClaimGetinvoiceDto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Opd_Date <= To_Date('" & Format(_EClaimGetinvoiceDto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' A positive credit and audit flag Y are required, on OPN_COPAYDED_CREDIT and
            ' OPC_TPUPAUDIT in the ChkTop variant and on Opn_Credit and OPC_AUDIT otherwise.
            If _EClaimGetinvoiceDto.ChkTop = True Then
                Conditionstr = Conditionstr & "And Nvl( OPN_COPAYDED_CREDIT,0) > 0 "
                Conditionstr = Conditionstr & "AND NVL(OPBILLMAST.OPC_TPUPAUDIT,'N')= " & "'Y'" & " "
            Else
                Conditionstr = Conditionstr & "And Nvl(Opn_Credit,0) > 0 "
                Conditionstr = Conditionstr & "AND NVL(OPBILLMAST.OPC_AUDIT,'N')= " & "'Y'" & " "
            End If
            ' The condition text must come after the base text so the marker order still matches
            ' the order in which parameters were added.
            strSQLMain = strSQLMain & Conditionstr
            oleDbCommand.CommandText = strSQLMain
            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            oledbConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into one bound parameter per item and returns the matching
    ''' marker list for an IN clause. For example, "'A1', 'B2'" binds A1 and B2 and returns "?,?".
    ''' Nothing or an empty string splits into one empty item, giving a single ? bound to an empty
    ''' string, so the IN list is never empty.
    ''' </summary>
    Private Shared Function AddListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal listText As String) As String
        Dim items As String() = If(listText, "").Split(","c)
        Dim marks(items.Length - 1) As String
        For i As Integer = 0 To items.Length - 1
            ' The trim order matters: spaces outside the quotes go first, then the quotes, so a
            ' space inside the quotes, as in "' A'", stays in the bound value as " A".
            cmd.Parameters.AddWithValue("?", items(i).Trim().Trim("'"c))
            marks(i) = "?"
        Next
        Return String.Join(",", marks)
    End Function

End Class
