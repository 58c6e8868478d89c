' Reads and writes inpatient consultation rows, plus a few related lookups on admissions,
' cross-visit and transfer records, food categories, round-edit views and the database clock,
' using OleDb with Oracle-style SQL (NVL, DECODE, to_date, sysdate, dual, (+) outer joins). Each
' method opens its own connection from AppSettings, puts the clinical-user prefix held in
' sClinicalUser in front of consult table names, binds values to positional ? placeholders, and
' disposes the command and connection in Finally. Save and Update can also run inside a caller's
' connection and transaction, and commit only when they began the transaction themselves. Failures
' are logged through AppSettings.SaveTextToFile; the lookups return Nothing, False, Date.MinValue
' or "F", while Save and Update rethrow a wrapped exception. Several queries read Session values
' ("hoCode", "UserCode"), and every log line reads the current request URL, so calls need a live
' HttpContext.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Text
Imports System.Globalization


''' <summary>
''' The only instance state is the table-prefix field below, and each method refetches it before
''' use, so one instance can serve several calls in a row.
''' </summary>
Public Class IPConsultDAL

    ''' <summary>
    ''' Text placed directly in front of table names, as in prefix &amp; "ippatientconsult"; nothing
    ''' is inserted between them, so any separator must already be part of the value. Every method
    ''' that builds a name from it reloads it from AppSettings first, so a value left by an earlier
    ''' call never matters.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Looks up one day's consultation through FillIpConsultationDto. A null IpDate becomes the
    ''' default Date. If Entdate is left at Nothing, the day searched is today. If both CvSlno and
    ''' TrSlno are empty, only rows whose cv_slno and tr_slno are both null can match.
    ''' </summary>
    Public Function GetIPConsultation(ByVal IpNo As String, ByVal PatientNo As String, ByVal DoctorCode As String, ByVal IpDate As Date?, Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Entdate As Date = Nothing) As Core.IPConsultDto
        Return FillIpConsultationDto(0, IpNo, PatientNo, DoctorCode, IpDate.GetValueOrDefault(), CvSlno, TrSlno, Entdate)
    End Function

    ''' <summary>
    ''' Fetches by primary key alone. The key must be above zero, because zero or less sends
    ''' FillIpConsultationDto down its IP-number branch with an empty IP number.
    ''' </summary>
    Public Function GetIPConsultation(ByVal OpnKey As Long) As Core.IPConsultDto

        Return FillIpConsultationDto(OpnKey)

    End Function

    ''' <summary>
    ''' Goes through the simpler FillIpConsultation query, which has no admission join and no
    ''' hospital or date window. It filters on IP number and, when one is given, on doctor code
    ''' only.
    ''' </summary>
    Public Function GetIPConsultation(ByVal IpNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As Core.IPConsultDto

        Return FillIpConsultation(0, IpNo, PatientNo, DoctorCode)
    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string so that every ? placeholder gets a value object; any
    ''' other value, DBNull included, passes through unchanged.
    ''' </summary>
    Private Shared Function ParamValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return ""
        End If
        Return value
    End Function

    ''' <summary>
    ''' Runs one SELECT and copies the columns into a fresh DTO. If several rows match, each pass of
    ''' the read loop overwrites the same DTO, so the last row read wins. If no row matches, the DTO
    ''' comes back with its default values rather than Nothing. Nothing is returned only when
    ''' something throws.
    ''' </summary>
    Private Function FillIpConsultation(Optional ByVal OpnKey As Long = 0, Optional ByVal IpNo As String = "", Optional ByVal PatientNo As String = "", Optional ByVal DoctorCode As String = "") As Core.IPConsultDto
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim ipConsultDto As New IPConsultDto
        Dim sqlStr As String = ""
        Try

            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon


            sqlStr = " SELECT A.OPN_KEY, "
            sqlStr = sqlStr & "       NVL (A.VSC_SLNO, ' ') VSC_SLNO, "
            sqlStr = sqlStr & "       A.PT_NO, "
            sqlStr = sqlStr & "       A.DO_CODE, "
            sqlStr = sqlStr & "       A.VSD_DATE, "
            sqlStr = sqlStr & "       NVL (A.US_CODE, ' ') US_CODE, "
            sqlStr = sqlStr & "       A.CV_SLNO, "
            sqlStr = sqlStr & "       A.TR_SLNO, "
            sqlStr = sqlStr & "       NVL (A.DIAGNOSIS, '') OTHRDIAGNOSIS, "
            sqlStr = sqlStr & "       NVL (A.ADVICE, '') OTHRADVICE, "
            sqlStr = sqlStr & "       A.INVGST OTHRINVESTIGATION "
            sqlStr = sqlStr & "  FROM " & sClinicalUser & "ippatientconsult A  "
            ' OpnKey is a Long, so concatenating it into the text yields digits only. Any value
            ' above zero selects by key; any other value uses the IP-number filter.
            If (OpnKey > 0) Then
                sqlStr = sqlStr & " WHERE A.OPN_KEY=" & OpnKey & "   "
            Else
                ' OleDb binds ? placeholders by position, not by name, so each AddWithValue call
                ' must follow the same order as its ? appears in the SQL text.
                sqlStr = sqlStr & " where A.VSC_SLNO=?"
                sqlCom.Parameters.AddWithValue("?", ParamValue(IpNo))

                If (DoctorCode <> "") Then
                    sqlStr = sqlStr & " and Do_COde=? "
                    sqlCom.Parameters.AddWithValue("?", ParamValue(DoctorCode))
                End If


            End If



            sqlCom.CommandText = sqlStr

            Using sqlDtr = sqlCom.ExecuteReader()
                ' There is no ORDER BY, so when several rows match, which one is read last, and
                ' therefore kept, is up to the database.
                While sqlDtr.Read()
                    If sqlDtr.IsDBNull(0) Then
                        ipConsultDto.OpnKey = 0
                    Else
                        ipConsultDto.OpnKey = sqlDtr.GetValue(0)
                    End If

                    ' Column 1 is wrapped in NVL to a single space, so it is never null. Columns 2
                    ' to 4 are read with no null check, so a null in any of them throws and the
                    ' catch returns Nothing.
                    ipConsultDto.VisitSlNo = sqlDtr.GetString(1)
                    ipConsultDto.PatientNo = sqlDtr.GetString(2)
                    ipConsultDto.DoctorCode = sqlDtr.GetString(3)
                    ipConsultDto.VisitDate = sqlDtr.GetDateTime(4)
                    If sqlDtr.IsDBNull(5) Then
                        ipConsultDto.UserCode = ""
                    Else
                        ipConsultDto.UserCode = sqlDtr.GetString(5)
                    End If


                    ' CVSlno is read with GetValue rather than GetString, so whatever type the
                    ' provider returns for that column is accepted.
                    If sqlDtr.IsDBNull(6) Then
                        ipConsultDto.CVSlno = ""
                    Else
                        ipConsultDto.CVSlno = sqlDtr.GetValue(6)
                    End If
                    If sqlDtr.IsDBNull(7) Then
                        ipConsultDto.TRSlno = ""
                    Else
                        ipConsultDto.TRSlno = sqlDtr.GetString(7)
                    End If
                    If sqlDtr.IsDBNull(8) Then
                        ipConsultDto.IPOthrDiagnosis = ""
                    Else
                        ipConsultDto.IPOthrDiagnosis = sqlDtr.GetString(8)
                    End If
                    If sqlDtr.IsDBNull(9) Then
                        ipConsultDto.IPOthrAdvice = ""
                    Else
                        ipConsultDto.IPOthrAdvice = sqlDtr.GetString(9)
                    End If
                    If sqlDtr.IsDBNull(10) Then
                        ipConsultDto.IPOthrInvestigation = ""
                    Else
                        ipConsultDto.IPOthrInvestigation = sqlDtr.GetString(10)
                    End If

                End While
            End Using

            sqlCon.Close()
            Return ipConsultDto
        Catch ex As Exception
            ' Unlike the other catch blocks, this one logs the SQL text first and then the
            ' exception with the request URL. The caller gets Nothing instead of an exception.
            appSettings.SaveTextToFile("Query for Testing:" & sqlStr.Trim, Nothing, "", "")
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A day-scoped variant of the consult lookup that also returns the admission's INS_SLNO. The
    ''' same last-row-wins loop and Nothing-on-failure rule apply as in FillIpConsultation. IpDate
    ''' and PatientNo take no part in the filter; the day comes from EntDate or the clock.
    ''' </summary>
    Private Function FillIpConsultationDto(Optional ByVal OpnKey As Long = 0, Optional ByVal IpNo As String = "", Optional ByVal PatientNo As String = "", Optional ByVal DoctorCode As String = "", Optional ByVal IpDate As Date = Nothing, Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal EntDate As Date = Nothing) As Core.IPConsultDto

        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim Ipconsultdto As New IPConsultDto
        Dim sqlStr As String = ""

        Try

            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon
            sqlStr = " SELECT A.OPN_KEY, "
            sqlStr = sqlStr & "       NVL (A.VSC_SLNO, ' ') VSC_SLNO, "
            sqlStr = sqlStr & "       A.PT_NO, "
            sqlStr = sqlStr & "       A.DO_CODE, "
            sqlStr = sqlStr & "       A.VSD_DATE, "
            sqlStr = sqlStr & "       NVL (A.US_CODE, ' ') US_CODE, "
            sqlStr = sqlStr & "       A.CV_SLNO, "
            sqlStr = sqlStr & "       A.TR_SLNO, "
            sqlStr = sqlStr & "       NVL (A.DIAGNOSIS, '') OTHRDIAGNOSIS, "
            sqlStr = sqlStr & "       NVL (A.ADVICE, '') OTHRADVICE, "
            sqlStr = sqlStr & "       A.INVGST OTHRINVESTIGATION,IPADMISS.INS_SLNO "
            ' Inner join with IPADMISS on VSC_SLNO = IP_NO, so a consultation with no matching
            ' admission row is never returned, even when it is looked up by key.
            sqlStr = sqlStr & "  FROM " & sClinicalUser & "ippatientconsult A,IPADMISS  "
            sqlStr = sqlStr & " WHERE A.VSC_SLNO=IPADMISS.IP_NO "

            ' The key branch keeps the admission join but skips the hospital, date, doctor and
            ' serial filters that the else branch adds.
            If (OpnKey > 0) Then
                sqlStr = sqlStr & "  and A.OPN_KEY=" & OpnKey & "   "
            Else
                sqlStr = sqlStr & " and  A.VSC_SLNO=?"
                sqlCom.Parameters.AddWithValue("?", ParamValue(IpNo))
                sqlStr = sqlStr & "  and A.IPC_MHCODE=? "
                ' Restricts rows to the hospital code stored in the session under "hoCode"; this
                ' is the second positional parameter after the IP number.
                sqlCom.Parameters.AddWithValue("?", ParamValue(HttpContext.Current.Session("hoCode")))
                ' Nothing for a Date is its default value (midnight, 1 January of year 1), so any
                ' real EntDate takes this branch. The window covers one calendar day: to_date with
                ' only the date part gives midnight, and the upper bound is the same day at
                ' 23:59:59. For example, a day D gives D 00:00:00 through D 23:59:59.
                If EntDate <> Nothing Then
                    sqlStr = sqlStr & " and A.VSD_DATE between to_date('" & EntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    sqlStr = sqlStr & " and to_date('" & EntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                Else
                    ' With no EntDate, the day comes from the web server's DateTime.Now rather
                    ' than the database sysdate, so clocks that disagree near midnight can pick
                    ' different days.
                    sqlStr = sqlStr & " and A.VSD_DATE between  to_date('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    sqlStr = sqlStr & " and to_date('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                End If
                If (DoctorCode <> "") Then
                    sqlStr = sqlStr & " and A.Do_COde=? "
                    sqlCom.Parameters.AddWithValue("?", ParamValue(DoctorCode))
                End If
                ' CvSlno takes precedence: TrSlno is looked at only when CvSlno is empty.
                If (CvSlno <> "") Then
                    sqlStr = sqlStr & " and A.cv_slno=? "
                    sqlCom.Parameters.AddWithValue("?", ParamValue(CvSlno))
                Else
                    If (TrSlno <> "") Then
                        sqlStr = sqlStr & " and A.tr_slno=? "
                        sqlCom.Parameters.AddWithValue("?", ParamValue(TrSlno))

                    Else
                        ' With neither serial given, only plain consultation rows match, meaning
                        ' those with no cv_slno and no tr_slno.
                        sqlStr = sqlStr & " and A.cv_slno is null and tr_slno is null "

                    End If

                End If

            End If

            sqlCom.CommandText = sqlStr

            Using sqlDtr = sqlCom.ExecuteReader()
                While sqlDtr.Read()
                    If sqlDtr.IsDBNull(0) Then
                        Ipconsultdto.OpnKey = 0
                    Else
                        Ipconsultdto.OpnKey = sqlDtr.GetValue(0)
                    End If
                    Ipconsultdto.VisitSlNo = sqlDtr.GetString(1)
                    Ipconsultdto.PatientNo = sqlDtr.GetString(2)
                    Ipconsultdto.DoctorCode = sqlDtr.GetString(3)
                    Ipconsultdto.VisitDate = sqlDtr.GetDateTime(4)
                    If sqlDtr.IsDBNull(5) Then
                        Ipconsultdto.UserCode = ""
                    Else
                        Ipconsultdto.UserCode = sqlDtr.GetString(5)
                    End If
                    If sqlDtr.IsDBNull(6) Then
                        Ipconsultdto.CVSlno = ""
                    Else
                        Ipconsultdto.CVSlno = sqlDtr.GetValue(6)
                    End If
                    If sqlDtr.IsDBNull(7) Then
                        Ipconsultdto.TRSlno = ""
                    Else
                        Ipconsultdto.TRSlno = sqlDtr.GetString(7)
                    End If
                    If sqlDtr.IsDBNull(8) Then
                        Ipconsultdto.IPOthrDiagnosis = ""
                    Else
                        Ipconsultdto.IPOthrDiagnosis = sqlDtr.GetString(8)
                    End If
                    If sqlDtr.IsDBNull(9) Then
                        Ipconsultdto.IPOthrAdvice = ""
                    Else
                        Ipconsultdto.IPOthrAdvice = sqlDtr.GetString(9)
                    End If
                    If sqlDtr.IsDBNull(10) Then
                        Ipconsultdto.IPOthrInvestigation = ""
                    Else
                        Ipconsultdto.IPOthrInvestigation = sqlDtr.GetString(10)
                    End If
                    ' INS_SLNO is the extra column 11 that comes from the IPADMISS join, and an
                    ' admission without one maps to an empty InsuranceNo.
                    If sqlDtr.IsDBNull(11) Then
                        Ipconsultdto.InsuranceNo = ""
                    Else
                        Ipconsultdto.InsuranceNo = sqlDtr.GetString(11)
                    End If

                End While
            End Using

            sqlCon.Close()
            Return Ipconsultdto

        Catch ex As Exception
            ' This log line carries no SQL text, unlike the one in FillIpConsultation.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Checks the fields in a fixed order and throws on the first one that fails, so the caller
    ''' sees a single message. A Nothing string in any of them raises a NullReferenceException from
    ''' .Length instead of the message. Returns True when all checks pass.
    ''' </summary>
    Private Function IsValid(ByVal _ipConsultDto As IPConsultDto) As Boolean
        If _ipConsultDto.DoctorCode.Length = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Doctor Code.")
        ElseIf _ipConsultDto.VisitDate.Ticks = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Visit Date.")
        ElseIf _ipConsultDto.PatientNo.Length = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Patient Number.")
        ElseIf _ipConsultDto.VisitSlNo.Length = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Visit Serial Number.")
        End If
        Return True
    End Function


    ''' <summary>
    ''' Inserts one consultation under a newly generated OPN_KEY, writes that key back into the DTO
    ''' passed in, and returns that same DTO. It works inside the caller's connection or transaction
    ''' when these are given. Any failure, validation included, rolls back and is rethrown wrapped
    ''' in a new Exception.
    ''' </summary>
    Public Function Save(ByVal _IPConsultDto As Core.IPConsultDto, Optional ByVal _sqlCon As OleDbConnection = Nothing, Optional ByVal _oleDbTrans As OleDbTransaction = Nothing) As Core.IPConsultDto

        Dim ListDto As Core.IPConsultDto
        Dim appSettings As New AppSettings
        Dim sqlCom As New OleDbCommand
        Dim dbf As New ClassDbFunctions
        Dim IPConsult As New IPConsultDAL
        Dim sqlStr As String = ""
        Dim CloseConn As Boolean = False

        Try
            'Validate the Object Values
            IsValid(_IPConsultDto)

            ' Called first so the prefix is set before the LOCK and SELECT statements are built
            ' from it.
            sClinicalUser = appSettings.GetClinicalUser()
            'Open The Connection If the Connection is not open or isnothing
            If IsNothing(_sqlCon) Then
                _sqlCon = New OleDbConnection
                _sqlCon.ConnectionString = appSettings.GetConnectionString()
                _sqlCon.Open()
            End If
            sqlCom.Connection = _sqlCon

            'Open Transaction if Transaction is Not Initialized
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction
                CloseConn = True
            End If
            sqlCom.Transaction = _oleDbTrans

            ' An exclusive table lock is held until the transaction ends. It keeps two concurrent
            ' saves from reading the same MAX(OPN_KEY) before either inserts. With a caller's
            ' transaction, the lock lasts until the caller commits or rolls back.
            sqlCom.CommandText = "LOCK TABLE " & sClinicalUser & "ippatientconsult IN EXCLUSIVE MODE"
            sqlCom.ExecuteNonQuery()
            ' The next key is the highest existing key plus one. For example, a highest key of 41
            ' gives 42, and an empty table gives NVL(NULL,0)+1 = 1.
            sqlStr = "select nvl(max(OPN_KEY),0)+1 MaxSlNo from " & sClinicalUser & "ippatientconsult"
            sqlCom.CommandText = sqlStr
            _IPConsultDto.OpnKey = sqlCom.ExecuteScalar
            With _IPConsultDto

                ' Values below must follow this column list. OPN_KEY is concatenated, VSD_DATE and
                ' ENT_DATE are SQL expressions, and the other nine columns use ? placeholders.
                sqlStr = " Insert into " & sClinicalUser & "IPpatientconsult(OPN_KEY,VSC_SLNO,PT_NO, DO_CODE,VSD_DATE,US_CODE,ENT_DATE,DIAGNOSIS,cv_slno,Tr_Slno,IPC_MHCODE,INVGST) "
                sqlStr = sqlStr & "values ("
                sqlStr = sqlStr & .OpnKey & ","
                sqlStr = sqlStr & "?,"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.VisitSlNo))
                sqlStr = sqlStr & "?,"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.PatientNo))
                sqlStr = sqlStr & "?,"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.DoctorCode))
                ' VSD_DATE is set to the web server's current time with seconds, not to the DTO's
                ' VisitDate. ENT_DATE, two lines down, uses the database's sysdate.
                sqlStr = sqlStr & "to_date('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                sqlStr = sqlStr & "?,"
                ' US_CODE comes from the session user, not from the DTO's UserCode.
                sqlCom.Parameters.AddWithValue("?", ParamValue(HttpContext.Current.Session("UserCode")))
                sqlStr = sqlStr & "sysdate,"
                sqlStr = sqlStr & "?,"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.IPOthrDiagnosis))
                sqlStr = sqlStr & "?,"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.CVSlno))
                ' Two placeholders are added together here, for Tr_Slno and IPC_MHCODE, so the
                ' next two AddWithValue calls must stay in that order.
                sqlStr = sqlStr & "?,?,"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.TRSlno))
                sqlCom.Parameters.AddWithValue("?", ParamValue(HttpContext.Current.Session("hoCode")))

                ' Last of the nine parameters: VSC_SLNO, PT_NO, DO_CODE, US_CODE, DIAGNOSIS,
                ' cv_slno, Tr_Slno, IPC_MHCODE and INVGST.
                sqlStr = sqlStr & " ?)"
                sqlCom.Parameters.AddWithValue("?", ParamValue(.IPOthrInvestigation))

            End With

            sqlCom.CommandText = sqlStr
            sqlCom.ExecuteNonQuery()

            ' A save that joined the caller's transaction leaves it open, and its insert stays
            ' uncommitted until the caller commits.
            If CloseConn Then
                _oleDbTrans.Commit()
                _sqlCon.Close()
            End If

            Return _IPConsultDto

        Catch ex As Exception
            ' Rolls back whichever transaction is in use, including one the caller passed in, so
            ' the caller's earlier work in it is undone too.
            If Not IsNothing(_oleDbTrans) Then
                If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A message that names the PR_IPPATIENTCONSULT constraint is reported as a primary key
            ' violation. Every other failure gets the generic save message. In both cases the
            ' original exception is kept as InnerException.
            If ex.Message.Contains("PR_IPPATIENTCONSULT") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save IPconsultation.", ex)
            End If

        Finally
            ' Disposal happens only when Save owns the transaction, so a caller-supplied
            ' connection stays open for the caller's remaining work.
            If CloseConn Then
                sqlCom.Dispose()
                _sqlCon.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Overwrites the editable columns of the row identified by the DTO's OpnKey. It follows the
    ''' same connection and transaction ownership rules as Save: it commits and disposes only when
    ''' it began the transaction itself. Failures roll back and are rethrown wrapped.
    ''' </summary>
    Public Function Update(ByVal _ipConsultDto As Core.IPConsultDto, Optional ByVal _sqlCon As OleDbConnection = Nothing, Optional ByVal _oleDbTrans As OleDbTransaction = Nothing) As Core.IPConsultDto
        Dim ListDto As Core.IPConsultDto
        Dim appSettings As New AppSettings
        Dim sqlCom As New OleDbCommand
        Dim ipConsult As New IPConsultDAL
        Dim CloseConn As Boolean = False
        Dim sqlStr As String = ""
        Try

            sClinicalUser = appSettings.GetClinicalUser()
            'Open The Connection If the Connection is not open or isnothing
            If IsNothing(_sqlCon) Then
                _sqlCon = New OleDbConnection
                _sqlCon.ConnectionString = appSettings.GetConnectionString()
                _sqlCon.Open()
            End If

            sqlCom.Connection = _sqlCon

            'Open Transaction if Transaction is Not Initialized
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction
                CloseConn = True
            End If

            sqlCom.Transaction = _oleDbTrans

            With _ipConsultDto

                ' VSD_DATE, US_CODE, ENT_DATE and IPC_MHCODE are not in the SET list, so they keep
                ' the values written at insert time.
                sqlStr = " Update  " & sClinicalUser & "ippatientconsult set VSC_SLNO=?,PT_NO=?,DO_CODE=?,DIAGNOSIS=?,cv_slno=?,Tr_Slno=?,INVGST=? where OPN_KEY=?"
                ' The array order must match the placeholder order: the seven SET columns first,
                ' then OpnKey for the WHERE clause.
                For Each value As Object In New Object() {.VisitSlNo, .PatientNo, .DoctorCode, .IPOthrDiagnosis, .CVSlno, .TRSlno, .IPOthrInvestigation, .OpnKey}
                    sqlCom.Parameters.AddWithValue("?", ParamValue(value))
                Next

            End With

            sqlCom.CommandText = sqlStr
            ' The number of affected rows is not checked, so an OpnKey that matches no row still
            ' returns the DTO as if it had been updated.
            sqlCom.ExecuteNonQuery()

            If CloseConn Then
                _oleDbTrans.Commit()
                _sqlCon.Close()
            End If

            Return _ipConsultDto

        Catch ex As Exception
            ' As in Save, this rolls back the caller's transaction too when one was passed in.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Update Ipconsultation.", ex)
        Finally
            If CloseConn Then
                sqlCom.Dispose()
                _sqlCon.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the consultation row with the given key for the given patient, with the doctor's
    ''' name and speciality description converted by initcap. DoctorCode and IpDate take no part in
    ''' the filter. Inner joins to Doctor and Speciality drop any row whose doctor or speciality
    ''' code has no match.
    ''' </summary>
    Public Function GetIpVisits(ByVal PatientNo As String, ByVal DoctorCode As String, ByVal IpDate As Date, ByVal opnkey As String) As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon

            sqlStr = "  Select A.OPN_KEY, A.VSC_SLNO VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate,A.US_CODE UserCode,A.ENT_DATE EntryDate,initcap(B.DOC_NAME) Doctor,initcap(C.SPC_DESC) Speciality from  "
            sqlStr = sqlStr & " " & sClinicalUser & "ippatientconsult A,Doctor B,Speciality C where   "
            sqlStr = sqlStr & "A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE and "
            sqlStr = sqlStr & "  A.opn_key=?"
            ' The key arrives as a string and is bound as a parameter, unlike the concatenated
            ' numeric keys elsewhere.
            sqlCom.Parameters.AddWithValue("?", ParamValue(opnkey))
            sqlStr = sqlStr & " and A.PT_NO=? "
            sqlCom.Parameters.AddWithValue("?", ParamValue(PatientNo))

            sqlCom.CommandText = sqlStr
            Using sqlDtr = sqlCom.ExecuteReader()

                dt.Load(sqlDtr)
            End Using

            sqlCon.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists consultations for one admission (or for a patient when no IP number is given), newest
    ''' visit first. Each row carries the consulting doctor, the admitting doctor, salutation
    ''' aliases, the hospital description, the admit date and Y/N flags for cross and transfer
    ''' serials. Returns Nothing on failure.
    ''' </summary>
    Public Function GetIPAdmitList(ByVal InPatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal Ptno As String = "", Optional ByVal nOpnkey As Double = 0) As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon


            sqlStr = " SELECT IPPATIENTCONSULT.VSD_DATE, "
            sqlStr = sqlStr & "       IPPATIENTCONSULT.OPN_KEY, "
            sqlStr = sqlStr & "       IPPATIENTCONSULT.DO_CODE, "
            sqlStr = sqlStr & "       IPPATIENTCONSULT.PT_NO, "
            sqlStr = sqlStr & "       IPPATIENTCONSULT.VSC_SLNO, "
            sqlStr = sqlStr & "       INITCAP(DOCTOR.DOC_NAME) DOC_NAME, "
            ' DECODE yields 'N' when the serial is null and 'Y' otherwise, so callers get a flag
            ' instead of the serial itself.
            sqlStr = sqlStr & "       DECODE (CV_SLNO, NULL, 'N', 'Y') AS CROSSCONSULT, "
            sqlStr = sqlStr & "       DECODE (TR_SLNO, NULL, 'N', 'Y') AS TRANSFERCONSULT,INITCAP(MULTIHOSPITAL.MHC_DESC) MHC_DESC,IPD_DATE AdmitDate,nvl(SALUTATION.SAC_ALIAS,'Dr') SalAlias, "
            sqlStr = sqlStr & "       INITCAP(D.DOC_NAME) AdmitDName, NVL(S.SAC_ALIAS,'Dr') SalAli"
            sqlStr = sqlStr & "  FROM " & sClinicalUser & "IPPATIENTCONSULT IPPATIENTCONSULT, DOCTOR,MULTIHOSPITAL,ipadmiss,SALUTATION,Doctor D,SALUTATION S "
            sqlStr = sqlStr & " WHERE "
            ' The (+) outer join keeps doctors who have no salutation row; for them NVL in the
            ' select list turns the missing alias into 'Dr'.
            sqlStr = sqlStr & " IPPATIENTCONSULT.DO_CODE=DOCTOR.DO_CODE and DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) "


            ' A non-empty IP number, after trimming, takes priority over Ptno. An empty IP number
            ' with an empty Ptno still binds an empty patient filter.
            If InPatientNo <> "" Then
                sqlStr = sqlStr & " AND  IPPATIENTCONSULT.VSC_SLNO = ?  "
                sqlCom.Parameters.AddWithValue("?", ParamValue(InPatientNo.Trim))
            Else
                sqlStr = sqlStr & " AND  IPPATIENTCONSULT.PT_NO = ?  "
                sqlCom.Parameters.AddWithValue("?", ParamValue(Ptno))
            End If
            ' Inner join to the admission, so consultations with no matching admission are left
            ' out.
            sqlStr = sqlStr & " AND IPPATIENTCONSULT.VSC_SLNO = ipadmiss.ip_no"

            If DoCode <> "" Then
                sqlStr = sqlStr & " AND  IPPATIENTCONSULT.Do_Code = ?  "
                sqlCom.Parameters.AddWithValue("?", ParamValue(DoCode))
            End If

            ' nOpnkey is a Double concatenated into the text; only values above zero add the key
            ' filter.
            If nOpnkey > 0 Then
                sqlStr = sqlStr & " AND  IPPATIENTCONSULT.OPN_KEY = " & nOpnkey & "  "
            End If

            sqlStr = sqlStr & " AND  IPPATIENTCONSULT.IPC_MHCODE = MULTIHOSPITAL.MH_CODE  "

            ' Alias D is a second join to Doctor, for the admitting doctor on the admission, kept
            ' apart from the consulting doctor; S supplies that doctor's salutation, also
            ' outer-joined.
            sqlStr = sqlStr & " And Ipadmiss.Do_Code  =  D.Do_Code "
            sqlStr = sqlStr & " and D.Sa_Code = S.Sa_Code(+) "

            sqlStr = sqlStr & " ORDER BY IPPATIENTCONSULT.VSD_DATE DESC "

            sqlCom.CommandText = sqlStr
            Using sqlDtr = sqlCom.ExecuteReader()
                dt.Load(sqlDtr)
            End Using

            sqlCon.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a consultation can still be edited. It finds how many whole hours have
    ''' passed since a reference time, then compares that with the doctor's DataBlockHours setting.
    ''' The reference is tried from three tables in turn, and each later query runs only while no
    ''' usable value has been found. Any failure returns False.
    ''' </summary>
    Public Function IsEditable(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As Boolean
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim ipConsultDto As New IPConsultDto
        Dim doctorSettingsDto As New DoctorSettingsDto
        Dim sqlStr As String = ""
        Dim settingsDal As New SettingsDAL
        ' -1 means no reference time found yet. A computed negative value, such as a reference
        ' time later than sysdate, is treated the same way and lets the next source be tried.
        Dim setHours As Long = -1
        Try
            ' Settings are loaded before the connection is opened; if this throws, the catch
            ' returns False.
            doctorSettingsDto = settingsDal.GetDoctorSettings(DoctorCode)

            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon


            ' Oracle date subtraction gives days, so multiplying by 24 and flooring gives whole
            ' hours. For example, 1.6 days gives 38.4, which floors to 38 hours. A matching row
            ' whose approval date is null yields DBNull, which cannot convert to Long, so it ends
            ' in the catch and returns False.
            sqlStr = "Select floor((sysdate-APRVDDATE)*24) from " & sClinicalUser & "approvalrequest where  "
            sqlStr = sqlStr & " VSC_SLNO=? and  "
            sqlStr = sqlStr & "    PT_NO=? and  "
            sqlStr = sqlStr & "   DO_CODE=? "
            sqlCom.Parameters.AddWithValue("?", ParamValue(VisitSlNo))
            sqlCom.Parameters.AddWithValue("?", ParamValue(PatientNo))
            sqlCom.Parameters.AddWithValue("?", ParamValue(DoctorCode))

            sqlCom.CommandText = sqlStr
            Using sqlDtr = sqlCom.ExecuteReader()
                ' Only the first row is read; with several matching requests, which one comes
                ' first is up to the database.
                If sqlDtr.HasRows Then
                    sqlDtr.Read()

                    setHours = sqlDtr.GetValue(0)
                End If

            End Using
            If setHours < 0 Then
                ' Second source: the consultation's start date, or its entry date when the start
                ' date is null.
                sqlStr = " Select floor((sysdate-nvl(CONSULT_START_DATE,ENT_DATE))*24) from " & sClinicalUser & "ippatientconsult where  "
                sqlStr = sqlStr & "    VSC_SLNO=? and  "
                sqlStr = sqlStr & "    PT_NO=? and  "
                sqlStr = sqlStr & "   DO_CODE=? "
                ' Clear is needed because the three earlier parameters are still on the command;
                ' without it six values would be bound to three placeholders.
                sqlCom.Parameters.Clear()
                sqlCom.Parameters.AddWithValue("?", ParamValue(VisitSlNo))
                sqlCom.Parameters.AddWithValue("?", ParamValue(PatientNo))
                sqlCom.Parameters.AddWithValue("?", ParamValue(DoctorCode))

                sqlCom.CommandText = sqlStr
                Using sqlDtr = sqlCom.ExecuteReader()
                    If sqlDtr.HasRows Then
                        sqlDtr.Read()

                        setHours = sqlDtr.GetValue(0)
                    End If

                End Using

            End If

            If setHours < 0 Then
                ' Third source: the visit date in visitmast, reached through visitdetl, for
                ' outpatient-style visit rows keyed the same way.
                sqlStr = " Select floor((sysdate-B.VSD_DATE)*24) from visitdetl A,visitmast B where A.VSC_SLNO=B.VSC_SLNO  and "
                sqlStr = sqlStr & "  A.VSC_SLNO=? and  "
                sqlStr = sqlStr & "    A.PT_NO=? and  "
                sqlStr = sqlStr & "   A.DO_CODE=? "
                sqlCom.Parameters.Clear()
                sqlCom.Parameters.AddWithValue("?", ParamValue(VisitSlNo))
                sqlCom.Parameters.AddWithValue("?", ParamValue(PatientNo))
                sqlCom.Parameters.AddWithValue("?", ParamValue(DoctorCode))

                sqlCom.CommandText = sqlStr
                Using sqlDtr = sqlCom.ExecuteReader()
                    If sqlDtr.HasRows Then
                        sqlDtr.Read()

                        setHours = sqlDtr.GetValue(0)
                    End If

                End Using

            End If

            sqlCon.Close()

            ' No source found means not editable. Otherwise the edit is allowed while the elapsed
            ' hours are at most DataBlockHours. For example, a limit of 24 allows 24 hours and
            ' refuses 25.
            If setHours < 0 Then
                Return False
            Else
                If doctorSettingsDto.DataBlockHours >= setHours Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns doctor, date and speciality details for one serial, with the query chosen by Type.
    ''' Table names here carry no clinical-user prefix.
    ''' </summary>
    Public Function GetReferrenceTransferDetails(ByVal Slno As String, ByVal Type As String) As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon
            ' "CV" and "CVOP" share one query shape that differs in the cvc_IPOP value; "CV" also
            ' returns DoCode and Remarks. Any other Type leaves the command text empty, so
            ' ExecuteReader throws and the method returns Nothing.
            If Type = "CV" Then

                sqlStr = "select doctor.Doc_name Doctor,PATCROSSVISIT.cv_Date CDate,speciality.spc_desc SpecialityName,doctor.DO_CODE DoCode,visitreqmast.VRC_REMARKS Remarks,visitreqmast.VRD_DATE RequestedDate  "
                sqlStr = sqlStr & " From visitreqmast, PATCROSSVISIT, Doctor, Speciality"
                sqlStr = sqlStr & " Where visitreqmast.vsc_slno = PATCROSSVISIT.cv_slno"
                sqlStr = sqlStr & " and visitreqmast.VRC_REQBY=doctor.do_code"
                sqlStr = sqlStr & " and doctor.sp_code=speciality.sp_code"
                sqlStr = sqlStr & " and cvc_IPOP='I' "
                sqlStr = sqlStr & " and PATCROSSVISIT.cv_slno=?"
                sqlCom.Parameters.AddWithValue("?", ParamValue(Slno))
            ElseIf Type = "TR" Then
                sqlStr = "select doctor.Doc_name Doctor,TRD_date CDate,speciality.spc_desc SpecialityName  "
                sqlStr = sqlStr & " From IPADMISS,transferdoc, Doctor, Speciality"
                sqlStr = sqlStr & " Where ipadmiss.ip_no=transferdoc.ip_no "
                sqlStr = sqlStr & " and transferdoc.TR_NWDOCODE=doctor.do_code"
                sqlStr = sqlStr & " and doctor.sp_code=speciality.sp_code"
                ' Transfer rows for the serial come back newest first, joined to the doctor named
                ' in TR_NWDOCODE.
                sqlStr = sqlStr & " and transferdoc.tr_slno=? order by Trd_date desc"
                sqlCom.Parameters.AddWithValue("?", ParamValue(Slno))

            ElseIf Type = "CVOP" Then
                sqlStr = "select doctor.Doc_name Doctor,PATCROSSVISIT.cv_Date CDate,speciality.spc_desc SpecialityName,visitreqmast.VRD_DATE RequestedDate  "
                sqlStr = sqlStr & " From visitreqmast, PATCROSSVISIT, Doctor, Speciality"
                sqlStr = sqlStr & " Where visitreqmast.vsc_slno = PATCROSSVISIT.cv_slno"
                sqlStr = sqlStr & " and visitreqmast.VRC_REQBY=doctor.do_code"
                sqlStr = sqlStr & " and doctor.sp_code=speciality.sp_code"
                sqlStr = sqlStr & " and cvc_IPOP='O' "
                sqlStr = sqlStr & " and PATCROSSVISIT.cv_slno=?"
                sqlCom.Parameters.AddWithValue("?", ParamValue(Slno))
            End If

            sqlCom.CommandText = sqlStr
            Using sqlDtr = sqlCom.ExecuteReader()
                dt.Load(sqlDtr)
            End Using

            sqlCon.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns admission details for one IP number within the session's hospital. The outer joins
    ''' to BED and ROOMTYPE keep admissions that have no bed assigned. The connection is not closed
    ''' before returning, but the Dispose in Finally releases it.
    ''' </summary>
    Public Function GetIPAdmissDetails(ByVal VisitSlNo As String) As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon


            sqlStr = "SELECT IPADMISS.SC_CODE,IPADMISS.INS_SLNO,IPADMISS.IPD_DATE,IPADMISS.BD_CODE,BED.BDC_NO BEDNO,"
            ' The current class code on the admission wins; the room type's code is used only when
            ' that is null.
            sqlStr = sqlStr & " NVL(IPADMISS.IPC_CURRCCODE, ROOMTYPE.RC_CODE) As RC_CODE,"
            sqlStr = sqlStr & " IPD_VERIFIEDUPTO,NVL(IPC_DONOR,'N') ISDONOR FROM "
            sqlStr = sqlStr & "  IPADMISS,BED,ROOMTYPE WHERE "
            sqlStr = sqlStr & "   ipadmiss.bd_code=bed.bd_code(+)"
            sqlStr = sqlStr & " AND  roomtype.rt_code(+)=bed.rt_code"
            sqlStr = sqlStr & "  AND IPADMISS.IP_NO=?"
            sqlCom.Parameters.AddWithValue("?", ParamValue(VisitSlNo))

            sqlStr = sqlStr & "  AND IPADMISS.IPC_MHCODE = ? "
            ' The session key here is written "HoCode", while other methods read "hoCode".
            sqlCom.Parameters.AddWithValue("?", ParamValue(HttpContext.Current.Session("HoCode")))

            sqlCom.CommandText = sqlStr
            Using sqlDtr = sqlCom.ExecuteReader()
                dt.Load(sqlDtr)
            End Using

            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the database server's clock rather than the web server's, or Date.MinValue when the
    ''' query or the parse fails.
    ''' </summary>
    Public Function GetServerDatetime() As Date
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim dt As New DataTable
        Try


            Dim sqlStr As String = ""
            sClinicalUser = appSettings.GetClinicalUser()
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon


            ' Oracle's hh, mi and AM give a 12-hour time with a marker; ParseExact reads it back
            ' with hh, mm and tt. For example, 14:05:09 is returned as 02:05:09 PM and parsed back
            ' to 14:05:09. The parse expects the marker as AM or PM.
            sqlStr = "select to_char(sysdate,'dd/mm/yyyy hh:mi:ss AM') from dual "


            sqlCom.CommandText = sqlStr
            Dim objDatetime = sqlCom.ExecuteScalar

            sqlCon.Close()
            Return Date.ParseExact(CStr(objDatetime), "dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Date.MinValue
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists distinct active food categories, those with FCC_STATUS 'Y'. An optional word makes a
    ''' case-insensitive contains match by upper-casing both sides. A Nothing sWord throws on
    ''' .Length, and the method then returns Nothing.
    ''' </summary>
    Public Function GetFoodCategory(Optional ByVal sWord As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sClinicalUser = appSettings.GetClinicalUser()

            sqlCom.Connection = sqlCon

            sqlStr = " SELECT distinct FC_CODE,FCC_DESC from FOODCATEGORY WHERE "
            sqlStr = sqlStr & " FCC_STATUS = 'Y' "
            If sWord.Length > 0 Then
                sqlStr = sqlStr & " AND UPPER (FCC_DESC) LIKE ? "
                ' The wildcards are added in .NET, so "rice" is bound as "%RICE%"; any % or _
                ' typed by the user also acts as a wildcard.
                sqlCom.Parameters.AddWithValue("?", "%" & sWord.ToUpper & "%")
            End If


            sqlCom.CommandText = sqlStr
            Using sqlDtr = sqlCom.ExecuteReader()
                dt.Load(sqlDtr)
            End Using

            sqlCon.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stamps who viewed a rounds edit and when, in one committed transaction. Returns True even
    ''' when no row matched, and False on any failure.
    ''' </summary>
    Public Function saveRoundEditView(ByVal opnkey As String, ByVal ipno As String, ByVal dEditdate As DateTime) As Boolean

        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim sqlStr As String
        Dim tran As OleDb.OleDbTransaction
        Try

            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon
            sClinicalUser = appSettings.GetClinicalUser()
            tran = sqlCon.BeginTransaction
            sqlCom.Transaction = tran


            ' Placeholder order is the session user for the SET clause first, then ip_no in the
            ' WHERE clause, matching the two AddWithValue calls.
            sqlStr = "update " & sClinicalUser & "IPROUNDSEDIT set IEC_VIEWUSCODE=?, IED_VIEWDATE=sysdate "
            sqlCom.Parameters.AddWithValue("?", ParamValue(HttpContext.Current.Session("UserCode")))
            ' Val keeps the leading numeric part of opnkey, so "12abc" gives 12 and a non-numeric
            ' string gives 0. IED_EDTDATE must equal dEditdate to the second, since the literal
            ' carries a 24-hour time with seconds.
            sqlStr = sqlStr + " where opn_key=" & Val(opnkey) & " and ip_no=? and IED_EDTDATE=to_date('" & dEditdate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
            sqlCom.Parameters.AddWithValue("?", ParamValue(ipno))

            sqlCom.CommandText = sqlStr
            sqlCom.ExecuteNonQuery()

            tran.Commit()

            sqlCon.Close()
            Return True
        Catch ex As Exception
            ' tran is still Nothing if opening the connection failed, and the check skips the
            ' rollback in that case.
            If tran IsNot Nothing Then tran.Rollback()

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            sqlCom.Dispose()
            sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Sets the ipc_mlc flag on one admission, matched by both patient number and IP number.
    ''' Returns "S" after the statement runs, even if no row matched, and "F" on failure.
    ''' </summary>
    Public Function IPEMR_UpdateMLC(ByVal PTNO As String, ByVal IPNO As String, ByVal MLCFLAG As String) As String
        Dim appSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCom As New OleDbCommand
        Dim sqlStr As String
        Try


            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCom.Connection = sqlCon

            ' No transaction is used, so the update commits as soon as it runs.
            sqlStr = "update Ipadmiss set ipc_mlc=? where pt_no=? and ip_no=?"
            sqlCom.Parameters.AddWithValue("?", ParamValue(MLCFLAG))
            sqlCom.Parameters.AddWithValue("?", ParamValue(PTNO))
            sqlCom.Parameters.AddWithValue("?", ParamValue(IPNO))

            sqlCom.CommandText = sqlStr
            sqlCom.ExecuteNonQuery()
            ' Assigning to the function name sets the return value without leaving the method, so
            ' the Finally block still runs afterwards.
            IPEMR_UpdateMLC = "S"


        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            IPEMR_UpdateMLC = "F"
        Finally
            sqlCon.Dispose()
            sqlCom.Dispose()
        End Try
    End Function

End Class
