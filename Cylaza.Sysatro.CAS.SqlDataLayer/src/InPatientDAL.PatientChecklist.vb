' Reads a patient's checklist entries over OLE DB by joining ipchecklistmst with checklistmaster
' on ck_code, and returns them as DataTables. Each function opens its own connection from
' AppSettings and builds SQL with positional "?" parameters. It loads the reader into a new
' DataTable and, in Finally, disposes the command and connection. The functions share no state and
' can be called in any order.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InPatientDAL


#Region "Get CheckList Date"
    ''' <summary>
    ''' Always filters on check code and patient number, and adds IP number and checklist type only
    ''' when they are non-empty. OLE DB binds "?" by position, so each AddWithValue must match the
    ''' order of its placeholder; for example, IpNo="" and PatType="X" binds CkCode, PatType,
    ''' PatientNo.
    ''' </summary>
    Public Function GetCheckListDate(PatientNo As String, IpNo As String, CkCode As String, Optional ByVal PatType As String = "") As DataTable
        Dim _appSetting As New AppSettings
        Dim dtCheckListDate As DataTable
        Dim cmdGetCheckListDate As OleDbCommand = New OleDb.OleDbCommand
        Dim conGetCheckListDate As New OleDbConnection
        Dim strSQL As String = ""
        dtCheckListDate = New DataTable

        Try
            conGetCheckListDate.ConnectionString = _appSetting.GetConnectionString
            conGetCheckListDate.Open()
            cmdGetCheckListDate.Connection = conGetCheckListDate
            ' nvl reports a null CKC_SINGLEENTRY as 'N', so callers see only a filled value.
            strSQL = " select ICN_SLNO, ICD_ENTDATE,CKC_TYPE, nvl(CKC_SINGLEENTRY,'N') CKC_SINGLEENTRY,IP_NO, VSC_SLNO from ipchecklistmst,checklistmaster where ipchecklistmst.ck_code=? "
            ' If(CkCode, "") sends an empty string instead of Nothing, so the parameter always has
            ' a value.
            cmdGetCheckListDate.Parameters.AddWithValue("?", If(CkCode, ""))
            strSQL += " and ipchecklistmst.ck_code=checklistmaster.ck_code "
            ' In VB a Nothing string equals "", so a Nothing IpNo also skips this filter.
            If IpNo <> "" Then
                strSQL += " and ip_no=? "
                cmdGetCheckListDate.Parameters.AddWithValue("?", IpNo)
            End If
            If PatType <> "" Then
                strSQL += " and CKC_TYPE=? "
                cmdGetCheckListDate.Parameters.AddWithValue("?", PatType)
            End If
            ' pt_no is appended last, so its parameter must be added after any optional ones.
            strSQL += " and pt_no=?"
            cmdGetCheckListDate.Parameters.AddWithValue("?", If(PatientNo, ""))
            cmdGetCheckListDate.CommandText = strSQL
            Using dr As OleDbDataReader = cmdGetCheckListDate.ExecuteReader
                dtCheckListDate.Load(dr)
            End Using
            Return dtCheckListDate
        Catch eX As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & eX.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, eX, "", "")
            ' On any failure the caller gets Nothing, not an empty table, and must check for it.
            Return Nothing
        Finally
            ' Finally also runs after the Return statements, so the connection is released on
            ' success and on failure.
            cmdGetCheckListDate.Dispose()
            conGetCheckListDate.Dispose()
        End Try
    End Function
#End Region

#Region "Get CheckList Desc"
    ''' <summary>
    ''' Uses the same pattern as GetCheckListDate but with two fixed parameters, check code then
    ''' patient number. It adds the checklist name, CKL_NAME, to each entry's serial number and
    ''' entry date.
    ''' </summary>
    Public Function GetCheckListDesc(PatientNo As String, CkCode As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim dtCheckListDesc As DataTable
        Dim cmdGetCheckListDesc As OleDbCommand = New OleDb.OleDbCommand
        Dim conGetCheckListDesc As New OleDbConnection
        Dim strSQL As String = ""
        dtCheckListDesc = New DataTable

        Try
            conGetCheckListDesc.ConnectionString = _appSetting.GetConnectionString
            conGetCheckListDesc.Open()
            cmdGetCheckListDesc.Connection = conGetCheckListDesc
            strSQL = " select CKL_NAME,ICN_SLNO, ICD_ENTDATE from ipchecklistmst,CHECKLISTMASTER where CHECKLISTMASTER.ck_code = IPCHECKLISTMST.ck_code and ipchecklistmst.ck_code=? "
            cmdGetCheckListDesc.Parameters.AddWithValue("?", If(CkCode, ""))
            strSQL += " and pt_no=?"
            cmdGetCheckListDesc.Parameters.AddWithValue("?", If(PatientNo, ""))
            cmdGetCheckListDesc.CommandText = strSQL
            Using dr As OleDbDataReader = cmdGetCheckListDesc.ExecuteReader
                dtCheckListDesc.Load(dr)
            End Using
            Return dtCheckListDesc
        Catch eX As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & eX.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, eX, "", "")
            Return Nothing
        Finally
            cmdGetCheckListDesc.Dispose()
            conGetCheckListDesc.Dispose()
        End Try
    End Function
#End Region

End Class
