' Writes a new outpatient consultation row under a key one above the current maximum. It comes in
' two variants that differ only in data provider: OLE DB with positional placeholders, and
' OracleClient with named parameters. Each locks the table, reads the next key, stores it on the
' DTO and inserts the row, all in one transaction. A transaction passed in by the caller stays the
' caller's; otherwise the method begins, commits and disposes its own. Both read the user and
' hospital codes from the current web session, so they need an HttpContext with session state.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient


Partial Public Class OpConsultDAL

    ''' <summary>
    ''' Inserts a new OPPATIENTCONSULT row for the visit, patient and doctor of the DTO, under the
    ''' next OPN_KEY (max + 1), and returns the DTO with that key set. The row is written for the
    ''' current hospital and user, so GetOpConsultation finds it. With no connection or transaction
    ''' given, it opens its own, commits and closes; otherwise the caller commits or rolls back.
    ''' A failure is logged and thrown.
    ''' </summary>
    Public Function Save(ByVal _opConsultDto As OpConsultDto, Optional ByVal _sqlCon As OleDbConnection = Nothing, Optional ByVal _oleDbTrans As OleDbTransaction = Nothing, Optional ByVal _datafrom As String = "") As OpConsultDto
        Dim settings As New AppSettings
        Dim sqlCommand As New OleDbCommand
        Dim CloseConnection As Boolean = False
        Dim sSql As String = ""
        Try
            ' IsValid runs before any connection is opened. If it throws, the Catch sees
            ' CloseConnection still False and has nothing to roll back or dispose.
            IsValid(_opConsultDto)
            ' sClinicalUser is placed directly before every table name in the SQL below, so its
            ' value decides which table is locked, read and written.
            sClinicalUser = settings.GetClinicalUser()
            If IsNothing(_sqlCon) Then
                _sqlCon = New OleDbConnection()
                _sqlCon.ConnectionString = settings.GetConnectionString()
                _sqlCon.Open()
            End If
            sqlCommand.Connection = _sqlCon
            ' Ownership turns on the transaction argument alone. If none is passed,
            ' CloseConnection becomes True and the method commits, closes and disposes the
            ' connection, even when the caller supplied that connection.
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction()
                CloseConnection = True
            End If
            sqlCommand.Transaction = _oleDbTrans

            ' The exclusive lock lasts until the transaction commits or rolls back. A concurrent
            ' save therefore waits here and cannot read the same maximum key. Under a caller's
            ' transaction, the lock stays held until the caller ends it.
            sqlCommand.CommandText = "lock table " & sClinicalUser & "oppatientconsult in exclusive mode"
            sqlCommand.ExecuteNonQuery()
            ' NVL turns the NULL maximum of an empty table into 0, so the first key is 1. With a
            ' current maximum of 41, the next key is 42.
            sSql = "select nvl(max(OPN_KEY),0)+1 from " & sClinicalUser & "oppatientconsult"
            sqlCommand.CommandText = sSql
            ' CLng converts the numeric scalar to Long, and the key is set on the same DTO that
            ' the method returns.
            _opConsultDto.OpnKey = CLng(sqlCommand.ExecuteScalar())

            With _opConsultDto
                sSql = " Insert into " & sClinicalUser & "oppatientconsult(OPN_KEY,VSC_SLNO,PT_NO,DO_CODE,VSD_DATE,US_CODE,ENT_DATE,"
                sSql = sSql & "FLGFOLLOWUP,FLGCOMPLAINTS,FLGPRESENT,FLGPAST,FLGFAMILY,FLGGENERAL,FLGLOCAL,FLGOTHERREPORTS,FLGPROCEDURE,"
                sSql = sSql & "ALLERGIES,OTHERADV,OPC_DIAGN,SPECIAL_COMMENTS,DATAFROM,OPC_MHCODE) "
                ' Only twelve values are bound, because the nine flags are the literal 'Y' and
                ' ENT_DATE is the database's sysdate. The AddWithValue calls below must therefore
                ' follow the remaining columns exactly in order.
                sSql = sSql & "values (?,?,?,?,to_date(?,'dd/MM/yyyy hh24:mi:ss'),?,sysdate,"
                sSql = sSql & "'Y','Y','Y','Y','Y','Y','Y','Y','Y',"
                sSql = sSql & "?,?,?,?,?,?)"
                sqlCommand.Parameters.AddWithValue("?", .OpnKey)
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.VisitSlNo))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.PatientNo))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.DoctorCode))
                ' HH gives the 24-hour clock to match hh24 in the mask, so 2:05 PM becomes
                ' "14:05:00". InvariantCulture keeps "/" and ":" as the separators whatever the
                ' server culture.
                sqlCommand.Parameters.AddWithValue("?", .VisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(HttpContext.Current.Session("UserCode")))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.FoodEnvironOtherAllergies))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.OtherPrescriptionAdvices))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.OtherDiagnosis))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(.SpecialComments))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(_datafrom))
                sqlCommand.Parameters.AddWithValue("?", ToDbValue(HttpContext.Current.Session("HoCode")))
            End With
            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()

            ' Only an owned transaction is committed here. A caller-owned one stays open, holding
            ' the new row and the table lock, until the caller ends it.
            If CloseConnection Then
                _oleDbTrans.Commit()
                _sqlCon.Close()
            End If
            Return _opConsultDto
        Catch ex As Exception
            ' A caller-owned transaction is not rolled back here, and the rethrown exception
            ' leaves that decision to the caller.
            If CloseConnection Then
                If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            End If
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception, so the caller can still reach
            ' the cause that was logged above.
            Throw New Exception("Failed to Save OpConsultation.", ex)
        Finally
            sqlCommand.Dispose()
            ' The connection is disposed only when the method owns the transaction, matching the
            ' commit branch.
            If CloseConnection Then
                _sqlCon.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Save on an OracleClient connection and transaction: the same OPPATIENTCONSULT row under the
    ''' next OPN_KEY, returned in the DTO. With no connection or transaction given, it opens its
    ''' own, commits and closes; otherwise the caller commits or rolls back.
    ''' </summary>
    Public Function SaveByOracleConnection(ByVal _opConsultDto As OpConsultDto, Optional ByVal _sqlCon As OracleConnection = Nothing, Optional ByVal _oraTrans As OracleTransaction = Nothing, Optional ByVal _datafrom As String = "") As OpConsultDto
        Dim settings As New AppSettings
        Dim sqlCommand As New OracleCommand
        Dim CloseConnection As Boolean = False
        Dim sSql As String = ""
        Try
            IsValid(_opConsultDto)
            sClinicalUser = settings.GetClinicalUser()
            If IsNothing(_sqlCon) Then
                _sqlCon = New OracleConnection()
                _sqlCon.ConnectionString = settings.GetConnectionStringForFunc()
                _sqlCon.Open()
            End If
            sqlCommand.Connection = _sqlCon
            If IsNothing(_oraTrans) Then
                _oraTrans = _sqlCon.BeginTransaction()
                CloseConnection = True
            End If
            sqlCommand.Transaction = _oraTrans

            sqlCommand.CommandText = "lock table " & sClinicalUser & "oppatientconsult in exclusive mode"
            sqlCommand.ExecuteNonQuery()
            sSql = "select nvl(max(OPN_KEY),0)+1 from " & sClinicalUser & "oppatientconsult"
            sqlCommand.CommandText = sSql
            _opConsultDto.OpnKey = CLng(sqlCommand.ExecuteScalar())

            With _opConsultDto
                sSql = " Insert into " & sClinicalUser & "oppatientconsult(OPN_KEY,VSC_SLNO,PT_NO,DO_CODE,VSD_DATE,US_CODE,ENT_DATE,"
                sSql = sSql & "FLGFOLLOWUP,FLGCOMPLAINTS,FLGPRESENT,FLGPAST,FLGFAMILY,FLGGENERAL,FLGLOCAL,FLGOTHERREPORTS,FLGPROCEDURE,"
                sSql = sSql & "ALLERGIES,OTHERADV,OPC_DIAGN,SPECIAL_COMMENTS,DATAFROM,OPC_MHCODE) "
                ' OracleClient binds these ":" placeholders by name, so each AddWithValue name
                ' below must match one of them; their order does not matter as it does in Save.
                sSql = sSql & "values (:OpnKey,:VscSlno,:PtNo,:DoCode,to_date(:VsdDate,'dd/MM/yyyy hh24:mi:ss'),:UsCode,sysdate,"
                sSql = sSql & "'Y','Y','Y','Y','Y','Y','Y','Y','Y',"
                sSql = sSql & ":Allergies,:OtherAdv,:OpcDiagn,:SpecialComments,:DataFrom,:MhCode)"
                sqlCommand.Parameters.AddWithValue("OpnKey", .OpnKey)
                sqlCommand.Parameters.AddWithValue("VscSlno", ToDbValue(.VisitSlNo))
                sqlCommand.Parameters.AddWithValue("PtNo", ToDbValue(.PatientNo))
                sqlCommand.Parameters.AddWithValue("DoCode", ToDbValue(.DoctorCode))
                sqlCommand.Parameters.AddWithValue("VsdDate", .VisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                sqlCommand.Parameters.AddWithValue("UsCode", ToDbValue(HttpContext.Current.Session("UserCode")))
                sqlCommand.Parameters.AddWithValue("Allergies", ToDbValue(.FoodEnvironOtherAllergies))
                sqlCommand.Parameters.AddWithValue("OtherAdv", ToDbValue(.OtherPrescriptionAdvices))
                sqlCommand.Parameters.AddWithValue("OpcDiagn", ToDbValue(.OtherDiagnosis))
                sqlCommand.Parameters.AddWithValue("SpecialComments", ToDbValue(.SpecialComments))
                sqlCommand.Parameters.AddWithValue("DataFrom", ToDbValue(_datafrom))
                sqlCommand.Parameters.AddWithValue("MhCode", ToDbValue(HttpContext.Current.Session("HoCode")))
            End With
            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()

            If CloseConnection Then
                _oraTrans.Commit()
                _sqlCon.Close()
            End If
            Return _opConsultDto
        Catch ex As Exception
            If CloseConnection Then
                If _oraTrans IsNot Nothing Then _oraTrans.Rollback()
            End If
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save OpConsultation.", ex)
        Finally
            sqlCommand.Dispose()
            If CloseConnection Then
                _sqlCon.Dispose()
            End If
        End Try
    End Function

End Class
