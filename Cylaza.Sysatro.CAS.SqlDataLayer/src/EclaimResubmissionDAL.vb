' Reads reference and lookup data for the e-claim resubmission screens from an Oracle database
' over OLE DB: user rights, a licence string, hospital header details, TPA and insurer lists,
' policy networks and remittance bill-date ranges. Each method builds a connection from
' AppSettings, runs one command, loads the reader into a DataTable and returns it, while
' DatasetFill, DatasetFillClinical and SingleValue run SQL text supplied by the caller. The two
' network-list methods combine the "Multi" app setting with the first cell returned by
' GetMultihosp to decide whether policies are filtered by the session's HoCode. The only instance
' state is sClinicalUser, which every method but GetHospitalDetails overwrites on entry.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class EclaimResubmissionDAL
    ''' <summary>
    ''' Every method opens and disposes its own connection. Every method except GetHospitalDetails
    ''' also logs any exception through SaveTextToFile and returns Nothing. Callers must test for Nothing rather
    ''' than for an empty table. The log text reads HttpContext.Current.Request, so these methods
    ''' must run inside an ASP.NET request; otherwise the catch block itself throws.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns the Nadd, Nedit, Ndelete and Npdf flags for one module, submenu and group; Nvl turns
    ''' a stored NULL flag into 0, so callers never see DBNull. No matching row gives an empty table
    ''' rather than Nothing.
    ''' </summary>
    Function GetUserRights(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim sSQL As String = ""
        Dim oCommand As OleDbCommand
        Dim oDs As DataSet
        Dim oAppSettings As New AppSettings
        Dim oDt As New DataTable
        Dim opath As String = ""
        oDs = New DataSet
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            ' Only Nsubmenu_id is trimmed in the database, so a padded stored submenu id still
            ' matches, but Cmodule and Grp_key must match exactly.
            sSQL = "Select Nvl(Nadd,0) Nadd,Nvl(Nedit,0) Nedit, Nvl(Ndelete,0) Ndelete, Nvl(Npdf,0) Npdf From Webrights Where Cmodule = ? And Trim(Nsubmenu_id) = ? And Grp_key = ?"
            ' OLE DB binds parameters by position, not name, so these three calls must stay in the
            ' order of the ? markers; Nothing DTO fields are sent as "".
            oCommand.Parameters.AddWithValue("MenuId", If(_dto.MenuId, ""))
            oCommand.Parameters.AddWithValue("Nsubmenuid", If(_dto.Nsubmenuid, ""))
            oCommand.Parameters.AddWithValue("grpID", If(_dto.grpID, ""))
            oCommand.Connection = oConnection
            oCommand.CommandText = sSQL
            Using Dr As OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oConnection.Close()
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first cell of the first row: hospital or multi-hospital code joined to its
    ''' sender id, e.g. "H1" and "S9" give "H1S9". If the query finds no row, Rows(0) throws and the
    ''' catch returns Nothing.
    ''' </summary>
    Function GetLicenceval(ByVal _dto As EclaimResubmissionDto) As String
        Dim sSQL As String = ""
        Dim oCommand As OleDbCommand
        Dim oDs As DataSet
        Dim oAppSettings As New AppSettings
        Dim oDt As New DataTable
        Dim opath As String = ""
        oDs = New DataSet
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()

            ' The comparison is case-sensitive and only "N" reads the single hospital table; any
            ' other value, including Nothing, takes the multihospital branch filtered by MHcode.
            If _dto.Hosmulti = "N" Then
                sSQL = "select  HO_CODE||HOC_SENDERID   from  hospital   "
            Else
                sSQL = "select  MH_Code||HOC_SENDERID   from  multihospital where MH_Code=?  "
                oCommand.Parameters.AddWithValue("MHcode", If(_dto.MHcode, ""))
            End If
            oCommand.Connection = oConnection
            oCommand.CommandText = sSQL

            Using Dr As OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oConnection.Close()
            ' If the concatenation is NULL, the cell is DBNull and ToString gives "", so an empty
            ' string means no data while Nothing means failure.
            Return oDt.Rows(0)(0).ToString
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' There is no Catch block here, so errors reach the caller without being logged. head1 joins the
    ''' three trimmed address lines with '-', e.g. "A", "B", "C" give "A-B-C".
    ''' </summary>
    Function GetHospitalDetails() As DataSet
        Dim oConnection As New OleDbConnection
        Dim oAdapter As OleDbDataAdapter
        Dim ds As DataSet
        Dim dtC As DataTable
        Dim sSql As String = ""
        Dim macId As String = ""
        Dim oAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        ds = New DataSet
        dtC = New DataTable
        Try
        oConnection.ConnectionString = oAppSettings.GetConnectionString
        oConnection.Open()
        oCommand.Connection = oConnection
        ' Every HOSPITAL row is returned. Oracle's || treats NULL as empty, so a missing second
        ' address line gives "A--C".
        sSql = "Select trim(HOC_NAME) HOC_NAME,trim(HOC_ADD1) ||'-'||  trim(HOC_ADD2)||'-'|| trim (HOC_ADD3)  head1, hoc_phone from HOSPITAL"
        oCommand.CommandText = sSql
        Using Dr As OleDbDataReader = oCommand.ExecuteReader()
            dtC.Load(Dr)
            ' The table already holds all rows once Load returns, so adding it inside the Using
            ' block does not depend on the reader staying open.
            ds.Tables.Add(dtC)
        End Using
        oConnection.Close()
        Return ds
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the caller's SQL text unchanged against the main connection string and wraps the result
    ''' in a new DataSet holding one table. The text is not parameterised here, so callers are
    ''' responsible for what they put in it.
    ''' </summary>
    Function DatasetFill(ByVal tablename As String, ByVal sSql As String, ByVal erstring As String) As System.Data.DataSet
        Dim oConnection As New OleDbConnection
        Dim oCommand As OleDbCommand
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oDs As New DataSet
        oCommand = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandText = sSql
            Using Dr As OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(Dr)
                oDs.Tables.Add(oDt)
            End Using
            oConnection.Close()
            Return oDs
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same as DatasetFill except that it uses the clinic connection string from
    ''' GetConnectionStringClinic.
    ''' </summary>
    Function DatasetFillClinical(ByVal Tbname As String, ByVal sSql As String, ByRef Retstat As String) As System.Data.DataSet
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDt As New DataTable
        Dim oDs As New DataSet
        Dim m_Dataset As New DataSet
        ' Retstat is cleared on entry and is not set anywhere else here, so callers detect failure
        ' from the Nothing result.
        Retstat = ""
        m_Dataset.Clear()
        ' Trim(Nothing) yields "", so Nothing or whitespace-only SQL also leaves here, returning
        ' Nothing without opening a connection or writing a log entry.
        If Trim(sSql) = "" Then Exit Function
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oConnection.ConnectionString = oAppSettings.GetConnectionStringClinic()
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandText = sSql

            Using Dr As OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(Dr)
                oDs.Tables.Add(oDt)
            End Using
            oConnection.Close()
            Return oDs
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the first column of the first row of the caller's SQL, converted to String. Retstat
    ''' receives the exception message on failure but is not cleared on success, so callers should
    ''' reset it before calling.
    ''' </summary>
    Function SingleValue(ByVal sSql As String, ByRef Retstat As String) As String
        Dim oConnection As New OleDbConnection
        Dim oCommand As OleDbCommand
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim Imagen As String = ""
        Dim oDs As New DataSet
        oCommand = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandText = sSql
            ' With no rows ExecuteScalar returns Nothing, so the result is Nothing without an
            ' error. A DBNull cell cannot convert to String, so it throws and takes the catch
            ' path, which sets Retstat and also returns Nothing.
            Imagen = oCommand.ExecuteScalar
            oConnection.Close()
            Return Imagen
        Catch ex As Exception
            Retstat = ex.Message
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists only active TPAs: a NULL Tpa_Status becomes 'N' and is excluded. Names are returned
    ''' through Initcap, so the displayed text and the sort order agree.
    ''' </summary>
    Public Function GetTpa() As DataTable
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim sSql As String = ""
        oCmd = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oCon.ConnectionString = oAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            sSql = "Select Tp_Code,Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Nvl(Tpa_Status,'N') = 'Y' Order By Initcap(Tpa_Name)"
            oCmd.CommandText = sSql
            Using Dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oCon.Close()
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get / Check Tpa Insurance
    ''' </summary>
    ''' <remarks>get insurance from table (InsuranceMaster)</remarks>
    Public Function GetInsurance() As DataTable
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim sSql As String = ""
        oCmd = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oCon.ConnectionString = oAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            ' A NULL billing mode counts as 'I' and is kept, so insurers whose mode is NULL, 'I'
            ' or 'B' are listed, provided their status is 'Y'.
            sSql = "Select In_Code,Initcap(Inc_Desc) Inc_Desc From Insurancemaster Where Nvl(Inc_Billmode,'I') In ('I','B') And Nvl(Inc_Status,'N') = 'Y' Order By Initcap(Inc_Desc)"
            oCmd.CommandText = sSql
            Using Dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oCon.Close()
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active insurers linked to one TPA through Tpadetl. LblSlno is a 1-based serial number
    ''' in name order; PARTITION BY 1 puts all rows in one partition, so numbering runs across the
    ''' whole result.
    ''' </summary>
    Public Function GetTpaInsuranceList(_dto As EclaimResubmissionDto) As DataTable
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim sSql As String = ""
        oCmd = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oCon.ConnectionString = oAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            ' Inc_Status is compared without Nvl, so insurers with a NULL status are excluded just
            ' like 'N'.
            sSql = "Select row_number () over (partition by 1 Order By Initcap(Inc_Desc))LblSlno,(Insurancemaster.In_Code)In_Code,Initcap(Inc_Desc) Inc_Desc, (insurancemaster.inc_Payerid)inc_payerid From Insurancemaster,Tpadetl Where Insurancemaster.In_Code = Tpadetl.In_Code And Inc_Status = 'Y' And Tp_Code = ?"
            oCmd.Parameters.AddWithValue("TpCode", If(_dto.TpCode, ""))
            oCmd.CommandText = sSql
            Using Dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oCon.Close()
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

#Region "Get Tpa Insurance Network "
    ''' <summary>
    ''' Get / Get Insurance Network master
    ''' </summary>
    ''' <remarks>get insurance networks from master table (Policymaster)</remarks>
    Public Function GetInsuranceNetworkList(_dto As EclaimResubmissionDto) As DataTable
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim sSql As String = ""
        oCmd = New OleDbCommand
        Dim chk As String
        Dim condition As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oCon.ConnectionString = oAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            ' A missing "Multi" setting defaults to "N", which turns off the MH_Code filter
            ' whatever the database flag says.
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If
            Dim Mhospital As New DataTable
            Mhospital = GetMultihosp()

            ' If GetMultihosp returns a table with no rows, Rows(0) throws and the method logs the
            ' error and returns Nothing. A DBNull flag becomes "", which disables the filter.
            chk = IIf(IsDBNull(Mhospital.Rows(0)(0)), "", Mhospital.Rows(0)(0))
            ' The filter applies only when both the database flag and the config setting are
            ' exactly "Y".
            If chk = "Y" And Multi = "Y" Then
                condition = " AND Policymaster.MH_Code=? "
            Else
                condition = ""
            End If
            ' The trailing spaces after the ? keep "Order By" separated from the marker when no
            ' condition is appended.
            sSql = "Select Row_Number() Over (Partition By 1 Order By Initcap(Poc_Name)) Lblslno, Po_Code,Initcap(Poc_Name) Poc_Name,Poc_Payerid From Policymaster Where In_Code = ?  "
            oCmd.Parameters.AddWithValue("InCode", If(_dto.InCode, ""))
            sSql = sSql & condition
            ' HoCode is added only when the condition adds its second ? marker, so the parameter
            ' count always equals the marker count. A missing "HoCode" session entry throws on
            ' ToString and takes the catch path.
            If condition <> "" Then oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString.Trim)
            sSql = sSql & "Order By Initcap(Poc_Name)"
            oCmd.CommandText = sSql
            Using Dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oCon.Close()
            Return oDt
        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get / Get tpa Network List
    ''' </summary>
    ''' <remarks>Get tpa insurance networks from master tables (Policymaster + Tpamaster / Insurancemaster + Tpadetl)</remarks>
    Public Function GetTpaNetworkList(ByVal TpCode As String, Optional ByVal _FltrCondition As String = "", Optional ByVal PoCode As String = "") As DataTable
        ' In multi-hospital mode it lists policies tied directly to the TPA, returning In_Code and
        ' Inc_desc as empty strings. Otherwise it lists policies of every active insurer linked to
        ' the TPA through Tpadetl. The column order differs between the two branches, so read
        ' columns by name.
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim sSql As String = ""
        oCmd = New OleDbCommand
        Dim chk As String
        Dim condition As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oCon.ConnectionString = oAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If
            Dim Mhospital As New DataTable
            Mhospital = GetMultihosp()

            chk = IIf(IsDBNull(Mhospital.Rows(0)(0)), "", Mhospital.Rows(0)(0))
            If chk = "Y" And Multi = "Y" Then
                condition = " AND Policymaster.MH_Code=? "
            Else
                condition = ""
            End If
            ' This repeats the test from just above. It chooses both the query shape and whether
            ' HoCode is bound, so the two must stay in step.
            If chk = "Y" And Multi = "Y" Then

                sSql = "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY INITCAP (Poc_name)) " + _
                         "          LblSlno, " + _
                         "          (policymaster.po_Code) po_Code, " + _
                         "          INITCAP (Poc_name) poc_name,(policymaster.poc_payerid)poc_payerid,'' In_Code,'' Inc_desc " + _
                         "    FROM policymaster, Tpamaster " + _
                         "    WHERE policymaster.Tp_code = Tpamaster.Tp_code " + _
                         "          AND Tpamaster.Tp_Code = ? "
                oCmd.Parameters.AddWithValue("TpCode", If(TpCode, ""))
                sSql = sSql + condition
                ' Positional order in this branch is TpCode then HoCode, matching the Tp_Code and
                ' MH_Code markers; any Filter and PoCode parameters are added afterwards, in the
                ' order their markers are appended.
                oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString.Trim)
            Else
                sSql = "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY INITCAP (Poc_name)) " + _
                        "          LblSlno, " + _
                        "          (policymaster.po_Code) po_Code, " + _
                        "          (insurancemaster.in_code) in_code, " + _
                        "          INITCAP (Inc_desc) inc_desc, " + _
                        "          INITCAP (Poc_name) poc_name,(policymaster.poc_payerid)poc_payerid " + _
                        "    FROM policymaster, insurancemaster " + _
                        "    WHERE policymaster.in_code = insurancemaster.in_code " + _
                        "          AND policymaster.in_code IN " + _
                        "          (SELECT insurancemaster.in_code " + _
                        "    FROM insurancemaster, tpadetl " + _
                        "    WHERE Insurancemaster.In_Code = Tpadetl.In_Code " + _
                        "          AND Inc_Status = 'Y' " + _
                        "          AND Tp_Code = ?) "
                oCmd.Parameters.AddWithValue("TpCode", If(TpCode, ""))
            End If
            ' Passing Nothing for _FltrCondition or PoCode throws on .Trim, and the method logs
            ' the error and returns Nothing. The filter is upper-cased and matched as a substring,
            ' e.g. "gold" matches any name containing "GOLD"; a % or _ typed by the user acts as a
            ' wildcard.
            If _FltrCondition.Trim.Length > 0 Then
                sSql = sSql & "    AND   Upper(POC_NAME)  LIKE '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("Filter", _FltrCondition.Trim.ToUpper)
            End If
            ' Giving a PoCode replaces the active-status test, so an inactive policy can still be
            ' fetched by its code; without one, only policies with POC_STATUS 'Y' are returned.
            If PoCode.Trim.Length > 0 Then
                sSql = sSql & " AND PO_CODE=?"
                oCmd.Parameters.AddWithValue("PoCode", PoCode)
            Else
                sSql = sSql & " AND  POC_STATUS='Y' "
            End If
            sSql = sSql & " ORDER BY  INITCAP (Poc_name)"
            oCmd.CommandText = sSql
            Using Dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oCon.Close()
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Returns one row whose Frmdte is the earliest and Tdate the latest bill date across denied
    ''' and fully paid claims of the remittance file. For example, denial dates on days 3 and 10 and
    ''' a paid date on day 7 give day 3 and day 10. Aggregates without GROUP BY always return one
    ''' row, so no match gives a single row of DBNulls, not an empty table.
    ''' </summary>
    Public Function GetRemittanceDate(_dto As EclaimResubmissionDto) As DataTable
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim oDt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim sSql As String = ""
        oCmd = New OleDbCommand
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            oCon.ConnectionString = oAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            sSql = "Select  Min(Billdate)  Frmdte,Max(billdate)  Tdate From( " & _
                    " Select  billdate  from eclaimdenial ,Eclaimremitance where  Eclaimremitance.Rem_no=eclaimdenial.Rem_no  And upper(trim(Eclaimremitance.filename))=? "
            ' Only the input is upper-cased; the stored name is also trimmed, but the input is
            ' not, so surrounding spaces in Filename prevent a match. A Nothing Filename throws
            ' here and the method returns Nothing.
            oCmd.Parameters.AddWithValue("Filename", _dto.Filename.ToUpper)

            ' TopUp picks only top-up claims or only non-top-up ones, and a NULL flag counts as
            ' 'N'. The same choice is applied to both halves of the union.
            If _dto.TopUp Then
                sSql += " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'Y' "
            Else
                sSql += " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'N' "
            End If

            ' UNION ALL keeps duplicate dates, which does not change the MIN and MAX results.
            sSql += " union all select  Billdate From Eclaimfullypaid,Eclaimremitance  where  Eclaimremitance.Rem_no=Eclaimfullypaid.Rem_no "

            If _dto.TopUp Then
                sSql += " AND NVL(Eclaimfullypaid.ECC_TOPUPCLAIM,'N') = 'Y' "
            Else
                sSql += " AND NVL(Eclaimfullypaid.ECC_TOPUPCLAIM,'N') = 'N' "
            End If

            sSql += " And upper(trim(Eclaimremitance.filename))=? ) "
            ' The file name is bound twice because each ? marker is filled by position, and the
            ' second marker sits in the second half of the union.
            oCmd.Parameters.AddWithValue("Filename2", _dto.Filename.ToUpper)

            oCmd.CommandText = sSql
            Using Dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(Dr)
            End Using
            oCon.Close()
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
End Class
