' Fetches the credit portion of one outpatient bill for e-claim resubmission and returns it as a
' single-table DataSet. The query joins the bill master, patient, bill-details view and insurance
' tables. The SQL text and its positional OleDb parameters are built together, so clauses and
' values must be appended in matching order. Multi-hospital filtering depends on both a config
' setting and the DTO flag, and the TopUp flag chooses which insurance serial links the bill to
' the patient's insurance. Errors are logged and yield Nothing.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class EclaimResubmissionDAL

#Region "Methods"

    Public Function GetOpcBillAmount(_dto As EclaimResubmissionDto, Optional tpain As String = "") As System.Data.DataSet
        Dim appSettings As New AppSettings
        Dim _connection As New System.Data.OleDb.OleDbConnection
        Dim _command As New System.Data.OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim _ds As New DataSet
        Dim strSQL, strFilter, strComp, strMultiVal As String
        strSQL = ""
        strFilter = ""
        strComp = ""
        ' A missing "Multi" setting counts as "N", which leaves out the Policymaster hospital
        ' clause below.
        strMultiVal = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMultiVal) Then
            strMultiVal = "N"
        End If

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _connection.ConnectionString = appSettings.GetConnectionString()
            _connection.Open()
            _command.Connection = _connection
            ' strFilter is appended only after the policy clauses, so its parameter must be bound
            ' last to line up with its placeholder.
            If _dto.Hosmulti = "Y" Then
                strFilter = " AND Opbillmast.MH_Code=? "
            Else
                strFilter = ""
            End If

            ' Only uncancelled credit bills ('R') with a positive credit amount are returned. Net
            ' adds tax to the net amount, with nulls treated as zero, so a net of 100 with null
            ' tax gives 100. Inc_Memberid falls back to the policy number when the member id is
            ' null.
            strSQL = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No," &
                                "V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " &
                                "V.Billdate,(Nvl(Opn_Netamt,0)+NVL (opbillmast.OPN_TOTTAX,0)) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Opn_Credit,0) Credit," &
                                "V.Do_Code,Ins_Opapprovalcode,Poc_Payerid,(opbillmast.Opc_Insclame)ClaimFormNo,inc_payerid " &
                                "From Opbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster " &
                                "Where Opbillmast.Opc_Slno =  V.Moduleno And patinsurance.in_code=insurancemaster.in_code" &
                                " And Patinsurance.Po_Code = Policymaster.Po_Code" &
                                " And Opbillmast.Pt_No = Patient.Pt_No(+) " &
                                "And Opc_Cacr In ('R') And V.Module = 'OPC' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " &
                                "And Opbillmast.Opc_Slno = ? And Nvl(Opn_Credit,0) > 0 "
            ' OleDb binds "?" by position, not by name, so this first value fills Opc_Slno; a null
            ' Slno is sent as an empty string.
            _command.Parameters.AddWithValue("?", If(_dto.Slno, ""))
            If strMultiVal = "Y" And _dto.Hosmulti = "Y" Then
                strSQL = strSQL & "AND Policymaster.mh_code=? "
                _command.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
                ' When tpain is neither "I" nor "T", including the default "", no insurer or payer
                ' join is added in this branch.
                If tpain = "I" Then
                    strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    strSQL = strSQL & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                strSQL = strSQL & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If
            strSQL = strSQL & strFilter
            If strFilter <> "" Then
                _command.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
            End If
            ' TopUp links the bill through its co-pay deducted insurance serial instead of its own
            ' insurance serial.
            If _dto.TopUp Then

                strSQL = strSQL & "And Opbillmast.opc_copayded_insslno = Patinsurance.Ins_Slno "

            Else
                strSQL = strSQL & "And Opbillmast.Ins_Slno = Patinsurance.Ins_Slno "
            End If
            _command.CommandText = strSQL

            Using _dataReader As System.Data.OleDb.OleDbDataReader = _command.ExecuteReader()
                _dt.Load(_dataReader)
                _ds.Tables.Add(_dt)
            End Using
            _connection.Close()

            Return _ds

        Catch ex As Exception
            ' The error is logged and Nothing is returned, so callers must check for it; Finally
            ' still disposes the command and connection.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            _command.Dispose()
            _connection.Dispose()

        End Try
    End Function
#End Region
End Class
