' Loads lookup lists of active third-party administrators and insurances over OLE DB into
' DataTables. Each call opens its own connection from the AppSettings connection string and binds
' an optional search word as a positional parameter. On any exception the error is logged through
' SaveTextToFile and Nothing is returned. The command and connection are disposed in Finally on
' both paths.
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Class for DiagnoLinkDAL
''' </summary>
Partial Public Class DiagnoLinkDAL

#Region "Variables"
    Private sClinicalUser As String = ""
#End Region
    ''' <summary>
    ''' Returns TPA_NAME and TP_CODE of rows whose TPA_STATUS is 'Y', sorted by name; an empty
    ''' SearchWord applies no name filter.
    ''' </summary>
    Public Function LoadTPAList(Optional ByVal SearchWord As String = "") As DataTable
        Dim dtbEmpData As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim oleDBConnForTable As New OleDbConnection
        Dim strQuery As String = ""
        Try
            oleDBConnForTable.ConnectionString = objAppSettings.GetConnectionString
            oleDBConnForTable.Open()
            cmd.Connection = oleDBConnForTable
            strQuery = " SELECT TPA_NAME,TP_CODE FROM TPAMASTER"
            strQuery = strQuery & " WHERE TPA_STATUS ='Y' "
            If SearchWord <> "" Then
                strQuery = strQuery & " AND UPPER(TPA_NAME) like ? "
                ' The word is trimmed, uppercased and wrapped in wildcards, so " abc " becomes
                ' "%ABC%" and matches any uppercased name containing ABC.
                cmd.Parameters.AddWithValue("@SearchWord", "%" & SearchWord.Trim.ToUpper & "%")
            End If
            strQuery = strQuery & " ORDER BY TPA_NAME ASC"
            cmd.CommandText = strQuery
            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dtbEmpData.Load(rdr)
            End Using
            Return dtbEmpData
        Catch ex As Exception
            ' The log entry includes the raw URL of the current web request.
            objAppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, since a failure returns no table while a search with
            ' no hits returns an empty one.
            Return Nothing
        Finally
            cmd.Dispose()
            oleDBConnForTable.Dispose()
        End Try
    End Function

    Public Function LoadInsurances(Optional ByVal SearchWord As String = "", Optional ByVal TpaCode As String = "") As DataTable
        Dim dtbEmpData As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim oleDBConnForTable As New OleDbConnection
        Dim strQuery As String = ""
        Try
            oleDBConnForTable.ConnectionString = objAppSettings.GetConnectionString
            oleDBConnForTable.Open()
            cmd.Connection = oleDBConnForTable
            ' With a TPA code, insurances are joined through tpadetl to that TPA; this branch has
            ' no INC_STATUS filter.
            If TpaCode <> "" Then
                strQuery = "select insurancemaster.inc_desc,insurancemaster.IN_CODE from insurancemaster,tpadetl where insurancemaster.in_CODE=tpadetl.in_CODE "
                strQuery = strQuery & "and tpadetl.TP_Code=? "
                ' OLE DB binds ? markers by position, so this parameter must be added before the
                ' search word to match their order in the SQL.
                cmd.Parameters.AddWithValue("@TpaCode", TpaCode)

                If SearchWord <> "" Then
                    strQuery = strQuery & " AND UPPER(insurancemaster.INC_DESC) like ? "
                    cmd.Parameters.AddWithValue("@SearchWord", "%" & SearchWord.Trim.ToUpper & "%")
                End If
                strQuery = strQuery & " ORDER BY insurancemaster.INC_DESC ASC"
            Else
                ' Without a TPA code, only insurances whose INC_STATUS is 'Y' are listed.
                strQuery = " SELECT INC_DESC,IN_CODE FROM INSURANCEMASTER"
                strQuery = strQuery & " WHERE INC_STATUS ='Y' "
                If SearchWord <> "" Then
                    strQuery = strQuery & " AND UPPER(INC_DESC) like ? "
                    cmd.Parameters.AddWithValue("@SearchWord", "%" & SearchWord.Trim.ToUpper & "%")
                End If
                strQuery = strQuery & " ORDER BY INC_DESC ASC"
            End If

            cmd.CommandText = strQuery
            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dtbEmpData.Load(rdr)
            End Using
            Return dtbEmpData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleDBConnForTable.Dispose()
        End Try
    End Function
End Class
