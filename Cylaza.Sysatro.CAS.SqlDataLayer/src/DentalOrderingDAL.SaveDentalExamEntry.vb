' Saves one periodontics exam row for a patient visit, together with its outpatient consultation
' when none exists yet, in a single database transaction. SaveDentalExamEntry first reads the
' consultation and the visit, then opens a connection and a transaction that the consultation
' save, the table lock and the exam write all share. A zero GISlno on the exam selects an insert
' with a freshly computed serial, and any other value selects an update of that row.
' ToDbParameterValue converts every field value so that missing or empty input is stored as a
' database null. Any failure is logged and rolled back, and the caller receives False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DentalOrderingDAL

    ''' <summary>
    ''' Returns True only after the commit succeeds. Every exception is caught, logged and turned
    ''' into False, so callers see no exceptions from the steps inside the Try block.
    ''' </summary>
    Function SaveDentalExamEntry(ByVal _ExmDto As DentalExmEntryDto, ByVal _OpConsultDto As OpConsultDto) As Boolean
        Dim oraCommand As New OleDbCommand
        Dim Tranaction As OleDb.OleDbTransaction = Nothing
        Dim _AppSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oClDbFunctions As New ClassDbFunctions
        Dim SettingsDal As New SettingsDAL
        Dim _OpConsultDal As New OpConsultDAL
        Dim _TmpConsultDto As New OpConsultDto
        Dim _VisitDAL As New VisitDAL
        Dim _VisitDto As New VisitDto
        Try
            ' Both lookups run before the connection below is opened, so they are not part of the
            ' transaction.
            _TmpConsultDto = _OpConsultDal.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            _VisitDto = _VisitDAL.GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")
            ' An empty VisitSlNo is treated as visit not found. Throwing here happens before
            ' BeginTransaction, so Tranaction is still Nothing and the catch block skips the
            ' rollback.
            If _VisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If
            oConnection.ConnectionString = _AppSettings.GetConnectionString()
            oConnection.Open()
            Dim strSql As String
            oraCommand.Connection = oConnection
            ' OleDb rejects a command that runs on a connection with a pending transaction unless
            ' the command carries that transaction, so it is attached before anything executes.
            Tranaction = oConnection.BeginTransaction
            oraCommand.Transaction = Tranaction
            ' The returned value is prefixed directly to the table name in every statement below.
            sClinicalUser = _AppSettings.GetClinicalUser()
            ' OpnKey 0 means no stored consultation. The new one is saved on this connection and
            ' transaction, so it is rolled back along with the exam if a later step fails.
            ' Otherwise the stored consultation replaces the argument, and the keys, patient, date
            ' and user code written below come from the database row.
            If _TmpConsultDto.OpnKey = 0 Then
                _OpConsultDto = _OpConsultDal.Save(_OpConsultDto, oConnection, Tranaction, "")
            Else
                _OpConsultDto = _TmpConsultDto
            End If
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If
            ' Zero selects an insert; any other value is taken as the GI_SLNO of an existing row
            ' to update.
            If _ExmDto.GISlno = 0 Then
                ' The table lock is held until commit or rollback, so only one new exam at a time
                ' reads the highest serial and inserts the next one.
                oraCommand.CommandText = "LOCK TABLE " & sClinicalUser & "periodonticsconsult IN EXCLUSIVE MODE"
                oraCommand.ExecuteNonQuery()
                ' NVL makes an empty table start at 1; with a current maximum of 41 the new serial
                ' is 42.
                strSql = " SELECT nvl(max(GI_SLNO),0)+1 SLNO"
                strSql = strSql & " FROM  " & sClinicalUser & " periodonticsconsult   "
                oraCommand.CommandText = strSql
                ' ExecuteScalar returns an Object, which is implicitly converted to Long here.
                Dim PE_SLNO As Long = oraCommand.ExecuteScalar()
                ' OleDb placeholders are positional and the "?" names are ignored. There are 32
                ' columns: ENT_DATE and EDIT_DATE take SYSDATE, and the other 30 take the 30
                ' parameters added below, in the same order.
                strSql = "INSERT "
                strSql = strSql & "INTO " & sClinicalUser & "periodonticsconsult "
                strSql += "  ( "
                strSql += "    GI_SLNO , "
                strSql += "    OPN_KEY, "
                strSql += "    PT_NO, "
                strSql += "    VSC_SLNO, "
                strSql += "    DO_CODE, "
                strSql += "    VSD_DATE, "
                strSql += "    US_CODE, "
                strSql += "    ENT_DATE, "
                strSql += "    EDIT_DATE, "
                strSql += "    LYM_SYMM , "
                strSql += "    LYM_SWEL, "
                strSql += "    LYM_PAIN , "
                strSql += "    LYM_OTH , "
                strSql += "    IO_LIPS , "
                strSql += "    IO_CHEEKS, "
                strSql += "    IO_TONQUE, "
                strSql += "    IO_PHARYNX, "
                strSql += "    IO_FOM , "
                strSql += "    IO_OTHERS , "
                strSql += "    GST_ENTRY , "
                strSql += "    PS_COLOR , "
                strSql += "    PS_MARGINS , "
                strSql += "    PS_PAPILLAE , "
                strSql += "    PS_CONSISTANCY , "
                strSql += "    PS_ARCHI, "
                strSql += "    P_BLEEDING , "
                strSql += "    P_SUPRESSION , "
                strSql += "    P_POCKETING,POC_MHCODE, PCC_PREVEXAMINREMARKS, RH_CODE, PCC_EXAMMINATION "
                strSql += "  ) "
                strSql += "  VALUES "
                strSql += "  ( "
                ' VSD_DATE is sent as text and parsed by TO_DATE. Formatting it with the invariant
                ' culture keeps the text in dd/MM/yyyy whatever the server culture.
                strSql += " ?,?,?,?,?, TO_DATE(?,'dd/MM/yyyy'),?,SYSDATE,SYSDATE,"
                strSql += "    ? , "
                strSql += "    ?, "
                strSql += "    ? , "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, "
                strSql += "    ?, ?,?,?,?"
                strSql += "  )"
                ' The computed serial becomes GI_SLNO. It is neither returned nor written back to
                ' _ExmDto.
                oraCommand.Parameters.AddWithValue("?", PE_SLNO)
                ' OpnKey is sent as text, so 0 becomes "0" rather than a null.
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(CStr(_OpConsultDto.OpnKey)))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_OpConsultDto.PatientNo))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_OpConsultDto.VisitSlNo))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_OpConsultDto.DoctorCode))
                oraCommand.Parameters.AddWithValue("?", _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_OpConsultDto.UserCode))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_SYMM))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_SWEL))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_PAIN))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_OTH))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_LIPS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_CHEEKS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_TONQUE))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_PHARYNX))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_FOM))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_OTHERS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.GST_ENTRY))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_COLOR))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_MARGINS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_PAPILLAE))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_CONSISTANCY))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_ARCHI))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.P_BLEEDING))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.P_SUPRESSION))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.P_POCKETING))
                ' POC_MHCODE is read from the current web session, not from the DTO, so this path
                ' needs an active HTTP request with a session.
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HoCode")))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PCC_PREVEXAMINREMARKS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.RH_CODE))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PCC_EXAMMINATION))
            Else
                ' The update rewrites EDIT_DATE and the 22 exam fields only. Keys, patient, visit,
                ' ENT_DATE and POC_MHCODE keep their stored values. No lock is taken because no
                ' serial is computed.
                strSql = "UPDATE " & sClinicalUser & " periodonticsconsult "
                strSql = strSql & "SET "
                strSql += "    EDIT_DATE=SYSDATE , "
                strSql += "    LYM_SYMM        =? , "
                strSql += "    LYM_SWEL        =? , "
                strSql += "    LYM_PAIN        =? , "
                strSql += "    LYM_OTH         =? , "
                strSql += "    IO_LIPS         =? , "
                strSql += "    IO_CHEEKS       =? , "
                strSql += "    IO_TONQUE       =? , "
                strSql += "    IO_PHARYNX      =? , "
                strSql += "    IO_FOM          =? , "
                strSql += "    IO_OTHERS       =? , "
                strSql += "    GST_ENTRY       =? , "
                strSql += "    PS_COLOR        =? , "
                strSql += "    PS_MARGINS      =? , "
                strSql += "    PS_PAPILLAE     =? , "
                strSql += "    PS_CONSISTANCY  =? , "
                strSql += "    PS_ARCHI        =? , "
                strSql += "    P_BLEEDING      =? , "
                strSql += "    P_SUPRESSION    =? , "
                strSql += "    P_POCKETING     =?, "
                strSql += "    PCC_PREVEXAMINREMARKS     =?, "
                strSql += "    RH_CODE     =?, "
                strSql += "    PCC_EXAMMINATION =? "
                strSql += " WHERE GI_SLNO=?"
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_SYMM))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_SWEL))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_PAIN))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.LYM_OTH))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_LIPS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_CHEEKS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_TONQUE))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_PHARYNX))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_FOM))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.IO_OTHERS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.GST_ENTRY))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_COLOR))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_MARGINS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_PAPILLAE))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_CONSISTANCY))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PS_ARCHI))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.P_BLEEDING))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.P_SUPRESSION))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.P_POCKETING))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PCC_PREVEXAMINREMARKS))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.RH_CODE))
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(_ExmDto.PCC_EXAMMINATION))
                ' The serial goes last because it fills the WHERE placeholder, after the 22 SET
                ' placeholders.
                oraCommand.Parameters.AddWithValue("?", ToDbParameterValue(CStr(_ExmDto.GISlno)))
            End If

            ' In the insert branch the command still holds the SELECT text. Parameters were added
            ' only after the SELECT ran, so it received none, and this line swaps in the INSERT or
            ' UPDATE text. The row count from ExecuteNonQuery is ignored, so an UPDATE that
            ' matches no row still commits and returns True.
            oraCommand.CommandText = strSql
            oraCommand.ExecuteNonQuery()
            ' The commit makes the consultation save and the exam write permanent together, and it
            ' releases the table lock taken for inserts.
            Tranaction.Commit()
            Return True
        Catch ex As Exception
            ' The log entry records the declaring type, the method name, the exception message and
            ' the raw request URL.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Tranaction is Nothing when the failure came before BeginTransaction, as in the
            ' lookups, the visit check or the connection open. In that case there is nothing to
            ' roll back.
            If Tranaction IsNot Nothing Then
                If Tranaction IsNot Nothing Then Tranaction.Rollback()
            End If
            Return False
        Finally
            ' Disposal runs on both success and failure, so the connection is released after every
            ' call.
            oraCommand.Dispose()
            oConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Nothing, DBNull and any value whose text form is empty become DBNull.Value. Everything else
    ''' is returned as its CStr text, so 5 is sent as "5" and 0 as "0". Only blank values become
    ''' nulls.
    ''' </summary>
    Private Shared Function ToDbParameterValue(ByVal value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then
            Return DBNull.Value
        End If
        Dim text As String = CStr(value)
        If text.Length = 0 Then
            Return DBNull.Value
        End If
        Return text
    End Function
End Class
