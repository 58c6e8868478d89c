' Reads and replaces a patient's allergy rows in a PATIENTALLERGIES table, reached over OLE DB
' with positional "?" parameters. The table name is prefixed by a schema string from AppSettings.
' Save deletes every row for the patient, inserts one row per DTO, and may move the visit status
' to 'B', all inside one transaction. Retrieve and GetDrugAllergy return DataTables with aliased
' column names. Each method opens and disposes its own connection and refreshes the shared
' sClinicalUser field before it builds SQL. Failures are logged through SaveTextToFile; Save
' rethrows a wrapped exception, while the readers return Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Public Class AllergiesDAL
    ''' <summary>
    ''' Overwritten at the start of every method and concatenated directly before the table name, so
    ''' it must carry its own separator (for example a trailing dot) when it is not empty.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Replaces the patient's whole allergy set rather than merging into it. The delete uses the
    ''' PatientNo argument, but each insert uses the DTO's own PatientNo, so the two must agree.
    ''' Returns 1, which converts to True; on any failure it throws instead of returning False.
    ''' </summary>
    Public Function Save(ByVal PatientNo As String, ByVal _AllergyDtoList As List(Of AllergiesDto), Optional ByVal DoCode As String = "", Optional ByVal VisitNo As String = "") As Boolean
        Dim _app = New AppSettings

        Dim _cmd As OleDbCommand
        Dim _connection As New OleDbConnection
        Dim _Tx As OleDbTransaction
        _cmd = New OleDbCommand
        Dim db As ClassDbFunctions = New ClassDbFunctions
        Dim strsql As String = ""
        Dim _VsStatus As String
        Dim nRowCount As Integer
        Dim status As String
        Try
            sClinicalUser = _app.GetClinicalUser()
            _connection.ConnectionString = _app.GetConnectionString()
            _connection.Open()
            _cmd.Connection = _connection
            ' The delete, the inserts and the visit update share this transaction, so a failed
            ' insert rolls back the delete and the patient's previous rows survive.
            _Tx = _connection.BeginTransaction
            _cmd.Transaction = _Tx

            ' An empty list still runs this delete, which leaves the patient with no allergy rows
            ' at all.
            strsql = " Delete from " & sClinicalUser & "PATIENTALLERGIES "
            strsql &= "WHERE  PT_NO    = ?"
            _cmd.CommandText = strsql
            ' The same command object is reused for every statement, so the previous statement's
            ' parameters must be cleared before new ones are bound.
            _cmd.Parameters.Clear()
            _cmd.Parameters.AddWithValue("@PT_NO", If(PatientNo, ""))
            _cmd.ExecuteNonQuery()
            ' OLE DB binds parameters by position and ignores their names, so within each pass the
            ' AddWithValue calls must follow the exact order of the "?" marks appended to strsql.
            For Each obj In _AllergyDtoList
                Dim _AllergyDto As AllergiesDto = obj
                _cmd.Parameters.Clear()
                strsql = " INSERT INTO " & sClinicalUser & "PATIENTALLERGIES ( "
                strsql &= "   PT_NO, CM_CODE, IT_CODE,  MEDDESC, EDT_DATE,  "
                strsql &= "   US_CODE, GEN_DESC, ALLERGYTYPE, OTHERALLERGY,EMN_CODE,EMC_GEN_CODE,ptc_mhcode,PAC_Remarks,GE_CODE) VALUES ( "
                strsql = strsql & "? ,"
                _cmd.Parameters.AddWithValue("@PT_NO", If(_AllergyDto.PatientNo, ""))
                strsql = strsql & "?,"
                _cmd.Parameters.AddWithValue("@CM_CODE", If(_AllergyDto.GenericCode, ""))
                strsql = strsql & "?,"
                _cmd.Parameters.AddWithValue("@IT_CODE", If(_AllergyDto.ItemCode, ""))
                strsql = strsql & "?,"
                _cmd.Parameters.AddWithValue("@MEDDESC", If(_AllergyDto.MedicineItem, ""))
                ' EDT_DATE takes the database server's clock through sysdate, so it has no
                ' placeholder or parameter.
                strsql = strsql & "sysdate, "
                strsql = strsql & "?, "
                _cmd.Parameters.AddWithValue("@US_CODE", If(_AllergyDto.UserCode, ""))
                strsql = strsql & "?, "
                _cmd.Parameters.AddWithValue("@GEN_DESC", If(_AllergyDto.GenericName, ""))
                ' A Nothing AllergyType also compares equal to "" in VB, so it takes this branch
                ' too. Here the SQL gets a literal with no parameter added, which keeps the
                ' placeholder and parameter counts matched.
                If _AllergyDto.AllergyType = "" Then
                    strsql = strsql & " '', "
                Else
                    strsql = strsql & "?, "
                    _cmd.Parameters.AddWithValue("@ALLERGYTYPE", _AllergyDto.AllergyType)
                End If
                strsql = strsql & "?,"
                _cmd.Parameters.AddWithValue("@OTHERALLERGY", If(_AllergyDto.OtherAllergy, ""))
                strsql = strsql & "?,"
                _cmd.Parameters.AddWithValue("@EMN_CODE", If(_AllergyDto.ExtMedicineCode, ""))
                ' These two placeholders take EMC_GEN_CODE and ptc_mhcode, in that order.
                strsql = strsql & "?,?,"
                _cmd.Parameters.AddWithValue("@EMC_GEN_CODE", If(_AllergyDto.ExtMedGenericCode, ""))
                ' ptc_mhcode comes from the web session key "hoCode", not from the DTO. Save
                ' therefore needs HttpContext.Current, and every row in one call gets the same
                ' value.
                _cmd.Parameters.AddWithValue("@ptc_mhcode", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                ' The final two placeholders take remarks and GE_CODE, completing the fourteen
                ' listed columns, with EDT_DATE filled by sysdate.
                strsql &= " ?,?"
                _cmd.Parameters.AddWithValue("@PAC_Remarks", If(_AllergyDto.Remarks, ""))
                _cmd.Parameters.AddWithValue("@GE_CODE", If(_AllergyDto.GenericItemCode, ""))
                strsql = strsql & ")"
                _cmd.CommandText = strsql
                _cmd.ExecuteNonQuery()
            Next
            status = ""
            ' nvl turns a null status into 'P'. If no visit row matches, ExecuteScalar returns
            ' Nothing, the "P" test fails and no update runs.
            strsql = "Select nvl(vsc_status,'P') vsc_status from visitdetl  where vsc_slno=? and Do_Code=?"
            _cmd.CommandText = strsql
            _cmd.Parameters.Clear()
            _cmd.Parameters.AddWithValue("@vsc_slno", If(VisitNo, ""))
            _cmd.Parameters.AddWithValue("@Do_Code", If(DoCode, ""))
            status = _cmd.ExecuteScalar
            If status = "P" Then
                ' Only a visit that reads as pending moves to 'B'. The update's own condition also
                ' refuses to touch a row whose status is 'O'.
                _VsStatus = "update visitdetl set vsc_status='B' where vsc_slno=? and Do_Code=?  and nvl(vsc_status,'P')<>'O' "
                _cmd.CommandText = _VsStatus
                _cmd.Parameters.Clear()
                _cmd.Parameters.AddWithValue("@vsc_slno", If(VisitNo, ""))
                _cmd.Parameters.AddWithValue("@Do_Code", If(DoCode, ""))
                nRowCount = _cmd.ExecuteNonQuery
            End If

            ' Commit has to come before Close. Closing with the transaction still open would leave
            ' the work uncommitted.
            _Tx.Commit()
            _connection.Close()

            Return 1
        Catch ex As Exception
            ' _Tx is still Nothing if Open or BeginTransaction failed, so rollback is attempted
            ' only when a transaction actually exists.
            If _Tx IsNot Nothing Then _Tx.Rollback()

            _app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The database error text is checked for the constraint name so callers can tell a
            ' duplicate-row failure apart from other errors. Both paths keep the original
            ' exception as the inner exception.
            If ex.Message.Contains("UN_PATIENTALLERGIES") Then
                Throw New Exception("Unique Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Allergies.", ex)
            End If
        Finally

            ' Runs on both the success and failure paths, releasing the command and connection
            ' even after a rethrow.
            _cmd.Dispose()
            _connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' AllergyType picks the filter after trimming. "D" returns drug rows ordered by MedicineItem,
    ''' and "X" returns every non-drug row. "Z" returns all types, "" returns rows whose type is
    ''' null, and any other code is matched exactly through a second parameter. A Nothing
    ''' AllergyType fails on Trim and ends in the catch.
    ''' </summary>
    Public Function Retrieve(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal AllergyType As String = "D") As DataTable
        Dim _app = New AppSettings

        Dim _connection As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim strSql As String = ""

        Dim _table As New DataTable
        strSql = ""
        Try
            sClinicalUser = _app.GetClinicalUser()
            _connection.ConnectionString = _app.GetConnectionString()

            _connection.Open()
            _cmd.Connection = _connection

            ' The ordered query is wrapped so rownum is applied after sorting. With nRows = 10,
            ' the caller gets the first ten rows of the sorted list, not ten arbitrary rows.
            strSql = " Select A.* from ( "

            strSql &= " SELECT PT_NO PatientNo, "
            strSql &= "       CM_CODE GenericCode, "
            strSql &= "       GEN_DESC GenericName, "
            strSql &= "       IT_CODE ItemCode, "
            strSql &= "       MEDDESC MedicineItem, "
            strSql &= "       EDT_DATE EditDate, "
            strSql &= "       US_CODE UserCode, ALLERGYTYPE, "
            ' Unrecognised codes map to a single space. The "X" and other-code branches sort by
            ' this label text, not by the raw code.
            strSql &= "       DECODE(ALLERGYTYPE,'D','Drug Allergies','F','Food Allergies','S','Seasonal Allergies','P','Pet Allergies','E','Enviornmental Allergies','O','Other Allergies',' ') ALGYTYPE, "
            strSql &= "       NVL (OTHERALLERGY, '') OtherAllergy, "
            strSql &= "       EMN_CODE ExtMedCode,EMC_GEN_CODE ExGenCode,"
            ' When both codes are null, the concatenation is '1'||'0' = '10', which gives 'N'.
            ' When emn_code is null but emc_gen_code is 'G1', the result is '1G1', which gives
            ' 'Y'.
            strSql &= "       decode((nvl(emn_code,1)||nvl(emc_gen_code,0)),'10','N','Y') ExternalMedicine,"
            strSql &= "        nvl(PAC_REMARKS,'') remarks,GE_CODE GenItemCode "
            strSql = strSql & "  FROM " & sClinicalUser & "PATIENTALLERGIES "
            strSql = strSql & "where  PT_NO=? "
            ' PT_NO is bound before the branch so it stays first, matching the order of the
            ' placeholders when the last branch adds ALLERGYTYPE.
            _cmd.Parameters.AddWithValue("@PT_NO", If(PatientNo, ""))
            If AllergyType.Trim = "D" Then
                strSql &= " AND ALLERGYTYPE='D' "
                strSql &= " order by MedicineItem "
            ElseIf AllergyType.Trim = "X" Then
                strSql &= " AND ALLERGYTYPE <> 'D' "
                strSql &= " order by ALGYTYPE, OtherAllergy "
            ElseIf AllergyType.Trim = "Z" Then
                strSql &= " order by  OtherAllergy "
            ElseIf AllergyType.Trim = "" Then
                strSql &= " AND ALLERGYTYPE is null "
                strSql &= " order by  OtherAllergy "
            Else
                strSql = strSql & " AND ALLERGYTYPE=? "
                _cmd.Parameters.AddWithValue("@ALLERGYTYPE", AllergyType.Trim)
                strSql &= " order by ALGYTYPE, OtherAllergy "
            End If
            ' nRows is appended as a number literal, so a value of 0 or less returns an empty
            ' table.
            strSql = strSql & "  ) A where rownum<=" & nRows
            _cmd.CommandText = strSql
            Using reader As OleDbDataReader = _cmd.ExecuteReader()
                _table.Load(reader)
            End Using
            _connection.Close()
            Return _table
        Catch ex As Exception
            _app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns Nothing rather than an empty table, so callers must check for
            ' Nothing before reading rows.
            Return Nothing
        Finally
            _cmd.Dispose()
            _connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the patient's drug allergies joined to MedGenComb on CM_CODE, adding DrugDbCode and
    ''' the constant DrugType 'GGPI'. Because it is an inner join, allergies with no matching
    ''' MedGenComb row are left out, and multiple matches repeat the allergy row. Unlike Retrieve,
    ''' it applies no row limit.
    ''' </summary>
    Public Function GetDrugAllergy(ByVal PatientNo As String) As DataTable
        Dim _app = New AppSettings

        Dim _connection As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim strSql As String = ""

        Dim _table As New DataTable
        strSql = ""
        Try
            sClinicalUser = _app.GetClinicalUser()
            _connection.ConnectionString = _app.GetConnectionString()

            _connection.Open()
            _cmd.Connection = _connection

            strSql = " Select * from ( "

            strSql &= " SELECT PT_NO PatientNo, "
            strSql &= "       PATIENTALLERGIES.CM_CODE GenericCode, "
            strSql &= "       GEN_DESC GenericName, "
            strSql &= "       IT_CODE ItemCode, "
            strSql &= "       MEDDESC MedicineItem, "
            strSql &= "       EDT_DATE EditDate, "
            strSql &= "       PATIENTALLERGIES.US_CODE UserCode, ALLERGYTYPE, "
            strSql &= "       DECODE(ALLERGYTYPE,'D','Drug Allergies','F','Food Allergies','S','Seasonal Allergies','P','Pet Allergies','E','Enviornmental Allergies','O','Other Allergies',' ') ALGYTYPE, "
            strSql &= "       NVL (OTHERALLERGY, '') OtherAllergy, "
            strSql &= "       EMN_CODE ExtMedCode,EMC_GEN_CODE ExGenCode,"
            strSql &= "       decode((nvl(emn_code,1)||nvl(emc_gen_code,0)),'10','N','Y') ExternalMedicine,"
            strSql &= "        nvl(PAC_REMARKS,'') remarks,MedGenComb.CMC_DRUGDATABASEID DrugDbCode,'GGPI' DrugType "
            ' Only PATIENTALLERGIES gets the sClinicalUser prefix; MedGenComb is named as it
            ' stands.
            strSql = strSql & "  FROM " & sClinicalUser & "PATIENTALLERGIES,MedGenComb "
            strSql = strSql & "where  PT_NO=? "
            _cmd.Parameters.AddWithValue("@PT_NO", If(PatientNo, ""))
            strSql &= " AND PATIENTALLERGIES.CM_CODE=MedGenComb.cm_code "
            strSql &= " AND ALLERGYTYPE='D' "
            strSql &= " order by MedicineItem "

            strSql = strSql & "  ) "
            _cmd.CommandText = strSql
            Using reader As OleDbDataReader = _cmd.ExecuteReader()
                _table.Load(reader)
            End Using
            _connection.Close()
            Return _table
        Catch ex As Exception
            _app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Same failure convention as Retrieve: the error is logged and Nothing is returned
            ' instead of an exception.
            Return Nothing
        Finally
            _cmd.Dispose()
            _connection.Dispose()
        End Try

    End Function
End Class
