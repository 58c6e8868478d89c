' Builds and runs one query that lists doctors with their speciality, department, editing user and
' salutation, returned as a DataTable ordered by name. It first reads a flag from HOSPITAL. When
' that flag is Y, the query also joins DOCTOR_MULTI and keeps only doctors active for the
' session's hospital code. The caller's filter text is then appended, and any failure is logged
' and rethrown wrapped.
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Public Class CADoctorDAL

    ''' <summary>
    ''' Get doctor names. Filter conditions are optional
    ''' </summary>
    ''' <param name="sFilterConditions">Filter conditions</param>
    ''' <returns>Doctor names</returns>
    Public Function GetDoctors(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _AppSetting As AppSettings = New AppSettings
        Dim sSql As String = ""
        Dim dt As DataTable = New DataTable
        Dim sSQL1 As String = ""
        Dim str As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString()
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection

            sSql = "SELECT A.DO_CODE DoCode, DOC_NAME DocName, DOC_ALIAS DocShortName, B.SPC_ALIAS SP_ShortName, A.SP_CODE SpCode, B.SPC_DESC DocSpeciality,nvl(E.SAC_ALIAS,'Dr') SalutAlias, "
            sSql += " DOC_QUAL DocQualification, DOC_CADD1 DocAddress1, DOC_CADD2 DocAddress2, DOC_CADD3 DocAddress3, DOC_CADD4 DocAddress4, "
            sSql += " DOC_PHONE DocPhone, DOC_MOBILE DocMobile, DOC_REGNO DocRegNo, DOD_REGDT DocRegDate, (CASE A.DOC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active,"
            sSql += " DOD_EDDATE EditDate, A.US_CODE UserCode, C.USC_NAME UserName, C.USC_ALIAS UserShortName,B.DP_CODE DepartmentCode,d.DPC_DESC,d.dpc_HeadDisSummprint,NVL(A.DON_WEBTIMEAPPCOUNT,0) DON_WEBTIMEAPPCOUNT,nvl(DOC_NOTINAPPOIMENT,'N') DOC_NOTINAPPOIMENT "
            sSql += " FROM DOCTOR A,SPECIALITY B, USERS C,department d,salutation E"

            str = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            _OleDbCommand.CommandText = str
            ' ExecuteScalar reads the first column of the first HOSPITAL row. Convert.ToString
            ' turns a missing or NULL value into an empty string, so any value other than Y takes
            ' the single-hospital path.
            Dim scalar As Object = Convert.ToString(_OleDbCommand.ExecuteScalar())
            If scalar = "Y" Then
                sSql = sSql & ",DOCTOR_MULTI"
            End If

            ' Only departments of type C are included; a NULL type counts as N and is left out.
            sSql += " WHERE A.SP_CODE= B.SP_CODE And A.US_CODE= C.US_CODE and nvl(d.DPC_DPTYPE,'N')='C' "
            sSql += " AND b.DP_CODE=d.DP_CODE "
            If scalar = "Y" Then
                ' The MH_CODE parameter is added only in this branch, where the only placeholder
                ' appears, so the parameter list matches whichever path is taken. A NULL
                ' DOCTOR_MULTI status counts as active.
                sSql = sSql & " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=? AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCOde") & "")
            End If

            'Addd filer conditions if it is there.
            If (sFilterConditions.Length > 0) Then
                ' The filter text is inserted verbatim after And, so it must be a complete
                ' condition written against the aliases A to E or DOCTOR_MULTI.
                sSql = sSql & " And " & sFilterConditions
            End If
            ' Oracle's (+) makes salutation an outer join, so doctors without a salutation code
            ' are still listed and SalutAlias falls back to Dr.
            sSql += " and A.SA_CODE=E.SA_CODE(+)"
            sSql += " order by DOC_NAME"
            _OleDbCommand.CommandText = sSql

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(_OleDbDataReader)
            End Using

            _OleDbConnection.Close()
            Return dt

        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

End Class
