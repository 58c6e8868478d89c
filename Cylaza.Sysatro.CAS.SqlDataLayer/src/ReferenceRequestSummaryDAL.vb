' Reads and updates referral requests between doctors (VISITREQMAST) through OLE DB. Each method
' builds its own connection from AppSettings, runs one parameterised statement and disposes the
' command and connection in Finally. Both readers return the same columns: request serial, patient
' number, remarks, the requesting and receiving doctors' names, the reply remark and a request
' type label. The inpatient read goes through PATCROSSVISIT and the outpatient read goes through
' VISITMAST. Errors are logged with the current request URL, and the caller gets Nothing or False.
Imports System.Data
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Data.OleDb
Imports System.Web
Public Class ReferenceRequestSummaryDAL
    ''' <summary>
    ''' Returns the referral rows linked to one inpatient cross-visit, matched on
    ''' PATCROSSVISIT.cv_slno, or Nothing if anything throws.
    ''' </summary>
    Public Function GetIPReferenceRequestSummary(ByVal ptno As String, ByVal VisitSlno As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand()
        Dim _OleDbConnection As OleDbConnection = New OleDbConnection()
        Dim _StrReason As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _StrReason = " SELECT VISITREQMAST.VRQ_SLNO as vrqSlno, "
            _StrReason += "       VISITREQMAST.PT_NO, "
            _StrReason += "       VISITREQMAST.VRC_REMARKS as VisitRemark, "
            _StrReason += "       DOCTOR.DOC_NAME as ReqByDocName,"
            _StrReason += "       REQTO.DOC_NAME as ReqToDocName,"
            _StrReason += "       VISITREQMAST.VRC_REPLYREMARKS as VisitReplyRemark, "
            ' A null VRC_REQTYPE is treated as 'R', so it shows as 'Routine'. 'U' maps to 'Urgent'
            ' and 'E' to 'Emergency', and any other code yields null.
            _StrReason += "       decode(nvl(VISITREQMAST.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as RequestType "
            ' DOCTOR is joined twice: once unaliased through VRC_REQBY for the requester, and once
            ' as REQTO through do_code for the doctor the request is sent to.
            _StrReason += "  FROM VISITREQMAST, DOCTOR,PATCROSSVISIT,DOCTOR REQTO "
            _StrReason += " Where visitreqmast.vrq_slno = PATCROSSVISIT.CVC_VRQSLNO"
            _StrReason += " and visitreqmast.VRC_REQBY=doctor.do_code"
            _StrReason += " and visitreqmast.do_code=REQTO.do_code"
            _StrReason += " and cvc_IPOP='I' "
            _StrReason += " and PATCROSSVISIT.cv_slno=?"
            ' OLE DB binds '?' placeholders by position, not by name. A Nothing serial is sent as
            ' an empty string.
            _OleDbCommand.Parameters.AddWithValue("VisitSlno", If(VisitSlno, ""))
            _OleDbCommand.CommandText = _StrReason
            ' Load reads every row from the reader, and Using closes the reader before Finally
            ' disposes the connection.
            Using DR As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(DR)
            End Using
            Return dt
        Catch ex As Exception
            ' This relies on HttpContext.Current, so the logging line assumes it runs inside a web
            ' request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing rather than an empty table, so results must be
            ' checked for Nothing before use.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the referral requests for one patient number where the visit's vsc_ent is 'C',
    ''' optionally narrowed to a single visit serial.
    ''' </summary>
    Public Function GetOPReferenceRequestSummary(ByVal ptno As String, ByVal VisitSlno As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand()
        Dim _OleDbConnection As OleDbConnection = New OleDbConnection()
        Dim _StrReason As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _StrReason = " SELECT VISITREQMAST.VRQ_SLNO as vrqSlno, "
            _StrReason += "       VISITREQMAST.PT_NO, "
            _StrReason += "       VISITREQMAST.VRC_REMARKS as VisitRemark, "
            _StrReason += "       DOCTOR.DOC_NAME as ReqByDocName,"
            _StrReason += "       REQTO.DOC_NAME as ReqToDocName,"
            _StrReason += "       VISITREQMAST.VRC_REPLYREMARKS as VisitReplyRemark, "
            _StrReason += "       decode(nvl(VISITREQMAST.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as RequestType "
            ' The query joins to speciality and multihospital through the requesting doctor's
            ' sp_code and the request's VRC_MHCODE. Requests with no matching row there are
            ' therefore dropped.
            _StrReason += " FROM VISITMAST, "
            _StrReason += "  doctor,DOCTOR REQTO, "
            _StrReason += "  speciality,multihospital,visitreqmast "
            _StrReason += " WHERE visitreqmast.do_code=REQTO.do_code"
            _StrReason += " AND visitreqmast.vrc_reqby = doctor.do_code "
            _StrReason += " AND doctor.sp_code            = speciality.sp_code "
            _StrReason += " AND visitreqmast.VSC_SLNO            = VISITMAST.vsc_slno "
            _StrReason += " AND visitreqmast.VRC_MHCODE            = multihospital.mh_code "
            _StrReason += " AND visitreqmast.pt_no           = ?  "
            ' This parameter is added right after its placeholder so that the positional order
            ' stays the same as the order of '?' in the text.
            _OleDbCommand.Parameters.AddWithValue("ptno", If(ptno, ""))
            _StrReason += " AND VISITMAST.vsc_ent         = 'C'"
            ' VB compares Nothing equal to "", so a Nothing or empty VisitSlno skips this filter
            ' and returns every qualifying visit of the patient.
            If VisitSlno <> "" Then
                _StrReason += "and VISITMAST.vsc_slno=?"
                _OleDbCommand.Parameters.AddWithValue("VisitSlno", VisitSlno)
            End If
            _OleDbCommand.CommandText = _StrReason
            Using DR As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(DR)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes a reply remark onto one referral request, identified by VRQ_SLNO.
    ''' </summary>
    Public Function SaveReferredToDoctorRemarks(ByVal _Visitslno As String, ByVal _StrRemark As String) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand()
        Dim _OleDbConnection As OleDbConnection = New OleDbConnection()
        Dim _StrReason As String = ""
        Dim dt As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _StrReason = "update VISITREQMAST"
            _StrReason += " SET VRC_REPLYREMARKS=?"
            ' Parameters go in placeholder order: remark first, then serial. Swapping these calls
            ' would write the serial into the remark column.
            _OleDbCommand.Parameters.AddWithValue("StrRemark", _StrRemark)
            _StrReason += " Where visitreqmast.VRQ_SLNO =? "
            _OleDbCommand.Parameters.AddWithValue("Visitslno", If(_Visitslno, ""))
            _OleDbCommand.CommandText = _StrReason
            Dim _oleDbDataReader As OleDbDataReader
            ' The UPDATE runs here. Success is judged only by the lack of an exception, so an
            ' update that matches no row still returns True.
            _oleDbDataReader = _OleDbCommand.ExecuteReader()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' False is returned only after the exception has been logged.
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
End Class
