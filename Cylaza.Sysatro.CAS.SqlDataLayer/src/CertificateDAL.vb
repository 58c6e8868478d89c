' Reads and writes certificate rows in a CERTIFICATES table whose name is prefixed by a
' clinical-user string from AppSettings. The read methods open an Oracle client connection from
' GetConnectionStringForFunc, bind named parameters and load the results into a DataTable.
' SaveCertificate and DeleteCertificate instead use an OLE DB connection from GetConnectionString
' inside a transaction, with positional parameters. Deleting updates CTC_STATUS and
' CTC_CANCELUSCODE rather than removing the row, and GetCertificates and GetCertificateLog return
' only rows whose status is 'Y' or null. Every method builds and disposes its own connection, and
' on error most of them log through AppSettings.SaveTextToFile and rethrow a wrapped exception.
#Region " Imports "
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.IO
Imports System.Web


#End Region

#Region " CertificateDAL "
Public Class CertificateDAL
#Region " DLL Functions "
    ''' <summary>
    ''' Holds the prefix placed directly in front of table names in the SQL text. Each method
    ''' reassigns it from GetClinicalUser before building a query, so if it names a schema it must
    ''' carry its own trailing separator. An empty value leaves the names unqualified.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns every active certificate of one patient with the raw column names, newest ED_DATE
    ''' first.
    ''' </summary>
    Public Function GetCertificates(ByVal PatientNo As String) As DataTable
        Dim oApp As New AppSettings
        Dim oCmd As New OracleCommand
        Dim oDataTable As New DataTable
        Dim oConn As New OracleConnection
        Dim sSQL As String = ""

        Try
            sClinicalUser = oApp.GetClinicalUser()
            oConn.ConnectionString = oApp.GetConnectionStringForFunc()
            oConn.Open()
            oCmd.Connection = oConn
            sSQL = " SELECT CID, "
            sSQL &= "       PATIENTID, "
            sSQL &= "       DO_CODE, "
            sSQL &= "       CTID, "
            sSQL &= "       CTNAME, "
            sSQL &= "       CDATE, "
            sSQL &= "       CCONTENT, "
            sSQL &= "       PREP_DO_CODE, "
            sSQL &= "       SHOW_SIGNATURE, "
            sSQL &= "       ED_DATE "
            sSQL &= "  FROM " & sClinicalUser & "CERTIFICATES "
            ' A null CTC_STATUS counts as active. Any other value, such as one written by
            ' DeleteCertificate, hides the row here.
            sSQL += " where PATIENTID=:PT_NO and nvl(CTC_STATUS,'Y')='Y' "
            sSQL &= " order by ED_DATE desc "
            oCmd.CommandText = sSQL
            ' A Nothing patient number is bound as an empty string, which Oracle treats as NULL,
            ' so the query then returns no rows instead of failing.
            oCmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
            Using oDr = oCmd.ExecuteReader()
                oDataTable.Load(oDr)
            End Using

            oConn.Close()
            Return oDataTable
        Catch Ex As Exception
            ' The log message reads the current request's RawUrl, so this path expects to run
            ' inside a web request. The original exception is kept as the inner exception of the
            ' one thrown.
            oApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & _
                              " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                              Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed to Get Certificate", Ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks a certificate up by CID and aliases its columns to property-style names such as
    ''' CertificateId and Edate. Unlike the other reads, it applies no CTC_STATUS filter, so a
    ''' cancelled certificate still loads.
    ''' </summary>
    Public Function LoadCertificate(ByVal CertificateId As String) As DataTable
        Dim oApp As New AppSettings
        Dim oCmd As New OracleCommand
        Dim oDataTable As New DataTable
        Dim oConn As New OracleConnection
        Dim sSQL As String = ""
        Try
            sClinicalUser = oApp.GetClinicalUser()
            oConn.ConnectionString = oApp.GetConnectionStringForFunc()
            oConn.Open()
            oCmd.Connection = oConn
            sSQL = " SELECT CID CertificateId, "
            sSQL &= "       PATIENTID PatientId, "
            sSQL &= "       DO_CODE DoctorCode, "
            sSQL &= "       CTID TemplateId, "
            sSQL &= "       CTNAME TemplateName, "
            sSQL &= "       CDATE CertificateDate, "
            sSQL &= "       CCONTENT Certificate, "
            sSQL &= "       PREP_DO_CODE PreferedDoCode, "
            sSQL &= "       SHOW_SIGNATURE ShowSignature, "
            sSQL &= "       ED_DATE Edate"
            sSQL &= "  FROM " & sClinicalUser & "CERTIFICATES "
            sSQL += " where CID=:CID"
            sSQL &= " order by ED_DATE desc "
            oCmd.CommandText = sSQL
            oCmd.Parameters.AddWithValue("CID", If(CertificateId, ""))
            Using oDr = oCmd.ExecuteReader()
                oDataTable.Load(oDr)
            End Using

            oConn.Close()
            Return oDataTable
        Catch Ex As Exception
            oApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & _
                              " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                              Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed to Load Certificate", Ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one certificate in a single transaction and returns its new CID. The CID is also
    ''' written back into _certificateDto, and it stays there even when the insert later fails and
    ''' is rolled back. CTID and CTNAME come from _templateDto, and every other column comes from
    ''' _certificateDto.
    ''' </summary>
    Public Function SaveCertificate(ByVal _certificateDto As Core.CertificateDto, ByVal _templateDto As Core.TemplateDto) As Integer
        Dim oTrans As OleDbTransaction = Nothing
        Dim oApp As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDataAdapter As New OleDbDataAdapter
        Dim sSQL As String = ""
        Try
            sClinicalUser = oApp.GetClinicalUser()
            ' Writes go through OLE DB with GetConnectionString, while the reads in this class use
            ' the Oracle client and GetConnectionStringForFunc.
            oConn.ConnectionString = oApp.GetConnectionString()
            oCmd.Connection = oConn
            oConn.Open()
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans

            ' Next CID is the highest existing CID plus one, read inside the transaction; an empty
            ' table yields 1, and a highest CID of 41 yields 42. The table lock, held until commit
            ' or rollback, makes concurrent saves read it one after another.
            oCmd.CommandText = "LOCK TABLE " & sClinicalUser & "CERTIFICATES IN EXCLUSIVE MODE"
            oCmd.ExecuteNonQuery()
            sSQL = "select nvl(max(CID),0)+1 MaxSlNo from " & sClinicalUser & "CERTIFICATES"
            oCmd.CommandText = sSQL
            _certificateDto.CertificateId = CInt(oCmd.ExecuteScalar)

            sSQL = "Select * from " & sClinicalUser & "CERTIFICATES "

            ' Loading the whole table gives the DataTable the column schema that NewRow needs. The
            ' loaded rows are Unchanged, so the adapter's Update sends none of them back.
            Dim dtTextPatients As New DataTable("dtCertificates")
            oCmd.CommandText = sSQL
            Using dr = oCmd.ExecuteReader()
                dtTextPatients.Load(dr)
            End Using
            ' The '?' markers are positional, so the parameters below must be added in exactly
            ' this column order.
            sSQL = "INSERT INTO " & sClinicalUser & "CERTIFICATES "
            sSQL += "(CID, PATIENTID ,DO_CODE ,CTID ,CTNAME ,CDATE ,CCONTENT ,PREP_DO_CODE ,SHOW_SIGNATURE,US_CODE,CTC_STATUS ) "
            sSQL += " VALUES(?, ? ,? ,? ,? ,? ,? ,? ,? ,?,?)"

            oCmd.CommandText = sSQL
            ' Each parameter's SourceColumn names a column of the new row, and the adapter copies
            ' that row's values into the parameters when it runs InsertCommand.
            oCmd.Parameters.Add(New OleDbParameter("CID", OleDbType.Numeric, 10, "CID"))
            oCmd.Parameters.Add(New OleDbParameter("PATIENTID", OleDbType.VarChar, 10, "PATIENTID"))
            oCmd.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
            oCmd.Parameters.Add(New OleDbParameter("CTID", OleDbType.Numeric, 10, "CTID"))
            oCmd.Parameters.Add(New OleDbParameter("CTNAME", OleDbType.VarChar, 250, "CTNAME"))
            oCmd.Parameters.Add(New OleDbParameter("CDATE", OleDbType.Date, 20, "CDATE"))
            oCmd.Parameters.Add(New OleDbParameter("CCONTENT", OleDbType.LongVarChar, Integer.MaxValue, "CCONTENT"))
            oCmd.Parameters.Add(New OleDbParameter("PREP_DO_CODE", OleDbType.Char, 4, "PREP_DO_CODE"))
            oCmd.Parameters.Add(New OleDbParameter("SHOW_SIGNATURE", OleDbType.Char, 1, "SHOW_SIGNATURE"))
            oCmd.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
            oCmd.Parameters.Add(New OleDbParameter("CTC_STATUS", OleDbType.Char, 1, "CTC_STATUS"))
            oDataAdapter.InsertCommand = oCmd

            Dim dr_Master As DataRow

            dr_Master = dtTextPatients.NewRow
            With dr_Master
                .Item("CID") = _certificateDto.CertificateId
                .Item("PATIENTID") = _certificateDto.PatientId
                .Item("DO_CODE") = _certificateDto.DoctorCode
                .Item("CTID") = _templateDto.TemplateId
                .Item("CTNAME") = _templateDto.TemplateName
                .Item("CDATE") = _certificateDto.CertificateDate
                .Item("CCONTENT") = _certificateDto.Certificate
                .Item("PREP_DO_CODE") = _certificateDto.PrepareDoctorCode
                .Item("SHOW_SIGNATURE") = _certificateDto.ShowSignature
                .Item("US_CODE") = _certificateDto.UserCode
                .Item("CTC_STATUS") = _certificateDto.sStatus

            End With
            dtTextPatients.Rows.Add(dr_Master)
            ' Only the single row in the Added state is sent, so Update runs the INSERT once,
            ' under the transaction that still holds the table lock.
            oDataAdapter.Update(dtTextPatients)
            oTrans.Commit()
            oConn.Close()
            Return _certificateDto.CertificateId

        Catch ex As Exception

            ' If the failure happens before BeginTransaction, for example when Open fails, oTrans
            ' is still Nothing and no rollback is attempted.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & _
                          " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                      Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Certificate.", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the command text held in sSQL and returns the rows. Unlike the other methods, any
    ''' exception here is neither logged nor rethrown: the caller gets Nothing and must check for
    ''' it.
    ''' </summary>
    Public Function GetCertificatesTemplates(Optional ByVal Filter As String = "") As DataTable
        Dim oApp As New AppSettings
        Dim oCmd As New OracleCommand
        Dim oDataTable As New DataTable
        Dim oConn As New OracleConnection
        Dim sSQL As String = ""

        Try
            sClinicalUser = oApp.GetClinicalUser()
            oConn.ConnectionString = oApp.GetConnectionStringForFunc()
            oConn.Open()
            oCmd.Connection = oConn
            oCmd.CommandText = sSQL
            Using oDr = oCmd.ExecuteReader()
                oDataTable.Load(oDr)
            End Using

            oConn.Close()
            Return oDataTable
        Catch Ex As Exception
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns a patient's active certificates joined to template, preparing-doctor and user names,
    ''' with optional filters for template, date range and a single CID. Dates left at their default
    ''' are not used as filters.
    ''' </summary>
    Public Function GetCertificateLog(ByVal _PtNo As String, Optional ByVal _CertifId As String = "", Optional ByVal LogId As String = "", Optional ByVal _FromDate As DateTime = #12:00:00 AM#, Optional ByVal _ToDate As DateTime = #12:00:00 AM#) As DataTable
        Dim oApp As New AppSettings
        Dim oCmd As New OracleCommand
        Dim oDataTable As New DataTable
        Dim oConn As New OracleConnection
        Dim sSQL As String = ""
        Try
            sClinicalUser = oApp.GetClinicalUser()
            oConn.ConnectionString = oApp.GetConnectionStringForFunc()
            oConn.Open()
            oCmd.Connection = oConn
            sSQL = " SELECT CERTIFICATES.CID as LogId, "
            sSQL &= "       CERTIFICATES.PATIENTID, "
            sSQL &= "       CERTIFICATES.DO_CODE, "
            sSQL &= "       CERTIFICATES.CTID, "
            sSQL &= "       CERTIFICATES.CTNAME, "
            sSQL &= "       CERTIFICATES.CDATE , "
            sSQL &= "       CERTIFICATES.CCONTENT as PageContent, "
            sSQL &= "       CERTIFICATES.PREP_DO_CODE, "
            sSQL &= "       CERTIFICATES.SHOW_SIGNATURE, "
            sSQL &= "       CERTIFICATES.ED_DATE as LogDateTime,"
            sSQL &= "       DOCTOR.DOC_NAME as PrepDocName,"
            sSQL &= "       USERS.USC_NAME as UserName,"
            sSQL &= "       CERT_TEMPLATES.CTNAME AS CertificateName"
            ' DOCTOR and USERS are not prefixed with sClinicalUser, so they resolve against the
            ' connection's default schema.
            sSQL &= "  FROM " & sClinicalUser & "CERTIFICATES,DOCTOR,USERS, " & sClinicalUser & "CERT_TEMPLATES"
            'CERT_TEMPLATES
            sSQL += "  WHERE CERTIFICATES.PATIENTID=:PT_NO  and nvl(CERTIFICATES.CTC_STATUS,'Y')='Y'"
            oCmd.Parameters.AddWithValue("PT_NO", If(_PtNo, ""))

            ' Despite its name, _CertifId filters on CTID, the template id, not on the
            ' certificate's CID.
            If _CertifId.Trim.Length > 0 Then
                sSQL += "  AND CERTIFICATES.CTID=:CTID "
                oCmd.Parameters.AddWithValue("CTID", _CertifId)
            End If
            If Not IsNothing(_FromDate) Then
                ' The default #12:00:00 AM# is DateTime.MinValue, whose Ticks is 0, so only a date
                ' the caller supplies adds a bound.
                If _FromDate.Ticks > 0 Then
                    ' The date is formatted with the invariant culture to match the 'dd/MM/yyyy'
                    ' mask. The lower bound starts at 00:00:00 and the upper bound below ends at
                    ' 23:59:59, so both end days are included whole.
                    sSQL += "  AND CERTIFICATES.CDATE>=TO_DATE ('" & _FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            If Not IsNothing(_ToDate) Then
                If _ToDate.Ticks > 0 Then
                    sSQL += "  AND CERTIFICATES.CDATE<=TO_DATE ('" & _ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            ' These conditions act as inner joins, so a certificate whose template, preparing
            ' doctor or user has no matching row is left out of the result.
            sSQL += "  AND CERT_TEMPLATES.CTID = CERTIFICATES.CTID"
            sSQL += "  AND CERTIFICATES.PREP_DO_CODE=DOCTOR.DO_CODE"
            sSQL += "  AND USERS.US_CODE=CERTIFICATES.US_CODE"

            ' LogId is matched against CID, which the select list also exposes under the alias
            ' LogId.
            If String.IsNullOrEmpty(LogId) = False Then
                sSQL += "  AND CERTIFICATES.CID=:LOG_ID "
                oCmd.Parameters.AddWithValue("LOG_ID", LogId)
            End If
            sSQL += "     ORDER BY  CERTIFICATES.ED_DATE DESC"
            oCmd.CommandText = sSQL
            Using oDr = oCmd.ExecuteReader()
                oDataTable.Load(oDr)
            End Using

            oConn.Close()
            Return oDataTable
        Catch Ex As Exception
            oApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & _
                              " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                              Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed to Get Certificate", Ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Cancels a certificate by writing the DTO's sStatus and UserCode into CTC_STATUS and
    ''' CTC_CANCELUSCODE for its CID. Once the status is anything other than 'Y', the row no longer
    ''' appears in GetCertificates or GetCertificateLog.
    ''' </summary>
    Public Function DeleteCertificate(ByVal _certificateDto As Core.CertificateDto) As Boolean
        Dim oTrans As OleDbTransaction = Nothing
        Dim oApp As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDataAdapter As New OleDbDataAdapter
        Dim sSQL As String = ""
        Try
            sClinicalUser = oApp.GetClinicalUser()
            oConn.ConnectionString = oApp.GetConnectionString()
            oCmd.Connection = oConn
            oConn.Open()
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans

            sSQL = "update " & sClinicalUser & "CERTIFICATES set CTC_STATUS=?,CTC_CANCELUSCODE=? where CID=?"

            oCmd.CommandText = sSQL
            ' The parameters are positional and are added in the order of the '?' markers. A
            ' Nothing status or user code is bound as an empty string.
            oCmd.Parameters.AddWithValue("CTC_STATUS", If(_certificateDto.sStatus, ""))
            oCmd.Parameters.AddWithValue("CTC_CANCELUSCODE", If(_certificateDto.UserCode, ""))
            oCmd.Parameters.AddWithValue("CID", _certificateDto.CertificateId)
            ' The affected-row count is ignored, so a CID that matches no row still commits.
            oCmd.ExecuteNonQuery()

            oTrans.Commit()
            oConn.Close()
            ' The method returns True on success and throws on any failure, so False is never
            ' returned.
            Return True

        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oApp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & _
                          " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                      Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Certificate.", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region

End Class
#End Region
