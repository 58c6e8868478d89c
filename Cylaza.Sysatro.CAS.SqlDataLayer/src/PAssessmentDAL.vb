' Writes assessment results through an OleDb command that the caller supplies and that is shared
' across calls: it marks a bed shift request as assessed, and it either updates or creates a visit
' request row. Each method builds its SQL, binds positional "?" parameters in placeholder order
' and runs the statement. It clears the parameter list before and after, so the next use of the
' shared command starts empty. On any exception it logs through AppSettings, using the current
' HTTP request's URL, and returns False instead of throwing.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PAssessmentDAL

    ''' <summary>
    ''' Sets remarks, the assessing user and status 'C' on the bedshiftrequest rows whose PAN_CODE
    ''' equals the assessment code, with the database clock as the assess date; returns True even if
    ''' no row matched.
    ''' </summary>
    Private Function SaveBedShiftReqAss(ByVal _AssessmentDto As PAssessmentDto, ByVal _OleDbCommand As OleDb.OleDbCommand) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _Sql As String = ""
        Try
            _Sql = " update bedshiftrequest set " & _
             "BSC_ASSESSREMARKS=?," & _
             "BSD_ASSESSDATE= SYSDATE	," & _
             "BSC_ASSESSUSCODE=?,	" & _
             "BSC_ASSESSTATUS='C'	where PAN_CODE=?	"

            _OleDbCommand.CommandText = _Sql
            _OleDbCommand.Parameters.Clear()
            ' OleDb binds by position, so these three AddWithValue calls must stay in the same
            ' order as the three "?" marks above.
            _OleDbCommand.Parameters.AddWithValue("BSC_ASSESSREMARKS", _AssessmentDto.REMARKS)
            ' Appending "" turns a Nothing user code into an empty string.
            _OleDbCommand.Parameters.AddWithValue("BSC_ASSESSUSCODE", _AssessmentDto.UserCode & "")
            _OleDbCommand.Parameters.AddWithValue("PAN_CODE", CStr(_AssessmentDto.AssessmentCode))
            _OleDbCommand.ExecuteNonQuery()
            _OleDbCommand.Parameters.Clear()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A non-empty ADMNSLNO means the visit request already exists and is updated; otherwise a new
    ''' serial is generated and a row is inserted.
    ''' </summary>
    Public Function AdmisionRequest(ByVal PAssessmentDto As PAssessmentDto, _
                                    ByVal _OleDbCommand As OleDb.OleDbCommand) As Boolean

        Dim _Sql As String = ""
        Dim objAppSettings As New AppSettings
        Try
            Dim day As Date = Date.Today
            Dim m As Integer = day.Year

            If PAssessmentDto.ADMNSLNO <> "" Then
                _Sql = " UPDATE  visitreqmast SET "
                ' The admission date is embedded as dd/MM/yyyy text with the invariant culture,
                ' and TO_DATE parses it with the same mask, so the server's locale cannot change
                ' the date.
                _Sql = _Sql & " VRD_VISITDATE=TO_DATE('" & PAssessmentDto.EXADMDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ,"
                _Sql = _Sql & "  EDDATE=SYSDATE ,"
                _Sql = _Sql & "  DO_CODE=? ,"
                _Sql = _Sql & "  VRC_REQBY=? "
                _Sql = _Sql & " WHERE VRQ_SLNO=? "
                _OleDbCommand.Parameters.Clear()
                ' Order matches the placeholders: DO_CODE, VRC_REQBY, then VRQ_SLNO.
                _OleDbCommand.Parameters.AddWithValue("DO_CODE", PAssessmentDto.REQDOCODE.Trim)
                _OleDbCommand.Parameters.AddWithValue("VRC_REQBY", PAssessmentDto.DOCODE.Trim)
                _OleDbCommand.Parameters.AddWithValue("VRQ_SLNO", PAssessmentDto.ADMNSLNO.Trim)
            Else
                ' The database function receives the current year inline and the session head
                ' office code as a parameter; its result is written back into the DTO so the
                ' caller sees the new serial.
                _Sql = "select gen_VisitReq_Slno(" & m & ",?) from dual"
                _OleDbCommand.CommandText = _Sql
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("HoCode", CStr(System.Web.HttpContext.Current.Session("hoCode")) & "")
                PAssessmentDto.ADMNSLNO = CStr(_OleDbCommand.ExecuteScalar())
                _OleDbCommand.Parameters.Clear()

                _Sql = " INSERT INTO visitreqmast ( "
                _Sql = _Sql & "   VRQ_SLNO, VRD_DATE, PT_NO,  "
                _Sql = _Sql & "   DO_CODE, VRC_REQBY,VRC_REMARKS,VRD_VISITDATE,VSC_TYPE,EDDATE,US_CODE,VRC_MHCODE)  "
                _Sql = _Sql & "VALUES ( ?, "
                _Sql = _Sql & "sysdate, "
                _Sql = _Sql & "  ?, "
                _Sql = _Sql & "   ?, ?, ?,TO_DATE('" & PAssessmentDto.EXADMDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                _Sql = _Sql & "  ?,SYSDATE,?,? ) "
                ' Seven parameters for the seven "?" marks in column order; VRD_DATE,
                ' VRD_VISITDATE and EDDATE are filled in the SQL text.
                _OleDbCommand.Parameters.AddWithValue("VRQ_SLNO", PAssessmentDto.ADMNSLNO.Trim)
                _OleDbCommand.Parameters.AddWithValue("PT_NO", PAssessmentDto.Pt_No.Trim)
                _OleDbCommand.Parameters.AddWithValue("DO_CODE", PAssessmentDto.REQDOCODE.Trim)
                _OleDbCommand.Parameters.AddWithValue("VRC_REQBY", PAssessmentDto.DOCODE.Trim)
                _OleDbCommand.Parameters.AddWithValue("VRC_REMARKS", PAssessmentDto.ADMNREMARKS.Trim)
                _OleDbCommand.Parameters.AddWithValue("VSC_TYPE", PAssessmentDto.ADMNTYPE.Trim)
                _OleDbCommand.Parameters.AddWithValue("US_CODE", PAssessmentDto.UserCode.Trim)
                _OleDbCommand.Parameters.AddWithValue("VRC_MHCODE", CStr(System.Web.HttpContext.Current.Session("HoCode")) & "")

            End If
            _OleDbCommand.CommandText = _Sql
            Dim i As Integer = _OleDbCommand.ExecuteNonQuery()
            _OleDbCommand.Parameters.Clear()
            ' Zero affected rows, for example an update whose VRQ_SLNO matches nothing, is
            ' reported as failure.
            If i = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        End Try

    End Function

End Class
