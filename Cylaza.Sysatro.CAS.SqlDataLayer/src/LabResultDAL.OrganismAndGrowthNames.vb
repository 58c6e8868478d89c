' Looks up descriptive names for organism and growth codes over an OLE DB connection built from
' AppSettings' connection string. Each lookup opens its own connection, binds the code as one
' positional parameter, and disposes the command and connection in Finally. On any exception it
' logs the method name, message and request URL through SaveTextToFile and returns Nothing. Both
' methods set sClinicalUser before querying.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreDataLayer
Imports System.Data.OleDb

Partial Public Class LabResultDAL

    Public Function GetOrganismNameFromCode(ByVal Organism As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDT As DataTable
        Dim cnADONew As New OleDbConnection
        Dim cmdOracle As New OleDbCommand
        Dim sql As String = ""
        Dim Str As String = ""
        objDT = New DataTable
        Try
            cnADONew.ConnectionString = objAppSettings.GetConnectionString
            cnADONew.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOracle.Connection = cnADONew
            ' The (+) is an Oracle outer join, so an organism with no matching group still returns
            ' a row with a null OGC_DESC. An unknown OR_CODE gives an empty table, not Nothing.
            Str = "select O.ORC_DESC, O.OG_CODE, G.OGC_DESC from organism O, organismgroup G " & _
                   " where O.OG_CODE=G.OG_CODE(+) and  O.OR_CODE=?"
            cmdOracle.CommandText = Str
            ' OLE DB binds "?" placeholders by position, so the parameter name is ignored. A
            ' Nothing code is sent as an empty string.
            cmdOracle.Parameters.AddWithValue("?", If(Organism, String.Empty))
            Using cdr As OleDbDataReader = cmdOracle.ExecuteReader()
                objDT.Load(cdr)
            End Using

            cnADONew.Close()
            Return objDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdOracle.Dispose()
            cnADONew.Dispose()
        End Try


    End Function
    Public Function GetGrowthNameFromCode(ByVal Growth As String) As String
        Dim objAppSettings As New AppSettings
        Dim cnADONew As New OleDbConnection
        Dim cmdOracle As New OleDbCommand
        Dim sql As String = ""
        Dim Result As String = ""
        Dim Str As String = ""
        Try
            cnADONew.ConnectionString = objAppSettings.GetConnectionString
            cnADONew.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOracle.Connection = cnADONew
            Str = "select G.GRC_DESC from GROWTH G where G.GR_CODE=?"
            cmdOracle.CommandText = Str
            cmdOracle.Parameters.AddWithValue("?", If(Growth, String.Empty))
            ' ExecuteScalar returns the first column of the first row. If no row matches, it
            ' returns Nothing and CStr keeps Nothing. A DBNull description makes CStr throw, which
            ' ends in the Catch.
            Result = CStr(cmdOracle.ExecuteScalar())
            cnADONew.Close()

            Return Result
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdOracle.Dispose()
            cnADONew.Dispose()
        End Try


    End Function

End Class
