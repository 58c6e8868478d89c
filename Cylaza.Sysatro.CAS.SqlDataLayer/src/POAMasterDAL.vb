' Reads rows from the POAMASTER table through OleDb, either as a search over code and description
' or as a lookup of one exact PA_CODE. Each call opens its own connection from the AppSettings
' connection string, loads the reader into a DataTable, and disposes the command and connection in
' Finally. Any exception is logged through AppSettings.SaveTextToFile with the current request
' URL, and the method returns Nothing, so callers must check for Nothing before using the table.
Imports System.Data.OleDb
Imports System.Web
Public Class POAMasterDAL

    ''' <summary>
    ''' Overwritten from AppSettings at the start of every query; the shown methods do not read it
    ''' afterwards.
    ''' </summary>
    Private sClinicalUser As String

    Public Sub New()
        sClinicalUser = ""
    End Sub

    ''' <summary>
    ''' To retrieve records as DataTable
    ''' </summary>
    Public Function POARetrieveAsDt(Optional ByVal SearchCode As String = "", Optional ByVal SearchDesc As String = "") As DataTable
        Dim oAppSetting As New AppSettings

        Dim ocon As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sSQL As String = ""

        Try
            sClinicalUser = oAppSetting.GetClinicalUser

            ocon.ConnectionString = oAppSetting.GetConnectionString
            ocon.Open()

            ocmd.Connection = ocon

            sSQL = sSQL & " SELECT PA_CODE, "
            sSQL = sSQL & "       PAC_DESC, "
            sSQL = sSQL & "       US_CODE "
            sSQL = sSQL & "  FROM POAMASTER "


            ' OleDb parameters are positional, so each AddWithValue must run in the same order as
            ' its "?" appears in the SQL text.
            If SearchCode.Length > 0 Then
                sSQL = sSQL & " where  "
                sSQL = sSQL & " (upper(PA_CODE) like ?) "
                ' SearchCode "ab" becomes the parameter "%AB%", matching any code that contains AB
                ' in any case.
                ocmd.Parameters.AddWithValue("?", "%" & SearchCode.ToUpper & "%")
            End If

            If SearchDesc.Length > 0 Then

                ' The description group is OR-ed with the code clause, so a row matching either
                ' one is returned.
                If SearchCode.Length <= 0 Then
                    sSQL = sSQL & " where  "
                Else
                    sSQL = sSQL & " OR "
                End If

                Dim sDescParts As New List(Of String)
                ' Every space-separated word must appear in the description (joined with AND). For
                ' example, "left knee" adds "%LEFT%" and "%KNEE%".
                For Each sWord As String In SearchDesc.ToUpper.Split(" "c)
                    sDescParts.Add("upper(PAC_DESC) like ?")
                    ocmd.Parameters.AddWithValue("?", "%" & sWord & "%")
                Next
                sSQL = sSQL & " (" & String.Join(" and ", sDescParts) & ") "

            Else
                ' With only a code given, the code's words are also matched against PAC_DESC. So
                ' "ab" returns rows whose code or description contains AB.
                If SearchCode.Length > 0 Then
                    sSQL = sSQL & " OR "
                    Dim sCodeParts As New List(Of String)
                    For Each sWord As String In SearchCode.ToUpper.Split(" "c)
                        sCodeParts.Add("upper(PAC_DESC) like ?")
                        ocmd.Parameters.AddWithValue("?", "%" & sWord & "%")
                    Next
                    sSQL = sSQL & " (" & String.Join(" and ", sCodeParts) & ") "

                End If
            End If

            ' Results are sorted by description whether or not a filter was applied; with no
            ' search terms, every row is returned.
            sSQL = sSQL & " order by PAC_DESC ASC "
            ocmd.CommandText = sSQL

            Using odrSec As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(odrSec)
            End Using

            ocon.Close()

            Return dt

        Catch oExcp As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & oExcp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExcp, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    Public Function GetPOAByPACODE(ByVal PACODE As String) As DataTable
        Dim oAppSetting As New AppSettings

        Dim ocon As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sSQL As String = ""

        Try
            sClinicalUser = oAppSetting.GetClinicalUser

            ocon.ConnectionString = oAppSetting.GetConnectionString
            ocon.Open()

            ocmd.Connection = ocon

            sSQL = sSQL & " SELECT PA_CODE, "
            sSQL = sSQL & "       PAC_DESC, "
            sSQL = sSQL & "       US_CODE "
            sSQL = sSQL & "  FROM POAMASTER "


            sSQL = sSQL & " where  "
            sSQL = sSQL & " PA_CODE = ? "
            ' A Nothing PACODE is sent as an empty string, so the query runs instead of failing on
            ' a null parameter.
            ocmd.Parameters.AddWithValue("?", If(PACODE, ""))

            ocmd.CommandText = sSQL

            Using odrSec As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(odrSec)
            End Using

            ocon.Close()

            Return dt

        Catch oExcp As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & oExcp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExcp, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

End Class
