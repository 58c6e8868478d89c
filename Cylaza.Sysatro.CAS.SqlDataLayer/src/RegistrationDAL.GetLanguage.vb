' Returns the active language list as a DataTable for callers to bind or read. It opens an OleDb
' connection from the configured connection string, runs one query and loads every row before the
' reader closes. Any failure is logged to a file and rethrown wrapped in a new exception.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Partial Public Class RegistrationDAL
#Region "Public Functions/ Subroutines"

    Public Function GetLanguage() As DataTable
        Dim SettingsService As New AppSettings
        Dim cnAuth As New OleDbConnection
        Dim cmdAuth As New OleDbCommand
        Dim dsReturn As DataTable
        Dim lstALlGroups As New List(Of UserGroupDto)
        Dim dtDetails As New DataTable


        Dim sqlStr As String = ""
        Try
            cnAuth.ConnectionString = SettingsService.GetConnectionString()
            cnAuth.Open()
            cmdAuth.Connection = cnAuth
            ' The query capitalises each description, turns a null default flag into 'N', keeps
            ' only rows whose status is 'Y', and sorts them by description.
            sqlStr = "    SELECT initcap(LGC_DESC) LGC_DESC "
            sqlStr &= "  , LG_CODE,nvl(LGC_DEFAULT,'N') LGC_DEFAULT "
            sqlStr &= "    FROM LANGUAGE WHERE LGC_STATUS = 'Y'  "
            sqlStr &= "    ORDER BY LGC_DESC ASC "
            cmdAuth.CommandText = sqlStr
            Using oReader As OleDbDataReader = cmdAuth.ExecuteReader
                dtDetails.Load(oReader)
            End Using
            cnAuth.Close()
            dsReturn = dtDetails
        Catch ex As Exception
            ' The log message reads the current web request's raw URL, so it assumes a request is
            ' in progress.
            SettingsService.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' This runs on both the success and error paths, so the connection is released even
            ' when the query throws.
            cmdAuth.Dispose()
            cnAuth.Dispose()
        End Try
        Return dsReturn

    End Function


#End Region


End Class
