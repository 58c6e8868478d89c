' Looks up, for one inpatient admission and one generic code, the doctor name and time of each
' drug given at or after a scheduled time, newest first. The method opens its own OleDb
' connection, binds three positional values in the order of the ? markers, and loads the reader
' into a DataTable. On error it logs the method name and request URL. The Finally block closes and
' disposes the connection whether or not the query succeeded.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class IPPrescriptionDAL


    Public Function CheckGenericSchedule(ByVal IPNo As String, ByVal GenericCode As String, ByVal scheduletime As DateTime) As DataTable
        Dim AppSettingsclass As New AppSettings
        Dim conobj As OleDbConnection = New OleDbConnection
        Dim comm As OleDbCommand = New OleDbCommand
        Dim clsobj As New ClassDbFunctions
        Dim dt As New DataTable
        Try
            Dim StrSql As String = ""
            conobj.ConnectionString = AppSettingsclass.GetConnectionString()
            conobj.Open()
            comm.Connection = conobj

            StrSql = "    select doc_name,ptd_date from patdrugiven,meddesc,doctor where  patdrugiven.it_code=meddesc.it_code and  patdrugiven.do_code=doctor.do_code and ip_no=?"
            StrSql += "   and meddesc.CM_CODE=? and ptd_date>= to_date(?,'dd/mm/yyyy hh12:mi:ss am')"
            StrSql += "  order by ptd_date desc"

            comm.CommandText = StrSql
            comm.Parameters.AddWithValue("?", If(IPNo, String.Empty))
            comm.Parameters.AddWithValue("?", If(GenericCode, String.Empty))
            ' The time is formatted with the invariant culture so that it matches the to_date mask
            ' 'dd/mm/yyyy hh12:mi:ss am' on every server. For example, 14:05:09 gives the time
            ' part 02:05:09 PM.
            comm.Parameters.AddWithValue("?", scheduletime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            Using odr As OleDbDataReader = comm.ExecuteReader()
                dt.Load(odr)
            End Using

            Return dt
        Catch ex As Exception
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the table is returned instead of Nothing, so a caller sees an empty or
            ' partly loaded table and cannot tell a failure from having no rows.
            Return dt
        Finally
            conobj.Close()
            comm.Dispose()
            conobj.Dispose()
        End Try
    End Function
End Class
