' Three independent lookups run against the database for one patient: the patient's non-insurance
' company details, the room category on a pending bed-shift request, and the visit serials for one
' day and one code. Each method builds its own AppSettings and connection, runs one query with
' positional parameters, and loads the reader into a new DataTable. Command and connection are
' disposed in Finally, so no state is shared and the methods can be called in any order. On any
' exception the method name, message and current request URL are logged through SaveTextToFile
' before a fallback value is returned.
Imports System.Data.OleDb

Partial Public Class PAssessmentDAL

    ''' <summary>Get Customer Code like NHS,BUC,CTHUB and other information based on PatientNumber CUC_INSURANCE = 'N'</summary>
    ''' <param name="PtNo">Patient number</param>
    Public Function GetPatientCompanyDetails(ByVal PtNo As String) As DataTable
        ' A new AppSettings per call supplies both the connection string and the error logger used
        ' in the Catch block.
        Dim _ConnectionString As New AppSettings
        Dim dtcusdetails As New DataTable()
        
        Dim _sqlstring As String = ""
        Dim _conFundingPriCompany As New OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand()
        Try
            With _conFundingPriCompany
                .ConnectionString = _ConnectionString.GetConnectionString()
                .Open()
            End With
            objCommand.Connection = _conFundingPriCompany
            _sqlstring = "SELECT CUSTOMER.CU_CODE, "
            _sqlstring &= "  CUC_NAME, "
            _sqlstring &= "  CUC_ALIAS "
            _sqlstring &= " FROM PATIENT_PAYMENTTYPE, "
            _sqlstring &= "  CUSTOMER "
            _sqlstring &= " WHERE PATIENT_PAYMENTTYPE.cu_code=CUSTOMER.cu_code "
            _sqlstring &= "  and CUSTOMER.CUC_INSURANCE = 'N' AND CUSTOMER.CUC_STATUS = 'Y' "
            ' OleDb binds "?" placeholders by position, not by name, so the order of AddWithValue
            ' calls must follow the order of the placeholders in the text.
            _sqlstring = _sqlstring & " AND PATIENT_PAYMENTTYPE.pt_no    = ?"
            objCommand.CommandText = _sqlstring
            ' A null patient number is replaced so the parameter always carries a string value.
            objCommand.Parameters.AddWithValue("?", If(PtNo, String.Empty))
            Using dr As OleDb.OleDbDataReader = objCommand.ExecuteReader
                ' Load takes its columns from the reader, here CU_CODE, CUC_NAME and CUC_ALIAS,
                ' with one row for each matching payment-type record.
                dtcusdetails.Load(dr)
            End Using
            _conFundingPriCompany.Close()
            Return dtcusdetails
        Catch ex As Exception
            _ConnectionString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, since failure yields no table at all rather than an
            ' empty one.
            Return Nothing
        Finally
            objCommand.Dispose()
            _conFundingPriCompany.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the RCC_DESC column, renamed currentroom, for bed-shift requests of this patient
    ''' whose assessment status is 'P'.
    ''' </summary>
    Public Function GetCurrentRoomCat(ByVal ptno As String) As DataTable
        Dim _ConnectionString As New AppSettings
        Dim dtcurrentroom As New DataTable()
        Dim query As String = ""
        Dim _conroom As New OleDbConnection
        Dim objCmd As New OleDb.OleDbCommand()
        Try
            With _conroom
                .ConnectionString = _ConnectionString.GetConnectionString()
                .Open()
            End With
            objCmd.Connection = _conroom

            query += "SELECT ROOMCATEGORY.RCC_DESC currentroom "
            query += " FROM bedshiftrequest, "
            query += "  roomcategory "
            query += "WHERE BEDSHIFTREQUEST.RC_CODE      =ROOMCATEGORY.RC_CODE "
            query = query & "AND BEDSHIFTREQUEST.PT_NO          = ? "
            query += "AND BEDSHIFTREQUEST.BSC_ASSESSTATUS='P'"

            objCmd.CommandText = query
            ' The number is trimmed before binding; a null ptno throws here, inside Try, so it is
            ' logged and Nothing is returned.
            objCmd.Parameters.AddWithValue("?", ptno.Trim)
            Using dr As OleDb.OleDbDataReader = objCmd.ExecuteReader
                dtcurrentroom.Load(dr)
            End Using

            ' There is no explicit Close; the Dispose in Finally releases the connection after the
            ' table is returned.
            Return dtcurrentroom
        Catch ex As Exception
            _ConnectionString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            _conroom.Dispose()
        End Try
    End Function

    Public Function GetPatientVisitNo(ByVal _patno As String, ByVal MH_CODE As String, visitdate As Date) As DataTable
        Dim query As String = ""
        Dim objCmd = New OleDb.OleDbCommand()
        Dim _con As New OleDbConnection
        Dim _ConnectionString As New AppSettings
        Dim dtvisit As New DataTable()

        Try
            With _con
                .ConnectionString = _ConnectionString.GetConnectionString()
                .Open()
            End With
            objCmd.Connection = _con
            query = " select vsc_slno,do_code  from visitdetl"
            ' The date is formatted with the invariant culture as dd/MM/yyyy and bracketed from
            ' 00:00:00 to 23:59:59, so the time part of visitdate is discarded and the whole
            ' calendar day matches.
            query = query & " where vsd_date between  to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            query = query & " and to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' Descending vsc_slno puts the highest serial in the first row.
            query = query & " and pt_no = ? and MH_CODE= ? order by vsc_slno desc"
            objCmd.CommandText = query
            ' Bound first, matching pt_no, followed by MH_CODE; swapping these two calls would
            ' swap the filters.
            objCmd.Parameters.AddWithValue("?", If(_patno, String.Empty))
            objCmd.Parameters.AddWithValue("?", If(MH_CODE, String.Empty))
            Using dr As OleDb.OleDbDataReader = objCmd.ExecuteReader
                dtvisit.Load(dr)
            End Using
            Return dtvisit
        Catch ex As Exception
            _ConnectionString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other two lookups, failure returns the table itself, which may be empty,
            ' so callers cannot tell an error from no visits.
            Return dtvisit
        Finally
            objCmd.Dispose()
            _con.Dispose()
        End Try
        
    End Function

End Class
