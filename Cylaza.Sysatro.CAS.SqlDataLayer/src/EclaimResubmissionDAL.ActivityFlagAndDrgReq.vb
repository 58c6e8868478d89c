' Reads two e-claim resubmission settings from the database: whether a TPA or insurer requires a
' correction activity, and which services on an inpatient discharge bill need a DRG. Both methods
' follow the same steps. They open an OleDb connection from AppSettings, bind parameters in the
' order the "?" markers appear, and load the reader into a DataTable. On any exception they log
' the class, method and request URL and return Nothing. The Finally block disposes the command and
' connection whether the query succeeded or not.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Partial Public Class EclaimResubmissionDAL

#Region "EclaimResubmissonRules"

    ''' <summary>
    ''' Returns the correction-activity flag for a payer code. type "T" reads the TPA table and "I"
    ''' reads the insurance table.
    ''' </summary>
    Public Function Getactivityflag(ByVal code As String, ByVal type As String) As String
        Dim oAppsettings As New AppSettings
        Dim _connection As New System.Data.OleDb.OleDbConnection
        Dim _command As New OleDbCommand
        Dim dt As New DataTable
        Dim dtTemp As New DataTable
        Dim ds As DataSet = New DataSet
        Dim oEclaimResubmissionDto As New Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto
        Dim Sqlstring As String = ""
        Try
            sClinicalUser = oAppsettings.GetClinicalUser()
            _connection.ConnectionString = oAppsettings.GetConnectionString()
            _connection.Open()
            _command.Connection = _connection

            If type = "T" Then
                ' When Hosmulti is "Y", the query also joins the per-hospital table, so the payer
                ' must be linked to MHcode as well as match the code.
                If oEclaimResubmissionDto.Hosmulti = "Y" Then
                    Sqlstring = "select nvl(tpa_correctionactivityreq,'N') tpa_correctionactivityreq from Tpamaster,Tpa_Multi where Tpamaster.Tp_code=? AND Tpa_Multi.MH_Code=? AND Tpa_Multi.Tp_code=Tpamaster.Tp_code "
                    ' OleDb ignores the parameter names, so the add order must match the "?"
                    ' order. Here that is the code first, then MHcode.
                    _command.Parameters.AddWithValue("?", If(code, ""))
                    _command.Parameters.AddWithValue("?", If(oEclaimResubmissionDto.MHcode, ""))
                Else
                    Sqlstring = "select nvl(tpa_correctionactivityreq,'N') tpa_correctionactivityreq from Tpamaster where Tp_code=? "
                    _command.Parameters.AddWithValue("?", If(code, ""))
                End If
            ElseIf type = "I" Then
                If oEclaimResubmissionDto.Hosmulti = "Y" Then
                    Sqlstring = "select nvl(Inc_correctionactivityreq,'N')Inc_correctionactivityreq from Insurancemaster,Insurance_Multi where Insurancemaster.In_code=? AND Insurance_Multi.MH_Code=? AND Insurance_Multi.In_code=Insurancemaster.In_code "
                    _command.Parameters.AddWithValue("?", If(code, ""))
                    _command.Parameters.AddWithValue("?", If(oEclaimResubmissionDto.MHcode, ""))
                Else
                    Sqlstring = "select nvl(Inc_correctionactivityreq,'N')Inc_correctionactivityreq from Insurancemaster where In_code=? "
                    _command.Parameters.AddWithValue("?", If(code, ""))
                End If
            End If
            ' For any type other than "T" or "I", the command text stays empty. Executing it
            ' raises an exception, which the Catch turns into Nothing.
            _command.CommandText = Sqlstring

            Using dr As OleDbDataReader = _command.ExecuteReader
                dt.Load(dr)
            End Using
            _connection.Close()
            ' nvl turns a null flag into "N". A code with no matching row leaves the table empty,
            ' so Rows(0) throws and the caller gets Nothing rather than "N".
            Return dt.Rows(0)(0).ToString
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function
    'Discharge summary drg to be required

    Public Function GetDrgReq(ByVal ModuleNo As String) As DataTable
        ' Lists the billed services on one discharge bill (ModuleNo is matched to Dmc_Slno) that
        ' require a DRG. A service is listed only when its procedure is marked for DRG, the
        ' encounter type requires it, and the service is not cancelled.
        Dim oAppsettings As New AppSettings
        Dim _connection As New System.Data.OleDb.OleDbConnection
        Dim _command As New OleDbCommand
        Dim dt As New DataTable
        Dim dtTemp As New DataTable
        Dim ds As DataSet = New DataSet
        Dim oEclaimResubmissionDto As New Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto
        Dim Sqlstring As String = ""
        Try
            sClinicalUser = oAppsettings.GetClinicalUser()
            _connection.ConnectionString = oAppsettings.GetConnectionString()
            _connection.Open()
            _command.Connection = _connection

            Sqlstring = " Select Nvl(Prodescription.PDC_DRGPROC,'N') DrgProc,nvl(Patservice.pd_code,'')pd_code,"
            Sqlstring = Sqlstring & "nvl(ECC_DRGREQ,'N')encounter,nvl(Patservice.SVC_ACTIVITYID,'')ACTIVITYID "
            Sqlstring = Sqlstring & "From Patservice,Disbillmast,Ipadmiss,encountertype,Prodescription  "
            Sqlstring = Sqlstring & "Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            Sqlstring = Sqlstring & "And Prodescription.pd_code=Patservice.pd_code "
            Sqlstring = Sqlstring & "And Nvl(Patservice.Svc_Cancel,'N') = 'N'  "
            ' Because of the outer join, an admission without an encounter type still joins.
            ' However, ECC_DRGREQ is then null and the filter on the next line drops the row.
            Sqlstring = Sqlstring & "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            Sqlstring = Sqlstring & "And nvl(ECC_DRGREQ,'N')='Y' "
            Sqlstring = Sqlstring & "And Nvl(Prodescription.PDC_DRGPROC,'N')='Y' "
            ' nvl(IPC_MHCODE,?) = ? uses the session hoCode in both places. An admission with a
            ' null MH code therefore matches any hospital. For example, with hoCode "H1", rows
            ' with IPC_MHCODE "H1" or null pass and "H2" does not.
            Sqlstring = Sqlstring & "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            _command.Parameters.AddWithValue("?", If(ModuleNo, ""))
            ' The same session value is added twice because each "?" needs its own positional
            ' parameter. A missing session entry binds "".
            _command.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("hoCode"), ""))
            _command.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("hoCode"), ""))

            _command.CommandText = Sqlstring

            Using dr As OleDbDataReader = _command.ExecuteReader
                dt.Load(dr)
            End Using
            _connection.Close()
            ' When no service qualifies, the result is an empty table, not Nothing. Nothing means
            ' the query failed.
            Return dt
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function

#End Region

End Class
