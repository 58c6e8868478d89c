' Loads the LicenseKey of every Application_License row with nActive equal to 1 into a DataTable
' over OLE DB, using the connection string from AppSettings. On any exception it logs the method,
' message and request URL through AppSettings and returns Nothing, and the command and connection
' are disposed in Finally on both paths.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web


Imports FentaVo.Sysatro.CAS.Core
Public Class AppLicenseDAL


    Public Sub New()
    End Sub
    Public Function GetLicenseInfo(ByVal ServerUID As String) As DataTable
        Dim objSettings As New AppSettings         ' Create object for AppSettings class
        Dim dt As New DataTable()
        Dim oledbcmd As OleDbCommand = New OleDbCommand()
        Dim oleconn As OleDbConnection = New OleDbConnection()
        Try
            oleconn.ConnectionString = objSettings.GetConnectionString()
            oleconn.Open()
            oledbcmd.Connection = oleconn
            Dim SQL As String = "select LicenseKey from Application_License where nActive =1"
            oledbcmd.CommandText = SQL
            Using sqlDataRead As OleDbDataReader = oledbcmd.ExecuteReader()
                dt.Load(sqlDataRead)
            End Using

            ' Finally still runs after this return, so the connection is closed once the table is
            ' filled.
            Return dt

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            oledbcmd.Dispose()
            oleconn.Dispose()
        End Try

    End Function

End Class
