' Writes and reads nursing progress notes for admissions, and looks up templates, outlets and
' departments. SaveNursingNote numbers each note one past the highest NT_SLNO. GetNursingNotes
' lists the notes by date, while GetPrecautionValue takes the patient's latest note by that serial
' number. GetOutLet, GetDepartmentByDoCode and GetPrecautionValue all share ScalarText, which
' binds its values in order and maps a missing or NULL result to the caller's default. Every query
' binds "?" markers by position, so parameters are added in the same order the markers appear in
' the SQL.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Nursing progress notes of an admission, kept in PATNURSNOTES (the table
''' NurseStationDAL.GetNursingNotes reads). Every method opens and disposes its own connection and
''' logs failures, returning False or Nothing.
''' </summary>
Public Class IPNursingNotesDAL
    ''' <summary>
    ''' Adds one note under the next NT_SLNO, written by the session user, dated EntryDate (now when
    ''' unset). ReqNo and CallFrom are stored with it. False on failure.
    ''' </summary>
    Public Function SaveNursingNote(ByVal _NursingNoteDto As IPNursingNotesDto, Optional ByVal ReqNo As String = "", Optional ByVal CallFrom As String = "") As Boolean
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oTrans As OleDbTransaction = Nothing
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' The serial read and the insert run in one transaction, so they commit or roll back
            ' together.
            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans
            ' NVL makes the first note 1; with a highest serial of 41 the new note gets 42.
            oCmd.CommandText = "SELECT NVL(MAX(NT_SLNO),0)+1 FROM PATNURSNOTES"
            Dim ntSlno As Long = CLng(oCmd.ExecuteScalar())
            With _NursingNoteDto
                oCmd.CommandText = "INSERT INTO PATNURSNOTES (NT_SLNO, IP_NO, PT_NO, NTD_DATE, NTC_DESC, NTC_PLANOFACTION, NTC_PRECALERT, OU_CODE, EM_CODE, NTC_REQNO, NTC_CALLFROM, NTC_MHCODE, NTD_EDDATE) " &
                                   "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)"
                ' These values are added in the column order of the INSERT, because the markers
                ' are bound by position.
                oCmd.Parameters.AddWithValue("?", ntSlno)
                oCmd.Parameters.AddWithValue("?", If(.IPNO, ""))
                oCmd.Parameters.AddWithValue("?", If(.PatNumber, ""))
                ' An unset EntryDate takes the application server's clock, while NTD_EDDATE takes
                ' the database's SYSDATE.
                oCmd.Parameters.AddWithValue("?", If(.EntryDate = Date.MinValue, DateTime.Now, .EntryDate))
                oCmd.Parameters.AddWithValue("?", If(.NursingNote, ""))
                oCmd.Parameters.AddWithValue("?", If(.PlanOfAction, ""))
                ' An unset alert is stored as "N", the same default the readers apply with NVL.
                oCmd.Parameters.AddWithValue("?", If(.PrecAlert = Nothing, "N", CStr(.PrecAlert)))
                oCmd.Parameters.AddWithValue("?", If(.OuCode, ""))
                ' The writer and hospital codes come from the ASP.NET session, so this needs a
                ' request context; a missing key binds "".
                oCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                oCmd.Parameters.AddWithValue("?", If(ReqNo, ""))
                oCmd.Parameters.AddWithValue("?", If(CallFrom, ""))
                oCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            End With
            oCmd.ExecuteNonQuery()
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' oTrans is Nothing when Open fails, so there is nothing to roll back.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The notes of an admission, newest first, with their writer; only the notes of VsdDate's
    ''' day when one is given. Oraconn names the caller's connection kind and is not needed here.
    ''' </summary>
    Public Function GetNursingNotes(ByVal IP_No As String, Optional ByVal VsdDate As Date = Nothing, Optional ByVal Oraconn As String = "") As DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Slno numbers the rows from 1, newest first. NTD_DATE is returned both under its own
            ' name and as NursingNote_Date.
            sSql = "SELECT ROW_NUMBER() OVER(ORDER BY NTD_DATE DESC) AS Slno, NTD_DATE, NTD_DATE AS NursingNote_Date, NTC_DESC AS Nursing_Note, "
            sSql &= "NTC_PLANOFACTION AS Planof_Action, NVL(NTC_PRECALERT,'N') AS PrecAlert, EM_CODE AS UseCode, USERS.USC_NAME AS UseName "
            ' The (+) outer join keeps notes whose EM_CODE has no USERS row; their UseName comes
            ' back null.
            sSql &= "FROM PATNURSNOTES, USERS WHERE IP_NO = ? AND PATNURSNOTES.EM_CODE = USERS.US_CODE(+) "
            ' The IP number is bound first because its marker comes before the optional date
            ' markers.
            oCmd.Parameters.AddWithValue("?", If(IP_No, ""))
            ' An omitted VsdDate is Date.MinValue, so no day filter is added.
            If VsdDate <> Date.MinValue Then
                ' The half-open range covers the whole day whatever the time parts. A VsdDate at
                ' 14:30 selects from that midnight up to, but not including, the next midnight.
                sSql &= "AND NTD_DATE >= ? AND NTD_DATE < ? "
                oCmd.Parameters.AddWithValue("?", VsdDate.Date)
                oCmd.Parameters.AddWithValue("?", VsdDate.Date.AddDays(1))
            End If
            sSql &= "ORDER BY NTD_DATE DESC"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The precaution alert of the patient's latest note ("Y"/"N"), "N" when there is none.
    ''' </summary>
    Public Function GetPrecautionValue(ByVal PatientNumber As String) As String
        ' The alert is looked up by patient rather than by admission, and "latest" means the
        ' highest NT_SLNO, not the latest NTD_DATE. The patient number is passed twice, once for
        ' each marker.
        Return ScalarText("SELECT NVL(NTC_PRECALERT,'N') FROM PATNURSNOTES WHERE PT_NO = ? AND NT_SLNO = (SELECT MAX(NT_SLNO) FROM PATNURSNOTES WHERE PT_NO = ?)", "N", PatientNumber, PatientNumber)
    End Function

    ''' <summary>
    ''' The note templates of a department (dischargesummarytemplate, as
    ''' DischargeSummaryDAL.GetTemplateDesc lists them), active ones only unless type is "A", and only
    ''' those of field nDtnSlno when one is given; by name.
    ''' </summary>
    Public Function LoadTemplate(ByVal type As String, ByVal dpCode As String, Optional ByVal nDtnSlno As Integer = 0) As DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            ' The clinical-user prefix is joined straight onto the table name, so it must carry
            ' any separator it needs.
            Dim sClinicalUser As String = oConfig.GetClinicalUser()
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "SELECT DTN_NO, DTN_SLNO, DTC_NAME, DTC_DESCRIPTION, NVL(DTC_STATUS,'N') DTC_STATUS FROM " & sClinicalUser & "dischargesummarytemplate WHERE DP_CODE = ? "
            oCmd.Parameters.AddWithValue("?", If(dpCode, ""))
            ' Only type "A" includes inactive templates. A null status counts as 'N' and is
            ' treated as inactive.
            If type <> "A" Then sSql &= "AND NVL(DTC_STATUS,'N') = 'Y' "
            ' Zero or a negative number adds no DTN_SLNO filter.
            If nDtnSlno > 0 Then
                sSql &= "AND DTN_SLNO = ? "
                oCmd.Parameters.AddWithValue("?", nDtnSlno)
            End If
            sSql &= "ORDER BY DTC_NAME"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The outlet of the nursing station where the admission's bed is ("" when not found).
    ''' </summary>
    Public Function GetOutLet(ByVal IPNO As String) As String
        ' The outlet is found by going from the admission to its bed, and from the bed to its
        ' nursing station.
        Return ScalarText("SELECT NURSTATION.OU_CODE FROM IPADMISS, BED, NURSTATION WHERE IPADMISS.BD_CODE = BED.BD_CODE AND BED.NS_CODE = NURSTATION.NS_CODE AND IPADMISS.IP_NO = ?", "", IPNO)
    End Function

    ''' <summary>
    ''' The department of a doctor, through the doctor's speciality ("" when not found).
    ''' </summary>
    Public Function GetDepartmentByDoCode(ByVal DoCode As String) As String
        ' The department is found by going from the doctor to the doctor's speciality.
        Return ScalarText("SELECT SPECIALITY.DP_CODE FROM DOCTOR, SPECIALITY WHERE DOCTOR.SP_CODE = SPECIALITY.SP_CODE AND DOCTOR.DO_CODE = ?", "", DoCode)
    End Function

    ''' <summary>
    ''' Runs one query and returns the first column of the first row as text. Each value fills the
    ''' next "?" marker, with Nothing bound as "".
    ''' </summary>
    Private Function ScalarText(ByVal sSql As String, ByVal sDefault As String, ByVal ParamArray values() As String) As String
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oCmd.CommandText = sSql
            For Each sValue As String In values
                oCmd.Parameters.AddWithValue("?", If(sValue, ""))
            Next
            Dim oResult As Object = oCmd.ExecuteScalar()
            ' No row gives Nothing and a NULL column gives DBNull; both return sDefault.
            If oResult Is Nothing OrElse IsDBNull(oResult) Then Return sDefault
            Return CStr(oResult)
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns Nothing rather than sDefault, so callers can tell an error apart
            ' from "not found".
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
