' Reads outpatient visit and hospital records from the database over OLE DB and returns them as
' DataTables. Each function opens its own connection, builds SQL with positional "?" placeholders,
' adds parameters in the same order, and loads the reader into a DataTable. Command and connection
' are disposed in Finally. On any failure the error is logged through AppSettings.SaveTextToFile
' with the request URL and Nothing is returned, so callers must check for Nothing.
Imports System.Data.OleDb
Public Class MHTreatmentSummaryDAL
    ''' <summary>
    ''' Schema prefix with a trailing dot for the consult table. GetOpVisits rewrites it on every
    ''' call, so it carries no state between calls.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Returns a patient's visits, newest first, with doctor, salutation and hospital details.
    ''' Passing a hospital code or doctor code narrows the result further.
    ''' </summary>
    Public Function GetOpVisits(ByVal PatientNo As String, Optional ByVal MHCode As String = "", Optional ByVal DoctorCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtOpVisits As DataTable
        Dim odsTemp As DataSet
        Dim oDbCommand As OleDbCommand
        Dim oconnAgainst As New OleDbConnection
        oDbCommand = New OleDbCommand
        dtOpVisits = New DataTable
        odsTemp = New DataSet
        Dim ClassDbFunctionsobj As New ClassDbFunctions
        Dim strConn As String
        Dim strSQL As String = ""
        Try

            Try
                ' When the ClinicalUser key is absent, Item returns Nothing and ToString throws,
                ' so the fallback applies. A setting of "CLIN" yields "CLIN.".
                sClinicalUser = System.Configuration.ConfigurationManager.AppSettings().Item("ClinicalUser").ToString + "."
            Catch ex As Exception
                sClinicalUser = "Clinical."
            End Try
            Try
                ' A missing ConnString is rethrown with a clearer message, which the outer Catch
                ' then logs before returning Nothing.
                strConn = System.Configuration.ConfigurationManager.AppSettings().Item("ConnString").ToString()
            Catch ex As Exception
                Throw New System.Exception("Not Found Configuration Settings", ex)
            End Try
            oconnAgainst.ConnectionString = strConn
            oconnAgainst.Open()
            oDbCommand.Connection = oconnAgainst
            strSQL = "  SELECT A.OPN_KEY as OpnKey, "
            strSQL += "         A.VSC_SLNO VisitSlNo, "
            strSQL += "         A.DO_CODE DoCode, "
            strSQL += "         A.PT_NO PtNo, "
            strSQL += "         to_char(A.VSD_DATE,'dd/MM/yyyy') VisitDate, "
            strSQL += "         to_char(A.ENT_DATE,'dd/MM/yyyy hh:mi:ss AM') EntryDate, "
            strSQL += "         INITCAP (B.DOC_NAME) Doctor, "
            strSQL += "         NVL (E.SAC_ALIAS, 'Dr') AS SalutAlieas, "
            strSQL += "         A.opc_mhcode as MhCode,"
            strSQL += "         D.MHC_DESC HospName, "
            strSQL += "         D.MHC_EXTURL HospIp "
            ' The prefix is concatenated as text because a schema name cannot be bound as a
            ' parameter.
            strSQL += "    FROM " & sClinicalUser & "oppatientconsult A, "
            strSQL += "         Doctor B, "
            strSQL += "         Speciality C, "
            strSQL += "         MULTIHOSPITAL D, "
            strSQL += "         salutation E "
            strSQL += "   WHERE     A.do_code = B.DO_CODE "
            strSQL += "         AND B.SP_CODE = C.SP_CODE "
            ' The (+) is an Oracle outer join, so doctors without a salutation still appear and
            ' NVL gives them 'Dr'.
            strSQL += "         AND B.SA_CODE = E.SA_CODE(+) "
            strSQL += "         AND A.opc_mhcode = D.mh_code "
            strSQL += "         AND A.PT_NO = ? "
            ' OLE DB binds "?" by position, not by name, so each AddWithValue must follow the same
            ' order in which its placeholder is appended. With both optional codes given, the
            ' order is patient, hospital, doctor.
            oDbCommand.Parameters.AddWithValue("?", PatientNo)
            ' A blank or whitespace-only code adds neither the clause nor its parameter, keeping
            ' placeholders and parameters in step.
            If MHCode.Trim() <> "" Then
                strSQL += "         AND A.opc_mhcode = ? "
                oDbCommand.Parameters.AddWithValue("?", MHCode)
            End If
            If DoctorCode IsNot Nothing AndAlso DoctorCode.Trim() <> "" Then
                strSQL += "         AND A.DO_CODE = ? "
                oDbCommand.Parameters.AddWithValue("?", DoctorCode)
            End If
            ' Sorting uses the raw date column, because the formatted dd/MM/yyyy text would sort
            ' by day rather than chronologically.
            strSQL += " order by A.VSD_DATE desc"

            oDbCommand.CommandText = strSQL
            Using odrTemp As OleDbDataReader = oDbCommand.ExecuteReader()
                dtOpVisits.Load(odrTemp)
            End Using
            Return dtOpVisits
        Catch ex As Exception
            ' Logs the class, method, message and raw request URL, then swallows the exception.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, including when Open itself failed.
            oconnAgainst.Close()
            oDbCommand.Dispose()
            oconnAgainst.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' On success, returns a table with exactly one row (mhcode, hocname, hosUrl). That row is
    ''' filled only from a matching hospital whose URL is not null. If no such row exists, its
    ''' fields stay DBNull. If several rows qualify, the last one read wins.
    ''' </summary>
    Public Function GetHospitalUrl(ByVal MhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtUrl As New DataTable
        Dim dr As DataRow
        Dim dtHosUrl As New DataTable
        Dim oDbCommand As OleDb.OleDbCommand
        Dim oConnAgainst As New OleDb.OleDbConnection
        oDbCommand = New OleDb.OleDbCommand
        dtUrl.Columns.Add("mhcode")
        dtUrl.Columns.Add("hocname")
        dtUrl.Columns.Add("hosUrl")
        Try
            Dim strSQL, strConn As String
            Dim strClinicalUser As String
            Try
                strClinicalUser = System.Configuration.ConfigurationManager.AppSettings().Item("ClinicalUser").ToString + "."
            Catch ex As Exception
                strClinicalUser = "Clinical."
            End Try
            Try
                strConn = System.Configuration.ConfigurationManager.AppSettings().Item("ConnString").ToString()
            Catch ex As Exception
                Throw New System.Exception("Not Found Configuration Settings", ex)
            End Try
            oConnAgainst.ConnectionString = strConn
            oConnAgainst.Open()
            oDbCommand.Connection = oConnAgainst
            ' The single output row is created before the query and added after the loop whether
            ' or not anything was copied into it.
            dr = dtUrl.NewRow()
            strSQL = "SELECT MH_CODE,MHC_DESC,MHC_EXTURL FROM MULTIHOSPITAL WHERE MH_CODE=?"
            oDbCommand.Parameters.AddWithValue("?", MhCode)
            oDbCommand.CommandText = strSQL
            dtHosUrl = New DataTable
            Using odrTemp As OleDbDataReader = oDbCommand.ExecuteReader()
                dtHosUrl.Load(odrTemp)
            End Using
            For Each eachRow As DataRow In dtHosUrl.Rows
                ' Rows without a URL are skipped entirely, so a hospital lacking a URL yields an
                ' empty row rather than its name.
                If Not IsDBNull(eachRow("MHC_EXTURL")) Then
                    dr("mhcode") = eachRow("MH_CODE")
                    dr("hocname") = eachRow("MHC_DESC")
                    dr("hosUrl") = eachRow("MHC_EXTURL")
                End If
            Next
            dtUrl.Rows.Add(dr)
            Return dtUrl
        Catch exp As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oConnAgainst.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists hospitals. HospStatus True keeps only rows with MHC_STATUS 'Y', and a non-empty HoCode
    ''' restricts the list to that code. The connection string comes from
    ''' AppSettings.GetConnectionString instead of the ConnString key.
    ''' </summary>
    Public Function GetAllMultiHospitalDt(Optional ByVal HospStatus As Boolean = False, Optional ByVal HoCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtMultiHospital As DataTable
        Dim oDbCommand As OleDb.OleDbCommand
        Dim oConnAgainst As New OleDb.OleDbConnection
        oDbCommand = New OleDb.OleDbCommand
        dtMultiHospital = New DataTable
        Dim sSql As String = ""
        Try
            oConnAgainst.ConnectionString = oAppSettings.GetConnectionString()
            oConnAgainst.Open()
            oDbCommand.Connection = oConnAgainst
            sSql = " SELECT MULTIHOSPITAL.MH_CODE, "
            sSql += "       MULTIHOSPITAL.MHC_DESC, "
            sSql += "       MULTIHOSPITAL.MHC_ALIAS, "
            sSql += "       MULTIHOSPITAL.MHC_EXTURL "
            sSql += "  FROM MULTIHOSPITAL "
            If HospStatus Then
                sSql += "  WHERE MHC_STATUS='Y' "
            End If
            ' Chooses AND or WHERE depending on whether the status filter already opened a WHERE
            ' clause. HoCode "H1" alone gives "WHERE MH_CODE=?", and with HospStatus it gives
            ' "WHERE MHC_STATUS='Y' AND MH_CODE=?".
            If Not String.IsNullOrEmpty(HoCode) Then
                If HospStatus Then
                    sSql += "  AND MH_CODE=? "
                Else
                    sSql += "  WHERE MH_CODE=? "
                End If
                oDbCommand.Parameters.AddWithValue("?", HoCode)
            End If
            oDbCommand.CommandText = sSql
            Using odrTemp As OleDbDataReader = oDbCommand.ExecuteReader()
                dtMultiHospital.Load(odrTemp)
            End Using
            ' Closed only on success. On failure, Dispose in Finally releases the connection.
            oConnAgainst.Close()
            Return dtMultiHospital
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oConnAgainst.Dispose()
        End Try
    End Function
End Class
