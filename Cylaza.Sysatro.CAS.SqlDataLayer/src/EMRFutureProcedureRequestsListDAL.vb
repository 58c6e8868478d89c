' Loads future procedure requests, joined with patient name, salutation and procedure description,
' into a DataTable for the doctor and hospital code held in the web session. The single method
' opens an OleDb connection from AppSettings, builds the SQL text and binds two positional
' parameters. Failures are logged through AppSettings and the method returns Nothing.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Reflection.MethodBase

Public Class EMRFutureProcedureRequestsListDAL
    ''' <summary>
    ''' Reloaded from AppSettings on every call and used as a prefix on the FUTUREINVGSTREQ table
    ''' name.
    ''' </summary>
    Dim sClinicalUser As String
    Public Sub New()
        sClinicalUser = ""
    End Sub

    Public Function GetFutureProceduresList(Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim AppSettings As New AppSettings
        Dim Dt As New DataTable
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim strSQL As String = ""

        Try
            Con.ConnectionString = AppSettings.GetConnectionString
            Con.Open()
            sClinicalUser = AppSettings.GetClinicalUser

            Cmd.Connection = Con

            strSQL = " SELECT A.PT_NO,initcap(replace(salutation.sac_alias,'.','') || '. ' || B.PTC_PtName) PTC_PTNAME,  "
            strSQL = strSQL & " A.DO_CODE,A.REQUESTED_DATE,A.FUTURE_DATE,A.FIC_PRIORITY,A.VSD_DATE, "
            strSQL = strSQL & " NVL(A.PD_CODE,'') PD_CODE,C.PDC_DESC Prodesc  "
            strSQL = strSQL & " from  " & sClinicalUser & "FUTUREINVGSTREQ A,PATIENT B,salutation,VW_PRODESCRIPTION C  "
            strSQL = strSQL & "  WHERE A.PT_NO = B.PT_NO AND A.PD_CODE = C.PD_CODE(+)  "
            strSQL = strSQL & "  AND B.sa_code = salutation.sa_code  "
            ' An omitted Date defaults to DateTime.MinValue, so the range filter is added only
            ' when both dates are given. It covers whole days, from midnight of FromDate to
            ' 23:59:59 of ToDate.
            If FromDate > System.DateTime.MinValue And ToDate > System.DateTime.MinValue Then
                strSQL = strSQL & " AND A.FUTURE_DATE BETWEEN "
                strSQL = strSQL & " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                strSQL = strSQL & " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' OleDb binds "?" markers by position, so the hoCode value must be added before the
            ' DoCode value. The (+) keeps requests that have no matching description row.
            strSQL = strSQL & "   and C.MH_CODE(+)=?" & "  and A.DO_CODE =?  "
            ' A missing session value is sent as an empty string.
            Cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            Cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("DoCode")), ""))
            strSQL = strSQL & "   order by A.FUTURE_DATE desc,B.PTC_PTNAME   "
            Cmd.CommandText = strSQL
            Using rdr As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(rdr)
            End Using
            Con.Close()
            Return Dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, which signals a failure.
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

End Class
