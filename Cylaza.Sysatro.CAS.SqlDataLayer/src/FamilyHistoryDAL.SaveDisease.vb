' Rewrites one patient's family disease rows inside one transaction, using a single OleDb command
' for every statement: a delete, a max-number query, then one insert per entry. Each entry gets
' its assigned number and the resolved patient number written back. A failure rolls back, is
' logged through AppSettings and returns False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class FamilyHistoryDAL
    ''' <summary>
    ''' Replaces the patient's family disease history (FAMILYDISEASEHISTORY, read by
    ''' LoadFamilyDiseaseHistory and LoadFamilyDiseaseHistoryDetl) with the list, in one
    ''' transaction: the patient's rows are removed, as DeleteDisease removes them, and one row per
    ''' entry is added, numbered from the next FDN_SLNO. The patient is the consultation's, or the
    ''' entries' own. False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveDisease(ByVal _fdhDtoList As List(Of FamilyDiseaseHistoryDto), ByVal _opConsultDto As OpConsultDto) As Boolean
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim oleDbTrans As OleDb.OleDbTransaction = Nothing
        Dim sSQL As String = ""
        Dim ptNo As String = ""
        Try
            ' sClinicalUser prefixes every table name below, so it must be read before any SQL
            ' text is built.
            sClinicalUser = appSettings.GetClinicalUser
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            oleDbTrans = oleDbConnection.BeginTransaction
            oleDbCommand.Transaction = oleDbTrans

            ' The consultation's patient number wins, and the first entry's PtNo is used only when
            ' that is empty. With neither, the delete and the inserts use an empty PT_NO.
            If _opConsultDto IsNot Nothing Then ptNo = If(_opConsultDto.PatientNo, "")
            If ptNo = "" AndAlso _fdhDtoList.Count > 0 Then ptNo = If(_fdhDtoList(0).PtNo, "")

            sSQL = "Delete from " & sClinicalUser & "FAMILYDISEASEHISTORY where PT_NO= ?"
            ' OleDb binds parameters by position, not by the "?" name, so the order of
            ' AddWithValue calls must match the placeholders.
            oleDbCommand.Parameters.AddWithValue("?", ptNo)
            oleDbCommand.CommandText = sSQL
            oleDbCommand.ExecuteNonQuery()

            ' Clearing drops the delete's parameter from the shared command.
            oleDbCommand.Parameters.Clear()
            ' The max covers the whole table, not one patient, and nvl turns an empty table into
            ' 0. With max 41 and three entries, the new rows get 42, 43 and 44.
            oleDbCommand.CommandText = "Select nvl(max(FDN_SLNO),0) from " & sClinicalUser & "FAMILYDISEASEHISTORY"
            Dim nSlno As Long = CLng(oleDbCommand.ExecuteScalar())

            For Each _fdhDto As FamilyDiseaseHistoryDto In _fdhDtoList
                nSlno += 1
                ' The caller's objects keep these values even if the transaction later rolls back.
                _fdhDto.FDHistorySlNo = nSlno
                _fdhDto.PtNo = ptNo
                sSQL = " INSERT INTO " & sClinicalUser & "FAMILYDISEASEHISTORY (FDN_SLNO, PT_NO, EDN_SLNO, RE_CODE, FDN_DIAGNOSISAGE, FDN_DEATHAGE, FDC_REMARKS, ED_DATE, US_CODE) "
                sSQL = sSQL & "VALUES (?, ?, ?, ?, ?, ?, ?, SYSDATE, ?)"
                ' The eight parameters follow column order, and ED_DATE takes SYSDATE, so it needs
                ' none.
                oleDbCommand.Parameters.Clear()
                oleDbCommand.Parameters.AddWithValue("?", nSlno)
                oleDbCommand.Parameters.AddWithValue("?", ptNo)
                oleDbCommand.Parameters.AddWithValue("?", _fdhDto.DiseaseSlNo)
                oleDbCommand.Parameters.AddWithValue("?", If(_fdhDto.RelationCode, ""))
                oleDbCommand.Parameters.AddWithValue("?", _fdhDto.DiagnosisAge)
                oleDbCommand.Parameters.AddWithValue("?", _fdhDto.DeathAge)
                oleDbCommand.Parameters.AddWithValue("?", If(_fdhDto.Remarks, ""))
                ' Without a consultation, the user code comes from the web session, so this path
                ' needs a current HttpContext.
                oleDbCommand.Parameters.AddWithValue("?", If(_opConsultDto IsNot Nothing, If(_opConsultDto.UserCode, ""), If(HttpContext.Current.Session("UserCode"), "")))
                oleDbCommand.CommandText = sSQL
                oleDbCommand.ExecuteNonQuery()
            Next

            oleDbTrans.Commit()
            oleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' oleDbTrans is still Nothing when the failure comes before BeginTransaction, as when
            ' Open fails, so no rollback is attempted then.
            If oleDbTrans IsNot Nothing Then
                If oleDbTrans IsNot Nothing Then oleDbTrans.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' This runs on both paths, and on success the connection was already closed.
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function
End Class
