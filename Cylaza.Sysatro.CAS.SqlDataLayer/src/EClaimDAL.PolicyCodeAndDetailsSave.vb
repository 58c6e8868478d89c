' Reads policy and insurance-company codes for a submission number from two e-claim detail tables,
' and saves an edited e-claim inside one transaction. Each method opens its own OleDb connection
' from AppSettings and builds SQL with positional "?" placeholders. When GetMultihosp returns "Y",
' each method appends a hospital-code filter, usually bound from the session's "HoCode" value.
' AddSqlParameter binds values strictly in call order, so the order of placeholders in the SQL
' text must match the order of the calls. The read methods return a DataTable, or Nothing after
' logging an error; the save returns True after commit or False after rollback.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports System.Web.UI

Partial Public Class EClaimDAL
    Inherits Page

    ''' <summary>
    ''' OleDb matches parameters by position, not by name, so every parameter is named "?" and the
    ''' order of calls is what pairs a value with its placeholder. Nothing is turned into
    ''' DBNull.Value so the column receives SQL NULL rather than a parameter with no value.
    ''' </summary>
    Private Shared Sub AddSqlParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then value = DBNull.Value
        cmd.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' Returns the distinct in_Code values from CEEDECLAIMLOGSUBDETL for one CEN_SUBNO. No matching
    ''' rows gives an empty table, while any exception gives Nothing, so callers must handle both
    ''' results.
    ''' </summary>
    Public Function GetIncodeCeed(ByVal subNo As String) As DataTable
        Dim N As New AppSettings
        Dim objSqlDA As OleDbConnection = New OleDbConnection
        Dim objCMD As OleDbCommand = New OleDbCommand
        Dim objDT As New DataTable
        Dim sSQL As String = ""
        Dim sMultiHosp As String
        Dim sMH_code As String = ""
        Dim sHoCode As String = ""

        Try

            objSqlDA.ConnectionString = N.GetConnectionString()
            objSqlDA.Open()

            sMultiHosp = GetMultihosp()
            If sMultiHosp = "Y" Then
                ' If the session holds no HoCode, ToString throws and the Catch logs the error and
                ' returns Nothing.
                sHoCode = HttpContext.Current.Session("HoCode").ToString().Trim()
                sMH_code = " And CEEDECLAIMLOGSUBDETL.MH_CODE=?"
            Else
                sMH_code = ""
            End If

            objCMD.Connection = objSqlDA

            ' With multi-hospital on and HoCode "H1", the text ends "CEN_SUBNO  = ? And
            ' CEEDECLAIMLOGSUBDETL.MH_CODE=?" and binds subNo and then "H1".
            sSQL = "Select distinct in_Code From CEEDECLAIMLOGSUBDETL Where CEN_SUBNO  = ?" & sMH_code

            objCMD.CommandText = sSQL
            ' subNo must be added before the hospital code because it fills the first placeholder.
            AddSqlParameter(objCMD, subNo)
            If sMultiHosp = "Y" Then
                AddSqlParameter(objCMD, sHoCode)
            End If

            ' Load reads every row into the table, and the reader is closed before the connection
            ' is, so the returned table does not depend on the connection.
            Using objReader As OleDbDataReader = objCMD.ExecuteReader()
                objDT.Load(objReader)
            End Using

            objSqlDA.Close()

            ' On success the connection has already been closed here; on failure the Dispose calls
            ' in Finally release it.
            Return objDT
        Catch ex As Exception
            ' Records the class, the method, the message and the requested URL; it reads
            ' HttpContext.Current, so it assumes a web request is in progress.
            N.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCMD.Dispose()
            objSqlDA.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetIncodeCeed, but reads Ins_Eclaimsubdetl keyed by Inn_Subno and returns
    ''' po_Code with in_code. The session is read before the connection opens, so a missing HoCode
    ''' fails without opening a connection.
    ''' </summary>
    Public Function GetPolicycode(ByVal subNo As String) As DataTable
        Dim N As New AppSettings
        Dim objSqlDA As OleDbConnection = New OleDbConnection
        Dim objCMD As OleDbCommand = New OleDbCommand
        Dim objDT As New DataTable
        Dim sSQL As String = ""
        Dim sMultiHosp As String
        Dim sMH_code As String = ""
        Dim sHoCode As String = ""

        Try

            sMultiHosp = GetMultihosp()
            If sMultiHosp = "Y" Then
                sHoCode = HttpContext.Current.Session("HoCode").ToString().Trim()
                sMH_code = " And Ins_Eclaimsubdetl.MH_CODE=?"
            Else
                sMH_code = ""
            End If

            objSqlDA.ConnectionString = N.GetConnectionString()
            objSqlDA.Open()

            objCMD.Connection = objSqlDA
            ' Distinct applies to the pair: one po_Code seen with two different in_code values
            ' yields two rows.
            sSQL = "Select distinct po_Code,in_code From Ins_Eclaimsubdetl Where Inn_Subno = ?" & sMH_code
            objCMD.CommandText = sSQL
            AddSqlParameter(objCMD, subNo)
            If sMultiHosp = "Y" Then
                AddSqlParameter(objCMD, sHoCode)
            End If

            Using objReader As OleDbDataReader = objCMD.ExecuteReader()
                objDT.Load(objReader)
            End Using

            objSqlDA.Close()

            Return objDT
        Catch ex As Exception
            N.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCMD.Dispose()
            objSqlDA.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gives the po_Code and in_code pairs from CEEDECLAIMLOGSUBDETL keyed by CEN_SUBNO, mirroring
    ''' GetPolicycode for that table.
    ''' </summary>
    Public Function GetPolicycodeCeed(ByVal subNo As String) As DataTable
        Dim N As New AppSettings
        Dim objSqlDA As OleDbConnection = New OleDbConnection
        Dim objCMD As OleDbCommand = New OleDbCommand
        Dim objDT As New DataTable
        Dim sSQL As String = ""
        Dim sMultiHosp As String
        Dim sMH_code As String = ""
        Dim sHoCode As String = ""

        Try

            objSqlDA.ConnectionString = N.GetConnectionString()
            objSqlDA.Open()

            sMultiHosp = GetMultihosp()
            If sMultiHosp = "Y" Then
                sHoCode = HttpContext.Current.Session("HoCode").ToString().Trim()
                sMH_code = " And CEEDECLAIMLOGSUBDETL.MH_CODE=?"
            Else
                sMH_code = ""
            End If

            objCMD.Connection = objSqlDA


            sSQL = "Select distinct po_Code,in_code From CEEDECLAIMLOGSUBDETL Where CEN_SUBNO = ?" & sMH_code

            objCMD.CommandText = sSQL
            ' Binding order is subNo first and then, only in multi-hospital mode, the hospital
            ' code, matching the placeholders left to right.
            AddSqlParameter(objCMD, subNo)
            If sMultiHosp = "Y" Then
                AddSqlParameter(objCMD, sHoCode)
            End If

            Using objReader As OleDbDataReader = objCMD.ExecuteReader()
                objDT.Load(objReader)
            End Using

            objSqlDA.Close()

            Return objDT
        Catch ex As Exception
            N.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCMD.Dispose()
            objSqlDA.Dispose()
        End Try
    End Function

    'Added to save eclaim
    Public Function SaveEclaimDetails(_EClaimSaveDto As EClaimSaveDto) As Boolean
        Dim N As New AppSettings
        Dim objSqlDA As OleDbConnection = New OleDbConnection
        Dim objCMD As OleDbCommand = New OleDbCommand
        Dim objTran As OleDbTransaction
        Dim sSQL As String = ""
        Dim objDT As New DataTable
        Dim sMultiHosp As String

        ' These steps run before the Try, so a failure while reading the setting, opening the
        ' connection or starting the transaction reaches the caller as an exception instead of a
        ' False result.
        sMultiHosp = GetMultihosp()
        objSqlDA.ConnectionString = N.GetConnectionString()
        objSqlDA.Open()
        objCMD.Connection = objSqlDA
        objTran = objSqlDA.BeginTransaction
        ' Every statement below reuses this one command, so all of them run inside the same
        ' transaction and commit or roll back together.
        objCMD.Transaction = objTran

        Try
            ' Or evaluates all three comparisons. For example, if OrgCreditval is 100 and
            ' ActCreditval is 90, the master row is rewritten and the source bill is flagged even
            ' when the other two pairs match.
            If _EClaimSaveDto.OrgCreditval <> _EClaimSaveDto.ActCreditval Or _EClaimSaveDto.OrgNet <> _EClaimSaveDto.Gross Or _EClaimSaveDto.Orgptpay <> _EClaimSaveDto.ActPtpay Then
                ' Deleting first means the Insert below replaces any earlier row for this module
                ' and serial (and hospital, in multi-hospital mode) instead of adding another.
                sSQL = "Delete From Eclaim_Mast Where Emc_Module = ? And Emc_Moduleslno = ? "
                objCMD.Parameters.Clear()
                AddSqlParameter(objCMD, _EClaimSaveDto.smodule)
                AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                If sMultiHosp = "Y" Then
                    ' The hospital filter is appended after the two parameters already bound, so
                    ' it becomes the third placeholder.
                    sSQL = sSQL & " AND EMC_MHCODE=?"
                    AddSqlParameter(objCMD, HttpContext.Current.Session("HoCode"))
                End If

                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()


                ' There are twelve columns here but only eleven placeholders below, because
                ' Emd_Eddate takes the database's Sysdate instead of a bound value.
                sSQL = "Insert Into Eclaim_Mast(Emc_Module,Emc_Moduleslno,Emn_Orgcredit,Emn_Subcredit, Emn_Actcredit,Emn_Orgptpay,Emn_Subptpay,Emn_Actptpay,Emn_Orgnet,Emn_Subnet, Emc_Uscode,Emd_Eddate "

                If sMultiHosp = "Y" Then
                    ' The extra column and its ",?" placeholder are added together under the same
                    ' condition, keeping the column count equal to the value count.
                    sSQL = sSQL & ",EMC_MHCODE"
                End If
                sSQL = sSQL & " )" & _
                       "Values(?,?,?, ?,?,?, ?,?, ?, ?,?,Sysdate "
                objCMD.Parameters.Clear()
                AddSqlParameter(objCMD, _EClaimSaveDto.smodule)
                AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                ' Column pairing by position: OrgCreditval, Credit and ActCreditval fill the three
                ' credit columns; Orgptpay, ptPay and ActPtpay fill the patient-pay columns;
                ' OrgNet and Gross fill Emn_Orgnet and Emn_Subnet; UserID fills Emc_Uscode.
                AddSqlParameter(objCMD, _EClaimSaveDto.OrgCreditval)
                AddSqlParameter(objCMD, _EClaimSaveDto.Credit)
                AddSqlParameter(objCMD, _EClaimSaveDto.ActCreditval)
                AddSqlParameter(objCMD, _EClaimSaveDto.Orgptpay)
                AddSqlParameter(objCMD, _EClaimSaveDto.ptPay)
                AddSqlParameter(objCMD, _EClaimSaveDto.ActPtpay)
                AddSqlParameter(objCMD, _EClaimSaveDto.OrgNet)
                AddSqlParameter(objCMD, _EClaimSaveDto.Gross)
                AddSqlParameter(objCMD, _EClaimSaveDto.UserID)
                If sMultiHosp = "Y" Then
                    sSQL = sSQL & ",?"
                    AddSqlParameter(objCMD, HttpContext.Current.Session("HoCode"))
                End If

                ' The closing parenthesis is appended last so that the optional hospital
                ' placeholder falls inside the Values list.
                sSQL = sSQL & ")"

                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()


                ' For the five module codes OPC, IPC, OPR, BIL and PBL, the matching bill table's
                ' convert flag is set to 'W' for this serial.
                If _EClaimSaveDto.smodule = "OPC" Then
                    sSQL = "Update Opbillmast Set Opc_Convert = 'W' Where Opc_Slno = ?"
                    objCMD.Parameters.Clear()
                    AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                ElseIf _EClaimSaveDto.smodule = "IPC" Then
                    sSQL = "Update Disbillmast Set Dmc_Convert = 'W' Where Dmc_Slno = ?"
                    objCMD.Parameters.Clear()
                    AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                ElseIf _EClaimSaveDto.smodule = "OPR" Then
                    sSQL = "Update Receiptmast Set Rpc_Convert = 'W' Where Rpc_Slno = ?"
                    objCMD.Parameters.Clear()
                    AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                ElseIf _EClaimSaveDto.smodule = "BIL" Then
                    sSQL = "Update Billmast Set Bmc_Convert = 'W' Where Bmc_Slno = ?"
                    objCMD.Parameters.Clear()
                    AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                ElseIf _EClaimSaveDto.smodule = "PBL" Then
                    sSQL = "Update Pbillmast Set Bmc_Convert = 'W' Where Bmc_Slno = ?"
                    objCMD.Parameters.Clear()
                    AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                End If

                If sMultiHosp = "Y" Then
                    ' The hospital filter is appended to whichever Update was chosen above, after
                    ' its single serial parameter.
                    sSQL = sSQL & " and mh_code=?"
                    AddSqlParameter(objCMD, HttpContext.Current.Session("HoCode"))
                End If

                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()


            End If

            ' The patient insurance row is updated only when an insurance serial is supplied. Each
            ' of the two values has ; & , # and ' removed first, so "AB#12;3" is stored as
            ' "AB123". A PolicyNo or CardNo of Nothing would throw here and roll the whole save
            ' back.
            If _EClaimSaveDto.InsSlno <> "" Then
                Dim strPolicyno As String
                strPolicyno = _EClaimSaveDto.PolicyNo

                strPolicyno = strPolicyno.Replace(";", "")
                strPolicyno = strPolicyno.Replace("&", "")
                strPolicyno = strPolicyno.Replace(",", "")
                strPolicyno = strPolicyno.Replace("#", "")
                strPolicyno = strPolicyno.Replace("'", "")

                Dim strCardNo As String
                strCardNo = _EClaimSaveDto.CardNo

                strCardNo = strCardNo.Replace(";", "")
                strCardNo = strCardNo.Replace("&", "")
                strCardNo = strCardNo.Replace(",", "")
                strCardNo = strCardNo.Replace("#", "")
                strCardNo = strCardNo.Replace("'", "")

                sSQL = "Update Patinsurance Set Ins_Policyno = ?, Inc_Memberid = ? Where Ins_Slno = ?"
                objCMD.Parameters.Clear()
                AddSqlParameter(objCMD, strPolicyno)
                AddSqlParameter(objCMD, strCardNo)
                AddSqlParameter(objCMD, _EClaimSaveDto.InsSlno)

                If sMultiHosp = "Y" Then
                    ' Patinsurance keeps its hospital code in PTC_mhcode, not mh_code as the bill
                    ' tables do.
                    sSQL = sSQL & " and PTC_mhcode=?"
                    AddSqlParameter(objCMD, HttpContext.Current.Session("HoCode"))
                End If
                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()
            End If

            ' Claim and approval numbers are written back only for OPC, IPC and PBL; any other
            ' module skips straight to the log cleanup.
            If _EClaimSaveDto.smodule = "OPC" Then
                Dim strapprovno As String
                strapprovno = _EClaimSaveDto.ApprvNo

                strapprovno = strapprovno.Replace(";", "")
                strapprovno = strapprovno.Replace("&", "")
                strapprovno = strapprovno.Replace(",", "")
                strapprovno = strapprovno.Replace("#", "")
                strapprovno = strapprovno.Replace("'", "")


                Dim strInsclaim As String
                strInsclaim = _EClaimSaveDto.ClaimNo

                strInsclaim = strInsclaim.Replace(";", "")
                strInsclaim = strInsclaim.Replace("&", "")
                strInsclaim = strInsclaim.Replace(",", "")
                strInsclaim = strInsclaim.Replace("#", "")
                strInsclaim = strInsclaim.Replace("'", "")

                sSQL = "Update Opbillmast Set Opc_Insclame = ?, Ins_Opapprovalcode = ? Where Opc_Slno = ?"
                objCMD.Parameters.Clear()
                AddSqlParameter(objCMD, strInsclaim)
                AddSqlParameter(objCMD, strapprovno)
                AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                If sMultiHosp = "Y" Then
                    sSQL = sSQL & " and mh_code=?"
                    ' In this OPC branch the hospital comes from the session, while the IPC and
                    ' PBL branches bind _EClaimSaveDto.MHcode instead.
                    AddSqlParameter(objCMD, HttpContext.Current.Session("HoCode"))
                End If
                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()
            ElseIf _EClaimSaveDto.smodule = "IPC" Then
                Dim strInsclaim As String
                strInsclaim = _EClaimSaveDto.ClaimNo

                strInsclaim = strInsclaim.Replace(";", "")
                strInsclaim = strInsclaim.Replace("&", "")
                strInsclaim = strInsclaim.Replace(",", "")
                strInsclaim = strInsclaim.Replace("#", "")
                strInsclaim = strInsclaim.Replace("'", "")

                sSQL = "Update Disbillmast Set Dmc_Insclaim = ? Where Dmc_Slno = ?"
                objCMD.Parameters.Clear()
                AddSqlParameter(objCMD, strInsclaim)
                AddSqlParameter(objCMD, _EClaimSaveDto.Slno)

                If sMultiHosp = "Y" Then
                    sSQL = sSQL & " and mh_code=?"
                    AddSqlParameter(objCMD, _EClaimSaveDto.MHcode)
                End If
                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()

                ' The admission's approval code is set only when VscSlno is supplied; that value
                ' is bound to Ip_No, and Slno still narrows the update by Dmc_Slno.
                If _EClaimSaveDto.VscSlno <> "" Then

                    Dim strApprovalcode As String
                    strApprovalcode = _EClaimSaveDto.ApprvNo

                    strApprovalcode = strApprovalcode.Replace(";", "")
                    strApprovalcode = strApprovalcode.Replace("&", "")
                    strApprovalcode = strApprovalcode.Replace(",", "")
                    strApprovalcode = strApprovalcode.Replace("#", "")
                    strApprovalcode = strApprovalcode.Replace("'", "")

                    sSQL = "Update Ipadmiss Set Ipc_Inspprovalcode = ? Where Ip_No = ? And Dmc_Slno = ?"
                    objCMD.Parameters.Clear()
                    AddSqlParameter(objCMD, strApprovalcode)
                    AddSqlParameter(objCMD, _EClaimSaveDto.VscSlno)
                    AddSqlParameter(objCMD, _EClaimSaveDto.Slno)

                    If sMultiHosp = "Y" Then
                        sSQL = sSQL & " and IPC_MHCODE=?"
                        AddSqlParameter(objCMD, _EClaimSaveDto.MHcode)
                    End If
                    objCMD.CommandText = sSQL
                    objCMD.ExecuteNonQuery()

                End If
            ElseIf _EClaimSaveDto.smodule = "PBL" Then
                Dim strapprovno As String
                strapprovno = _EClaimSaveDto.ApprvNo

                strapprovno = strapprovno.Replace(";", "")
                strapprovno = strapprovno.Replace("&", "")
                strapprovno = strapprovno.Replace(",", "")
                strapprovno = strapprovno.Replace("#", "")
                strapprovno = strapprovno.Replace("'", "")


                Dim strInsclaim As String
                strInsclaim = _EClaimSaveDto.ClaimNo

                strInsclaim = strInsclaim.Replace(";", "")
                strInsclaim = strInsclaim.Replace("&", "")
                strInsclaim = strInsclaim.Replace(",", "")
                strInsclaim = strInsclaim.Replace("#", "")
                strInsclaim = strInsclaim.Replace("'", "")


                ' Here the claim number is bound first and the approval number second, matching
                ' Bmc_Insclame and Ins_Phapprovalcode in the text.
                sSQL = "Update Pbillmast Set Bmc_Insclame = ?, Ins_Phapprovalcode = ? Where Bmc_Slno = ?"
                objCMD.Parameters.Clear()
                AddSqlParameter(objCMD, strInsclaim)
                AddSqlParameter(objCMD, strapprovno)
                AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
                If sMultiHosp = "Y" Then
                    sSQL = sSQL & " and mh_code=?"
                    AddSqlParameter(objCMD, _EClaimSaveDto.MHcode)
                End If
                objCMD.CommandText = sSQL
                objCMD.ExecuteNonQuery()
            End If

            ' Runs for every module, with no hospital filter. The screen code is 'S' joined by ||
            ' to the trimmed module, so module "OPC " matches rows whose Trc_Screen is "SOPC".
            sSQL = "Delete From Transblcklog Where Trc_Module = 'WM' And Trc_Screen = 'S'||? And Trc_Pkslno = ?"
            objCMD.Parameters.Clear()
            AddSqlParameter(objCMD, _EClaimSaveDto.smodule.Trim)
            AddSqlParameter(objCMD, _EClaimSaveDto.Slno)
            objCMD.CommandText = sSQL
            objCMD.ExecuteNonQuery()

            ' Commit happens only after every statement above has succeeded; any exception before
            ' it undoes the Eclaim_Mast replacement, the flag updates and the log delete together.
            objTran.Commit()
            objSqlDA.Close()
            Return True
        Catch ex As Exception
            N.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error is logged before the rollback, and the caller receives only False, not the
            ' exception.
            objTran.Rollback()
            Return False
        Finally
            objCMD.Dispose()
            objSqlDA.Dispose()
        End Try

    End Function

End Class
