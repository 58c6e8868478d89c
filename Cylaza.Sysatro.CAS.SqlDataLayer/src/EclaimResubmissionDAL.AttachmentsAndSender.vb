' Reads and updates e-claim resubmission data: a remittance's file and sender, the insurer or TPA
' codes and names behind its denials, attachment file names stored on denial rows, and scheme
' pharmacy lines that net to zero. Each method opens its own OleDb connection from AppSettings,
' stores the clinical user in the shared sClinicalUser field, runs parameterised queries, and
' disposes the command and connection in Finally. Several queries add an mh_code filter taken from
' the session hospital code. Exceptions are logged through SaveTextToFile with the request URL,
' and the caller gets Nothing, or False from SaveAttachment.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web


Partial Public Class EclaimResubmissionDAL

    ''' <summary>
    ''' Loads the file name and sender id of the remittance whose number is in _dto.Remno. A missing
    ''' Remno is bound as an empty string rather than Nothing.
    ''' </summary>
    Public Function GetRemittanceFileName(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As System.Data.DataSet
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Dim sCentralHosp As String = ""


        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Session values come back as Object and are assigned to a String. When the key is
            ' absent, sCentralHosp is Nothing, the comparison with "Y" is false and no hospital
            ' filter is added.
            sCentralHosp = HttpContext.Current.Session("CentralHospital")
            sSql = "Select Filename,senderid from Eclaimremitance where Eclaimremitance.Rem_no=? "
            objCommand.Parameters.AddWithValue("?", If(_dto.Remno, ""))

            If sCentralHosp = "Y" Then
                sSql = sSql & "and mh_code=? "
                ' The mh_code marker follows the Rem_no marker in the text, and OleDb binds by
                ' position, so this parameter must be added after the Rem_no one. Convert.ToString
                ' turns a missing HoCode into an empty string.
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            End If
            objCommand.CommandText = sSql
            ' The returned DataSet always carries this one table, and it is empty when no
            ' remittance matches. Callers detect "not found" by the row count, since Nothing only
            ' signals a failure.
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(dr)
                ds.Tables.Add(dt)
            End Using
            objConnection.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the insurer and TPA codes found on the denial rows of one remittance, with the same
    ''' optional central-hospital filter as GetRemittanceFileName.
    ''' </summary>
    Public Function GetSenderType(ByVal remno As String) As System.Data.DataSet
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Dim sCentralHosp As String = ""

        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sCentralHosp = HttpContext.Current.Session("CentralHospital")
            ' DISTINCT collapses repeated denial lines into one row per In_Code and Tp_code pair.
            ' Denials with different pairs on the same remittance still give several rows.
            sSql = "Select distinct In_Code,Tp_code from EclaimDenial where Rem_no=? "
            objCommand.Parameters.AddWithValue("?", If(remno, ""))

            If sCentralHosp = "Y" Then
                sSql = sSql & "and mh_code=? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            End If
            objCommand.CommandText = sSql
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(dr)
                ds.Tables.Add(dt)
            End Using
            objConnection.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a sender name, from Tpamaster when senderType is "T" and from Insurancemaster
    ''' otherwise. The first column is TPA_Name in one branch and Inc_desc in the other, so callers
    ''' must read it by position or by the name that matches the branch.
    ''' </summary>
    Public Function GetSenderName(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As System.Data.DataSet


        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Any value other than "T", including Nothing, takes the insurer branch.
            If _dto.senderType = "T" Then
                sSql = "Select TPA_Name,Tp_code from Tpamaster where TP_code=? "
                objCommand.Parameters.AddWithValue("?", If(_dto.TpCode, ""))

            Else
                sSql = "Select Inc_desc,In_code from Insurancemaster where IN_code=? "
                objCommand.Parameters.AddWithValue("?", If(_dto.InCode, ""))
            End If

            objCommand.CommandText = sSql
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(dr)
                ds.Tables.Add(dt)
            End Using
            objConnection.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores _dto.Filename in ECC_FILENAME on the denial rows for the bill, module and remittance.
    ''' It selects those rows first and updates only when at least one exists, so it never inserts a
    ''' row.
    ''' </summary>
    Public Function SaveAttachment(ByRef _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Dim sCentralHosp As String = ""
        Dim sHosMulti As String = ""
        Dim sflg As String

        sflg = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sflg) Then
            sflg = "N"
        End If
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sCentralHosp = HttpContext.Current.Session("CentralHospital")

            sSql = "Select *from ECLAIMDENIALMAST where BILLNo=? and MODULE=? and  REM_NO=?  "
            objCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            objCommand.Parameters.AddWithValue("?", If(_dto.Modules, ""))
            objCommand.Parameters.AddWithValue("?", If(_dto.Remno, ""))

            ' This is appended after the three WHERE markers, so the hospital parameter is added
            ' last to keep positional binding aligned.
            If sCentralHosp = "Y" Then
                sSql = sSql & " and ECLAIMDENIALMAST.mh_code=? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If
            objCommand.CommandText = sSql

            Using Dr As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(Dr)
            End Using
            If dt.Rows.Count > 0 Then

                sSql = "update ECLAIMDENIALMAST set ECC_FILENAME=? where BILLNO=? and MODULE=? and  REM_NO=?  "
                ' The same command just ran the select. Without clearing, its old three or four
                ' values would sit in front of the update's values and bind to the wrong markers.
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("?", If(_dto.Filename, ""))
                objCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                objCommand.Parameters.AddWithValue("?", If(_dto.Modules, ""))
                objCommand.Parameters.AddWithValue("?", If(_dto.Remno, ""))

                ' Applies the same hospital condition as the select, so the update matches the
                ' rows the select counted.
                If sCentralHosp = "Y" Then
                    sSql = sSql & " and ECLAIMDENIALMAST.mh_code=? "
                    objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                objCommand.CommandText = sSql
                objCommand.ExecuteNonQuery()
                objConnection.Close()
                ' When the select finds no row, control leaves the Try without a Return, and the
                ' function yields the Boolean default, False. A failure gives the same value.
                Return True

            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored attachment file name for a bill, module and remittance. Unlike
    ''' SaveAttachment, it compares the bill number without its first four characters.
    ''' </summary>
    Public Function GetAttachment(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As String
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Dim sCentralHosp As String = ""
        Dim sFileName As String = ""

        Dim sflg As String

        sflg = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sflg) Then
            sflg = "N"
        End If
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sCentralHosp = HttpContext.Current.Session("CentralHospital")


            ' Oracle SUBSTR from position 5 drops the first four characters. A stored BILLNo of
            ' "ABCD0042" compares as "0042", so _dto.Billno must be passed without that prefix.
            sSql = "Select ECC_FILENAME from ECLAIMDENIALMAST where substr(BILLNo,5)=? and MODULE=? and  REM_NO=?  "
            objCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            objCommand.Parameters.AddWithValue("?", If(_dto.Modules, ""))
            objCommand.Parameters.AddWithValue("?", If(_dto.Remno, ""))

            If sCentralHosp = "Y" Then
                sSql = sSql & " and ECLAIMDENIALMAST.mh_code=? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            objCommand.CommandText = sSql
            ' ExecuteScalar reads the first column of the first row. With no matching row it
            ' returns Nothing, ToString throws and the catch returns Nothing. A null ECC_FILENAME
            ' comes back as DBNull, whose ToString is an empty string.
            sFileName = objCommand.ExecuteScalar().ToString()

            objConnection.Close()

            Return sFileName
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the attachment name saved on the earlier submission of the same bill and module, the
    ''' row whose INSSUBNO is one less than _dto.inssubno. Returns an empty string when that row is
    ''' absent.
    ''' </summary>
    Public Function GetPreviousAttachment(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As String
        Dim objAppSettings As New AppSettings()

        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim dtAttach As DataTable = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Dim sCentralHosp As String = ""
        Dim sFileName As String = ""
        Dim sHosMulti As String = ""
        Dim irowcount As Integer
        Dim sflg As String

        sflg = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sflg) Then
            sflg = "N"
        End If
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sHosMulti = _dto.Hosmulti
            ' Val reads the leading number of the string. For example, inssubno "3" gives 2, so
            ' the row with INSSUBNO 2 is read, while an empty or non-numeric value gives 0 and
            ' thus -1.
            irowcount = Val(_dto.inssubno) - 1
            ' The submission number goes into the SQL text as a literal rather than a bound value,
            ' so only the two markers here take parameters. REM_NO is not filtered, so the earlier
            ' submission is found under any remittance.
            sSql = "Select nvl(ECC_FILENAME,'')ECC_FILENAME from ECLAIMDENIALMAST where substr(BILLNo,5)=? and MODULE=? and  INSSUBNO=" & irowcount & "  "
            objCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            objCommand.Parameters.AddWithValue("?", If(_dto.Modules, ""))

            ' The hospital filter here depends on _dto.Hosmulti, not on the session
            ' CentralHospital flag that the other methods read.
            If sHosMulti = "Y" Then
                sSql = sSql & " and ECLAIMDENIALMAST.mh_code=? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            objCommand.CommandText = sSql
            Using Dr As OleDbDataReader = objCommand.ExecuteReader()
                dtAttach.Load(Dr)
            End Using
            ' With several matches, only the first row's name is used. A null name reads as
            ' DBNull, whose ToString gives an empty string.
            If dtAttach.Rows.Count > 0 Then
                sFileName = dtAttach.Rows(0)(0).ToString()
            End If
            objConnection.Close()
            Return sFileName

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every ECC_FILENAME stored for the bill and module across all remittances and
    ''' submission numbers, dropping the same four-character bill prefix as GetAttachment. No match
    ''' gives an empty table, and a failure gives Nothing.
    ''' </summary>
    Public Function GetAllPreviousAttachment(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As System.Data.DataTable
        Dim objAppSettings As New AppSettings()

        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim dtAttach As DataTable = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Dim sCentralHosp As String = ""
        Dim sflg As String

        sflg = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sflg) Then
            sflg = "N"
        End If
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sCentralHosp = HttpContext.Current.Session("CentralHospital")
            sSql = "Select ECC_FILENAME from ECLAIMDENIALMAST where substr(BILLNo,5)=? and MODULE=? "
            objCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            objCommand.Parameters.AddWithValue("?", If(_dto.Modules, ""))

            If sCentralHosp = "Y" Then
                sSql = sSql & " and ECLAIMDENIALMAST.mh_code=? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            objCommand.CommandText = sSql
            Using Dr As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(Dr)
            End Using
            objConnection.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' when hundred percent discount is given calling this function to intiate the moves of bills without amount
    ''' </summary>
    ''' <returns>dsdata</returns>
    Public Function GetHundredPerDiscount(ByVal dsdata As DataSet, ByVal billslno As String) As System.Data.DataSet

        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dt, dt1 As DataTable
        dt = New DataTable()
        dt1 = New DataTable()
        Dim ds As New DataSet()
        Dim sSql As String = ""

        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            ' The inner select prices each pharmacy line ('PBL') on non-cancelled bills with
            ' Bmc_Cacr 'I'. On a Dmc_Cacr 'R' bill with a scheme code and Rpc_Scheme not 'N', Net
            ' is Bdn_Amount minus Rpn_Copayment and Ptpay is the copayment. Without a scheme code,
            ' Net is the whole amount, and any other Dmc_Cacr gives 0 before tax. For example,
            ' amount 100, copayment 100 and no tax give Net 0 and Ptpay 100. Lines lacking a
            ' doctor, speciality, user or item row drop out through the inner joins.
            sSql = "Select Type, Dmc_Slno,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Initcap(Servdesc) Servdesc,Initcap(Doc_Name) Doc_Name, Sum(Loose) Loose,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,claimFormNo,Activityid, Remark ,Modifier,Labresult,Sepname Sepname,USC_NAME,Toothno,Dmc_Cacr From ( Select 'PBL' Type, Disbillmast.Dmc_Slno,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate,Nvl(Pbilldetl.Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', (Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, (Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', (Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Bdn_Loose,0) Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Initcap(Meddesc.Itc_Desc) Servdesc,Doctor.Doc_Name, (Disbillmast.Dmc_Insclaim)claimFormNo,PBILLDETL.BDC_ACTIVITYID  Activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,initcap(SPC_DESC) Sepname,Initcap(USERS.USC_NAME) USC_NAME,NVL(Pbilldetl.Rpc_Scheme,'N')Dmc_Cacr ,'' Toothno From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Doctor,Meddesc,Speciality,Users Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No And Pbillmast.Do_Code = Doctor.Do_Code  and SPECIALITY.SP_CODE=DOCTOR.SP_CODE AND DISBILLMAST.US_CODE=USERS.US_CODE  And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'I'  And Disbillmast.Dmc_Slno  in (?) ) " & _
                    "Group By Type, Dmc_Slno,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,claimFormNo ,Activityid,Remark,Modifier,Labresult,Sepname,USC_NAME,Toothno,Dmc_Cacr Having (SUM(Net) = 0 AND Dmc_Cacr ='Y')"
            ' The outer Dmc_Cacr is the alias of NVL(Rpc_Scheme,'N'), not the bill's own flag, so
            ' HAVING keeps only Rpc_Scheme 'Y' groups whose Net sums to 0. The IN list has a
            ' single marker, so billslno is bound as one value.
            objCommand.Parameters.AddWithValue("?", If(billslno, ""))
            objCommand.CommandText = sSql
            Using Dr As OleDbDataReader = objCommand.ExecuteReader
                dt.Load(Dr)
                ds.Tables.Add(dt)
                ' Merge matches tables by name, so these rows either join a same-named table in
                ' dsdata or arrive as a new table. The passed dataset itself is changed, and it is
                ' also the return value.
                dsdata.Merge(ds)
            End Using

            objConnection.Close()
            Return dsdata

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing in place of its dsdata, though rows already
            ' merged stay in the dataset it passed in.
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
End Class
