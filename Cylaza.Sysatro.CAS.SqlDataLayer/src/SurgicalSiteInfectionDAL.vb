' Reads surgical-site-infection records over OLE DB for a patient identified by PT_NO, IP_NO and
' DO_CODE. Each method builds its own AppSettings and opens its own connection from
' GetConnectionString. It binds positional "?" parameters and disposes the command and connection
' in Finally, so the methods share no state and can be called in any order. On an exception a
' method logs through AppSettings.SaveTextToFile and returns Nothing, so callers must tell Nothing
' apart from an empty result.
Imports System.Web


#Region "SurgicalSiteInfectionDAL"
Public Class SurgicalSiteInfectionDAL

    ''' <summary>
    ''' Returns the patient's infection records, newest SID_PDDATE first, each with its procedure
    ''' description SRC_DESC attached. Passing NewPageMode narrows the result to the record whose
    ''' SIN_SLNO equals it, while the empty default applies no such filter.
    ''' </summary>
    Public Function LoadPrevSurgicalSiteInfections(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String, Optional ByVal NewPageMode As String = "") As DataTable
        Dim ac As New AppSettings
        Dim _dataTable As DataTable
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _SqlConnection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim strSql_Save As String = ""
        Dim strModCode As String
        strModCode = ""
        _dataTable = New DataTable
        Try
            _SqlConnection.ConnectionString = ac.GetConnectionString
            _SqlConnection.Open()
            _oleDbCommand.Connection = _SqlConnection
            strModCode = ac.GetClinicalUser()
            strSql = " Select distinct SURGSITEINFECTION.*,vw_surmast.SRC_DESC From SURGSITEINFECTION,vw_surmast where "
            ' The (+) is an Oracle outer join, so a record whose SIC_PDCODE has no match in
            ' vw_surmast is still returned, with SRC_DESC null.
            strSql = strSql & " SURGSITEINFECTION.SIC_PDCODE = vw_surmast.SR_CODE(+) "
            strSql = strSql & " AND SURGSITEINFECTION.PT_NO = ? "
            ' OLE DB binds "?" markers by position, not by the "@" names, so each AddWithValue
            ' must follow the order in which its marker is appended to strSql. A Nothing argument
            ' is sent as an empty string.
            _oleDbCommand.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            strSql = strSql & " AND SURGSITEINFECTION.IP_NO = ? AND SURGSITEINFECTION.DO_CODE = ? "
            _oleDbCommand.Parameters.AddWithValue("@IpNo", If(IpNo, ""))
            _oleDbCommand.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            If NewPageMode <> "" Then
                strSql = strSql & " And SURGSITEINFECTION.SIN_SLNO = ? "
                _oleDbCommand.Parameters.AddWithValue("@NewPageMode", NewPageMode)
            End If
            strSql = strSql & " ORDER BY SURGSITEINFECTION.SID_PDDATE DESC "
            _oleDbCommand.CommandText = strSql
            Using reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader
                _dataTable.Load(reader)
            End Using
            Return _dataTable
        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _SqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the description of one procedure code in VW_SURMAST. SurPdCode has no declared
    ''' type, so it arrives as Object. ExecuteScalar takes the first column of the first row and
    ''' gives Nothing when no row matches, and that Nothing is what the caller receives.
    ''' </summary>
    Public Function GetSurgeryProcedure(ByVal SurPdCode) As String
        Dim ac As New AppSettings
        Dim cmdToExecute As OleDb.OleDbCommand
        Dim cnToUse As New OleDb.OleDbConnection
        cmdToExecute = New OleDb.OleDbCommand
        Dim strSQL As String
        Dim strName As String = ""
        Dim strModCode As String = ""
        strSQL = ""
        Try
            strModCode = ac.GetClinicalUser()
            cnToUse.ConnectionString = ac.GetConnectionString
            cnToUse.Open()
            cmdToExecute.Connection = cnToUse
            strSQL = " select distinct VW_SURMAST.SRC_DESC from " & _
                   "VW_SURMAST where " & _
                    "VW_SURMAST.SR_CODE = ? "
            cmdToExecute.Parameters.AddWithValue("@SurPdCode", If(SurPdCode, ""))
            cmdToExecute.CommandText = strSQL
            strName = cmdToExecute.ExecuteScalar
            cnToUse.Close()
            Return strName
        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnToUse.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the highest SIN_SLNO stored for the patient, for example "3" when records numbered 1,
    ''' 2 and 3 exist.
    ''' </summary>
    Public Function LoadMaxSlno(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String) As String
        Dim ac As New AppSettings
        Dim _dataTable As DataTable
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _SqlConnection As New OleDb.OleDbConnection
        Dim slno As String
        Dim strSql As String = ""
        _dataTable = New DataTable
        Try
            slno = ""
            _SqlConnection.ConnectionString = ac.GetConnectionString
            _SqlConnection.Open()
            _oleDbCommand.Connection = _SqlConnection
            ' MAX always yields exactly one row, holding DBNull when no record matches.
            strSql = "Select Max(SIN_SLNO) NxtSlno from SURGSITEINFECTION where PT_NO=?" & _
                " AND IP_NO = ? And DO_CODE=?"
            _oleDbCommand.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            _oleDbCommand.Parameters.AddWithValue("@IpNo", If(IpNo, ""))
            _oleDbCommand.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            _oleDbCommand.CommandText = strSql
            Dim maxSlno As Object = _oleDbCommand.ExecuteScalar()
            ' The DBNull case becomes an empty string, so "" means there are no records yet, while
            ' Nothing from the Catch means the query failed.
            slno = If(maxSlno Is Nothing OrElse IsDBNull(maxSlno), "", CStr(maxSlno))
            Return slno
        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _SqlConnection.Dispose()
        End Try
    End Function

End Class
#End Region
