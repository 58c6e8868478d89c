' Builds and runs two Oracle-style queries that list invoice rows available for an e-claim. One
' query reads bill masters (module BIL) and the other reads receipt masters (module OPR), and both
' share the same filter chain: hospital, submission reference or pending status, TPA and insurer
' include/exclude lists, date range, positive credit and audit flag. Each query adds positional
' OleDb parameters in the same order as the `?` placeholders it appends, because OleDb binds by
' position and not by name. AddInListParameters turns a comma list into one parameter per item and
' returns the matching placeholders. Each query function returns a DataTable, or logs the error
' and returns Nothing.
Option Strict Off
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "BILL QUERY"

    ''' <summary>
    ''' Returns credit bill rows for the claim screen, with filters taken from the DTO flags. The
    ''' caller gets Nothing instead of an exception when anything fails, so it must test for Nothing
    ''' before using the result.
    ''' </summary>
    Public Function GetInvoiceBILdetails(ByVal _EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Dim Str As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sDt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim strMulti As String
        Str = ""
        ' A missing "Multi" setting counts as "N". Only "Y" here, together with Hospmulti "Y",
        ' switches the include and exclude branches to the policy-master hospital filter.
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim strtp As String = ""
            Dim strtp1 As String = ""
            ' Patient is outer-joined with (+), so bills without a patient row are kept. The
            ' Decode falls back to the policy number when the member id is null or is literally
            ' 'N'.
            str = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno,V.Billdate,(Nvl(Bmn_Netamt,0)+NVL (billmast.BMN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay, Nvl(Bmn_Credit,0) Credit,V.Do_Code,Initcap(V.Ptname) Ptname,Patinsurance.Ins_Slno,Billmast.sc_code,BMC_HOLDREMARKS Hremarks,initcap(ptc_pttype)ptype, (Billmast.Ip_No)Ip_No,Billmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate From Billmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster Where Billmast.Bmc_Slno =  V.Moduleno And Billmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.Po_Code = Policymaster.Po_Code And Billmast.Pt_No = Patient.Pt_No(+) And V.Module = 'BIL' And Billmast.Bmc_Cacr In ('R') And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            ' From here on, each AddWithValue must run in the same order as its `?` in the SQL
            ' text; moving one clause without its parameter shifts every later binding.
            If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                str = str & " AND Billmast.MH_CODE=? "
                cmd.Parameters.AddWithValue("@mh1", _EClaimGetinvoiceDto.MHCode & "")
            End If
            ' subrefno must not be Nothing: the Trim call would throw, and the method would then
            ' log the error and return Nothing.
            If _EClaimGetinvoiceDto.subrefno.Trim() <> "" Then
                ' With a submission reference, the result is bills already submitted under that
                ' reference (claim flag 'S'). It can also include unclaimed bills when
                ' Chkpendbills is set. The outer parentheses keep the Or from escaping the rest of
                ' the Where clause.
                str = str & "And ((Billmast.Bmc_Slno In (Select Ins_Mainslno From Ins_Claimstatus Where Ins_Subno = ? "
                cmd.Parameters.AddWithValue("@sub", _EClaimGetinvoiceDto.subrefno.Trim())
                If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & " AND Ins_Claimstatus.MH_CODE=? "
                    cmd.Parameters.AddWithValue("@mh2", _EClaimGetinvoiceDto.MHCode & "")
                End If
                ' Nvl defaults to 'T' here, so a null claim flag never matches 'S' and is not
                ' treated as submitted.
                str = str & "And Ins_Module = 'BL') And Nvl(Billmast.Bic_Claim,'T') = 'S') "
                If _EClaimGetinvoiceDto.Chkpendbills = True Then
                    str = str & "Or Nvl(Billmast.Bic_Claim,'N') = 'N' "
                End If
                str = str & ") "
            Else
                ' Without a reference, only unclaimed bills are returned; a null flag counts as
                ' unclaimed.
                str = str & "And Nvl(Billmast.Bic_Claim,'N') = 'N' "
            End If
            ' Include mode filters by TPA. Without ChkNetwork it also filters by the insurer list
            ' Ttextn, and with ChkNetwork it filters by the policy list sSelected instead.
            If _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    ' In multi-hospital mode, the patient policy is matched to the policy master
                    ' by TPA code and restricted to the hospital; otherwise it is matched by
                    ' insurer code.
                    str = str & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh3", _EClaimGetinvoiceDto.MHCode & "")
                Else
                    str = str & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                ' TPAval is wrapped in quotes so that it parses as one item even if it contains
                ' commas. For example, T01 becomes 'T01', which gives one parameter and a single
                ' `?`.
                str = str & "And Patinsurance.Tp_Code In (" & AddInListParameters(cmd, "'" & _EClaimGetinvoiceDto.TPAval & "'", "tp") & ") "
                str = str & "And Patinsurance.In_Code In (" & AddInListParameters(cmd, _EClaimGetinvoiceDto.Ttextn, "in") & ") "
            ElseIf _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh3", _EClaimGetinvoiceDto.MHCode & "")
                Else
                    str = str & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                str = str & "And Patinsurance.Tp_Code In (" & AddInListParameters(cmd, "'" & _EClaimGetinvoiceDto.TPAval & "'", "tp") & ") "
                str = str & "And Policymaster.Po_Code In (" & AddInListParameters(cmd, _EClaimGetinvoiceDto.sSelected, "po") & ") "
            End If
            ' The exclude blocks are independent of the include blocks, so both can add clauses
            ' when ChkInclude and ChkExclude are both set. Exclude means a direct insurer policy
            ' with no TPA code.
            If _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh4", _EClaimGetinvoiceDto.MHCode & "")
                End If
                ' Insval is quoted the same way as TPAval, so it becomes a single insurer
                ' parameter.
                str = str & "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (" & AddInListParameters(cmd, "'" & _EClaimGetinvoiceDto.Insval & "'", "ins") & ") "
            ElseIf _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh4", _EClaimGetinvoiceDto.MHCode & "")
                End If
                str = str & "And Patinsurance.Tp_Code Is Null "
                ' The network exclude path binds Insval as a plain parameter against the policy
                ' master's insurer. The policy list then narrows the result to the chosen
                ' policies.
                str = str & "And Policymaster.In_Code = ? "
                cmd.Parameters.AddWithValue("@insv", _EClaimGetinvoiceDto.Insval & "")
                str = str & "And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddInListParameters(cmd, _EClaimGetinvoiceDto.sSelected, "po") & ") "
            End If
            ' The date range covers whole days, from 00:00:00 on Fdate to 23:59:59 on Tdate, so
            ' equal Fdate and Tdate return that one day. Only rows with a positive credit amount
            ' are kept.
            str = str & "And Bmd_Date >= To_Date('" & Format(_EClaimGetinvoiceDto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(_EClaimGetinvoiceDto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And Nvl(Bmn_Credit,0) > 0 "
            ' ChkTop picks which audit flag must be 'Y'. A null flag counts as not audited, and
            ' that row is excluded.
            If _EClaimGetinvoiceDto.ChkTop = True Then
                str = str & " AND NVL(BMC_TPUPAUDIT,'N') ='Y' "
            Else
                str = str & " AND NVL(BMC_AUDIT,'N') ='Y' "
            End If
            cmd.CommandText = str
            ' The Using block disposes the reader before the connection closes. Load reads the
            ' whole result set into memory.
            Using Str1 = cmd.ExecuteReader()
                sDt.Load(Str1)
            End Using
            con.Close()
            Return sDt
        Catch ex As Exception
            ' Every exception, including the ArgumentException that AddInListParameters throws for
            ' a bad list, ends up here. The log gets the method name, message and request URL, and
            ' the caller gets Nothing.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both success and failure, so the connection is released even when Close was
            ' skipped.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "OPR QUERY"

    ''' <summary>
    ''' Mirrors GetInvoiceBILdetails against receipt masters. The differences are the Rpc/Rpn
    ''' columns, module 'OPR', claim-status module 'OB', Rpd_Date and the RPC audit flags. The
    ''' parameter order and filter branches are the same.
    ''' </summary>
    Public Function GetInvoiceOPRdetails(ByVal _EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Dim Str As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sDt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim strMulti As String
        Str = ""
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim strtp As String = ""
            Dim strtp1 As String = ""
            ' Ip_No is filled from the visit serial V.Vsc_Slno rather than from a master column.
            ' Callers that read Ip_No get a visit number for these rows.
            str = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno,V.Billdate,(Nvl(Rpn_Netamt,0)+NVL (receiptmast.RPN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay, Nvl(Rpn_Credit,0) Credit,V.Do_Code,Initcap(V.Ptname) Ptname,Patinsurance.Ins_Slno,Receiptmast.Sc_code,RPC_HOLDREMARKS Hremarks,initcap(ptc_pttype)ptype, (V.Vsc_Slno)Ip_No,Receiptmast.DO_CODE Do_Code,nvl(V.vsc_slno,'')visitno,to_char(nvl(V.vsd_date,''),'dd/MM/yyyy')VisitDate From Receiptmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster Where Receiptmast.Rpc_Slno =  V.Moduleno And Receiptmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.Po_Code = Policymaster.Po_Code And Receiptmast.Pt_No = Patient.Pt_No(+) And V.Module = 'OPR' And Receiptmast.Rpc_Cacr In ('R') And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' "
            If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                str = str & " AND Receiptmast.MH_CODE=? "
                cmd.Parameters.AddWithValue("@mh1", _EClaimGetinvoiceDto.MHCode & "")
            End If
            If _EClaimGetinvoiceDto.subrefno.Trim() <> "" Then
                str = str & "And ((Receiptmast.Rpc_Slno In (Select Ins_Mainslno From Ins_Claimstatus Where Ins_Subno = ? "
                cmd.Parameters.AddWithValue("@sub", _EClaimGetinvoiceDto.subrefno.Trim())
                If _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & " AND Ins_Claimstatus.MH_CODE=? "
                    cmd.Parameters.AddWithValue("@mh2", _EClaimGetinvoiceDto.MHCode & "")
                End If
                ' Claim-status rows for receipts are matched under module 'OB', not 'BL'.
                str = str & "And Ins_Module = 'OB') And Nvl(Receiptmast.Rpc_Claim,'T') = 'S') "
                If _EClaimGetinvoiceDto.Chkpendbills = True Then
                    str = str + "Or Nvl(Receiptmast.Rpc_Claim,'N') = 'N' "
                End If
                str = str & ") "
            Else
                str = str & "And Nvl(Receiptmast.Rpc_Claim,'N') = 'N' "
            End If
            If _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh3", _EClaimGetinvoiceDto.MHCode & "")
                Else
                    str = str & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                str = str & "And Patinsurance.Tp_Code In (" & AddInListParameters(cmd, "'" & _EClaimGetinvoiceDto.TPAval & "'", "tp") & ") "
                str = str & "And Patinsurance.In_Code In (" & AddInListParameters(cmd, _EClaimGetinvoiceDto.Ttextn, "in") & ") "
            ElseIf _EClaimGetinvoiceDto.ChkInclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "And Patinsurance.TP_Code = Policymaster.TP_Code AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh3", _EClaimGetinvoiceDto.MHCode & "")
                Else
                    str = str & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
                str = str & "And Patinsurance.Tp_Code In (" & AddInListParameters(cmd, "'" & _EClaimGetinvoiceDto.TPAval & "'", "tp") & ") "
                str = str & "And Policymaster.Po_Code In (" & AddInListParameters(cmd, _EClaimGetinvoiceDto.sSelected, "po") & ") "
            End If
            If _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = False Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh4", _EClaimGetinvoiceDto.MHCode & "")
                End If
                str = str & "And Patinsurance.Tp_Code Is Null And Patinsurance.In_Code = Policymaster.In_Code And Patinsurance.In_Code In (" & AddInListParameters(cmd, "'" & _EClaimGetinvoiceDto.Insval & "'", "ins") & ") "
            ElseIf _EClaimGetinvoiceDto.ChkExclude = True And _EClaimGetinvoiceDto.ChkNetwork = True Then
                If strMulti = "Y" And _EClaimGetinvoiceDto.Hospmulti = "Y" Then
                    str = str & "AND POLICYMASTER.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("@mh4", _EClaimGetinvoiceDto.MHCode & "")
                End If
                str = str & "And Patinsurance.Tp_Code Is Null "
                str = str & "And Policymaster.In_Code = ? "
                cmd.Parameters.AddWithValue("@insv", _EClaimGetinvoiceDto.Insval & "")
                str = str & "And Patinsurance.In_Code = Policymaster.In_Code And Policymaster.Po_Code In (" & AddInListParameters(cmd, _EClaimGetinvoiceDto.sSelected, "po") & ") "
            End If
            ' The same whole-day range applies, measured on the receipt date Rpd_Date.
            str = str & "And Rpd_Date >= To_Date('" & Format(_EClaimGetinvoiceDto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Rpd_Date <= To_Date('" & Format(_EClaimGetinvoiceDto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And Nvl(Rpn_Credit,0) > 0 "
            If _EClaimGetinvoiceDto.ChkTop = True Then
                str = str & " AND NVL(RPC_TPUPAUDIT,'N') = 'Y' "
            Else
                str = str & " AND NVL(RPC_AUDIT,'N') = 'Y' "
            End If
            cmd.CommandText = str
            Using Str1 = cmd.ExecuteReader()
                sDt.Load(Str1)
            End Using
            con.Close()
            Return sDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Splits a comma-separated list into items and adds one OleDb parameter per item. It returns a
    ''' matching run of `?` joined by commas, so the caller can place it inside IN (...). Items may
    ''' be bare or single-quoted, and a doubled quote inside quotes stands for one quote, so
    ''' 'O''Neil' yields O'Neil. A Nothing or empty list adds no parameters and returns an empty
    ''' string.
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal list As String, ByVal prefix As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        Dim text As String = If(list, "")
        Dim n As Integer = text.Length
        Dim i As Integer = 0
        ' Each pass reads exactly one item and then steps over the comma that follows it.
        While i < n
            While i < n AndAlso Char.IsWhiteSpace(text(i))
                i += 1
            End While
            Dim item As New System.Text.StringBuilder()
            ' A quoted item runs until a single closing quote, so commas inside the quotes stay
            ' part of the value.
            If i < n AndAlso text(i) = "'"c Then
                i += 1
                Dim closed As Boolean = False
                While i < n
                    If text(i) = "'"c Then
                        If i + 1 < n AndAlso text(i + 1) = "'"c Then
                            item.Append("'"c)
                            i += 2
                        Else
                            i += 1
                            closed = True
                            Exit While
                        End If
                    Else
                        item.Append(text(i))
                        i += 1
                    End If
                End While
                ' A missing closing quote throws. The query functions catch this and return
                ' Nothing.
                If Not closed Then
                    Throw New ArgumentException("Unterminated value in list.")
                End If
                While i < n AndAlso Char.IsWhiteSpace(text(i))
                    i += 1
                End While
                ' After a closing quote, only whitespace may come before the next comma or the
                ' end. For example, 'A'B throws, while 'A' , B gives A and B.
                If i < n AndAlso text(i) <> ","c Then
                    Throw New ArgumentException("Invalid value in list.")
                End If
            Else
                ' A bare item runs up to the next comma and is trimmed, so " A , B" gives A and B.
                ' An empty slot, as in "A,,B", becomes an empty-string parameter.
                Dim start As Integer = i
                While i < n AndAlso text(i) <> ","c
                    i += 1
                End While
                item.Append(text.Substring(start, i - start).Trim())
            End If
            ' The parameter name is the prefix plus the current parameter count, for example @tp3.
            ' This keeps names unique across calls; the position in the collection is what binds
            ' the value.
            cmd.Parameters.AddWithValue("@" & prefix & cmd.Parameters.Count.ToString(), item.ToString())
            placeholders.Add("?")
            ' This skips the comma. On the last item it moves past the end, so a trailing comma,
            ' as in "A,", gives just one item.
            i += 1
        End While
        Return String.Join(",", placeholders.ToArray())
    End Function

End Class
