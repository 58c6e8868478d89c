' Reads a fixed set of parameter columns from the VW_OPPARAM view for the MH_CODE taken from the
' current web session, returning them as a DataTable. The public function only delegates to the
' private one, which builds the connection from AppSettings, runs one parameterized query and
' loads the result. On any exception it logs the error and returns Nothing, so callers must check
' for Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection

Public Class OPParameterDAL
#Region "Class Variables"
    ''' <summary>
    ''' Get OPParameterDAL  
    ''' </summary>
    ''' <returns>OPParameterDAL></returns>
    ''' <remarks>Getting OPParameterDAL as datatable</remarks>
    Public Function GetOPParameterAsDt() As DataTable
        Return GetDatatable()
    End Function

    ''' <summary>
    ''' Get OPParameterDAL  
    ''' </summary>
    ''' <remarks>Getting OPParameterDAL as datatable</remarks>
    Private Function GetDatatable() As DataTable
        Dim appSet As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As DataTable
        Dim params As New List(Of OPParameterDto)
        dt = New DataTable
        Dim strSql As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            strSql = " SELECT OPC_PATIENTIMAGEPATH OPPatientImagePath, "
            strSql += " OPC_NEWREGTYPE OPNewRegType, OPC_CHAR OPAddPrefixChar, OPC_FIRST OPFirstPrefixChar, "
            strSql += " OPC_PTNOSTARTCHAR OPPatientStartChar, OPC_INSCARDPATH OPInsuranceCardPath, " & _
                          " NVL (OPC_VISIT_GRACEMINUTES, -999) OPVisitGrace,  "
            strSql += " OPC_PTCODE OPPatientTypeCode, " & _
                          " NVL (OPC_TOKEN_CHK, 'N') OPAppointmentMethod, " & _
                          " OPD_WDATE OPWorkingDate"

            strSql = strSql & " FROM VW_OPPARAM where MH_CODE=?"
            ' OLE DB binds "?" placeholders by position, not by name; a missing session value
            ' becomes an empty string.
            cmd.Parameters.AddWithValue("MH_CODE", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            cmd.CommandText = strSql
            Using rdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the exception path, so the connection is disposed even
            ' when Close was skipped.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

End Class
