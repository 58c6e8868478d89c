' Data access for antenatal booking: it computes an expected delivery date, reads booking,
' visit-request and cancelled-request rows for a patient, creates or edits visit requests, changes
' a registration's status, and reads earlier antenatal course entries and a doctor's result
' descriptions. Each public method opens its own OleDb connection from AppSettings, builds Oracle
' SQL by concatenation with single quotes doubled, and disposes the command and connection in
' Finally. The hospital code and user code come from the ASP.NET session, so a live HttpContext
' with session is needed. Failures are written through AppSettings.SaveTextToFile, after which
' readers return Nothing and writers return False. No method depends on another's result; the only
' shared state is the field sClinicalUser, which each method sets from AppSettings before any use.
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports System.Exception
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class AntenatalDAL

#Region " OBRegistrationCurrent"

    ''' <summary>
    ''' Lets Oracle do the date arithmetic for the expected delivery date rather than computing it
    ''' in .NET, so it needs an open database round trip even though no table is read.
    ''' </summary>
    Public Function GetEDD(ByVal LMP As Date) As Date
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDr As OleDb.OleDbDataReader
        Dim GetEDDDate As Date
        Dim sqlStatement As String = ""
        Dim ClassDbFunctions As New ClassDbFunctions
        Try
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            oDbCommand.Connection = oConn
            ' LMP is sent as invariant dd/MM/yyyy text and parsed back with TO_DATE, then moved
            ' nine calendar months ahead and seven days added; an LMP of day 10 in month 1 becomes
            ' day 10 in month 10, then day 17. When LMP is the last day of its month, Oracle's
            ' ADD_MONTHS returns the last day of the target month before the seven days are added.
            sqlStatement = "select add_months(to_date('" & _
                LMP.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),9)+7 " & _
                " AddMonths from dual"
            oDbCommand.CommandText = sqlStatement
            ' ExecuteScalar returns an Object that VB converts to Date on assignment; a NULL
            ' result fails that conversion and lands in the Catch.
            GetEDDDate = oDbCommand.ExecuteScalar
            Return GetEDDDate
        Catch exp As Exception
            ' Every method in this class logs the same way: declaring type, method name, exception
            ' message and the current request's raw URL.
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' For a Date return type, Nothing becomes the default Date value (#12:00:00 AM#), the
            ' same value SaveOBBookingRequest treats as "no date" and writes as NULL.
            Return Nothing
        Finally
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's non-cancelled OB registration rows with lookup descriptions attached; an
    ''' empty table means no active registration, and Nothing means the query failed.
    ''' </summary>
    Public Function LoadOBBookingStatus(ByVal PatientNo As String) As DataTable
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDt As New DataTable
        Dim sqlStatement As String = ""
        Try
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            sClinicalUser = AppSetting.GetClinicalUser()
            oDbCommand.Connection = oConn
            sqlStatement = "SELECT OBC_SLNO,"
            sqlStatement = sqlStatement & "NVL(OBC_STATUS,'N') Status,OBC_COMMENTS,"
            sqlStatement = sqlStatement & "OBC_LOPHONE LPhone,NVL(obregistration.OBC_CANCEL,'N') OBC_CANCEL,"
            sqlStatement = sqlStatement & "OBC_MOBILE Mob,"
            sqlStatement = sqlStatement & "OBC_SPOUSEMOBILE SpMob,"
            ' Only 'P' and 'N' are mapped to text; any other stored value or NULL comes back as
            ' NULL in PatRh and SpRh.
            sqlStatement = sqlStatement & "DECODE (OBC_RHSTATUS,  'P', '+Ve',  'N', '-Ve') PatRh,"
            sqlStatement = sqlStatement & "DECODE (OBC_SPOUSERHSTATUS,  'P', '+Ve',  'N', '-Ve') SpRh,"
            ' Occupation and bloodgroup are each joined twice: the unaliased tables resolve the
            ' spouse codes, and oc1 and bg1 resolve the patient's own codes, as the WHERE clause
            ' pairs them.
            sqlStatement = sqlStatement & "bloodgroup.BGC_ALIAS SpBG,"
            sqlStatement = sqlStatement & "bg1.BGC_ALIAS PatBg,"
            sqlStatement = sqlStatement & "occupation.OCC_DESC SpOccu,"
            sqlStatement = sqlStatement & "oc1.OCC_DESC PatOccu,"
            sqlStatement = sqlStatement & "OBN_MARRIAGEAGE PatMAge,"
            sqlStatement = sqlStatement & "OBN_SPOUSEMARRIAGEAGE SpMAge,"
            sqlStatement = sqlStatement & "OBC_QUALIFICATION PAtQuali,"
            sqlStatement = sqlStatement & "OBC_SPOUSEQUALIFIATION SpQuali,"
            sqlStatement = sqlStatement & "RLC_DESC,"
            sqlStatement = sqlStatement & "obregistration.OBD_BOOKEDDT,"
            sqlStatement = sqlStatement & "obregistration.do_code,DOCTOR.DOC_NAME "
            sqlStatement = sqlStatement & "FROM obregistration,"
            sqlStatement = sqlStatement & "occupation,"
            sqlStatement = sqlStatement & "bloodgroup,"
            sqlStatement = sqlStatement & " occupation oc1,"
            sqlStatement = sqlStatement & " bloodgroup bg1,"
            sqlStatement = sqlStatement & " religion,DOCTOR "
            ' Oracle (+) outer joins keep the registration row when a lookup code is empty or
            ' unmatched; the looked-up columns are then NULL.
            sqlStatement = sqlStatement & " Where obregistration.OBC_SPOUSEOCCODE = OCCUPATION.OC_CODE(+) "
            sqlStatement = sqlStatement & " AND obregistration.OBC_SPOUSEBGCODE = BLOODGROUP.BG_CODE(+) "
            sqlStatement = sqlStatement & " AND obregistration.OBC_OCCODE = OC1.OC_CODE(+) "
            sqlStatement = sqlStatement & " AND obregistration.OBC_BGCODE = bg1.BG_CODE(+) "
            sqlStatement = sqlStatement & " AND obregistration.OBC_RLCODE = religion.RL_CODE(+) "
            sqlStatement = sqlStatement & " AND OBREGISTRATION.DO_CODE=DOCTOR.DO_CODE(+)"
            sqlStatement = sqlStatement & " AND obregistration.PT_NO = '" & Replace(PatientNo, "'", "''") & "' "
            ' A NULL cancel flag counts as not cancelled, so only rows explicitly flagged 'Y' are
            ' dropped.
            sqlStatement = sqlStatement & " AND NVL(obregistration.OBC_CANCEL,'N') = 'N'"
            oDbCommand.CommandText = sqlStatement
            ' Using closes the reader before the connection is closed, after DataTable.Load has
            ' copied every row.
            Using oDr = oDbCommand.ExecuteReader
                oDt.Load(oDr)
            End Using
            oConn.Close()
            Return oDt
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the patient's open visit requests of type 'P' in the session
    ''' hospital: not cancelled, not closed, and with OB status 'P'; NULL cancel and close flags
    ''' count as 'N', and a NULL OB status as 'N', so it is excluded.
    ''' </summary>
    Public Function LoadVisitStatus(ByVal PatientNo As String) As DataTable
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDt As New DataTable
        Dim sqlStatement As String = ""
        Try
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            sClinicalUser = AppSetting.GetClinicalUser()
            oDbCommand.Connection = oConn
            sqlStatement = "select * from visitreqmast where VSC_TYPE='P' and  NVL(VRC_CANCEL,'N')='N' "
            ' The hospital comes from Session("HOCODE"), so the same patient number yields
            ' different rows per hospital.
            sqlStatement = sqlStatement & " and pt_no='" & Replace(PatientNo, "'", "''") & "' and VRC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' "
            sqlStatement = sqlStatement & " and NVL(VSC_OBSTATUS,'N')='P' and NVL(VRC_CLOSE,'N')='N'"
            oDbCommand.CommandText = sqlStatement
            Using oDr = oDbCommand.ExecuteReader
                oDt.Load(oDr)
            End Using
            oConn.Close()
            Return oDt
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' With mode "E" (the default) it edits an existing request identified by vrqSlno; any other
    ''' mode inserts a new request with a generated serial. Both paths run inside one transaction
    ''' and return True once committed.
    ''' </summary>
    Public Function SaveOBBookingRequest(ByVal OBBookingdto As Core.OBBookingDTO, Optional ByVal mode As String = "E") As Boolean
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDbTransaction As OleDbTransaction
        Dim intRows As Integer = 0%
        Dim sqlStatement As String = ""
        Dim ivDocSlno As Integer = 0%
        Dim sVRQSlno As String = ""
        Try
            sClinicalUser = AppSetting.GetClinicalUser()
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            oDbCommand.Connection = oConn
            ' The transaction is begun before any statement and attached to the command; an
            ' exception skips Commit, and the connection is disposed in Finally.
            oDbTransaction = oConn.BeginTransaction
            oDbCommand.Transaction = oDbTransaction

            Dim dtIp As Date = Now
            Dim dtD As Date = dtIp.Date
            ' Right converts the year to text and keeps its last two characters, which are
            ' converted back to Integer, so a year ending in 24 gives 24.
            Dim sVal As Integer = Microsoft.VisualBasic.Right(dtD.Year, 2)
            ' Builds a serial of hospital code, two-digit year and "000001"; the update branch
            ' never reads it, and the insert branch overwrites it.
            sVRQSlno = HttpContext.Current.Session("hocode") & sVal & "000001"
            With OBBookingdto
                If mode = "E" Then
                    'Update Doctor 

                    sqlStatement = "UPDATE VISITREQMAST SET DO_CODE='" & Replace(.DoCode, "'", "''") & "',VRD_VISITDATE=TO_DATE('" & .Reqtodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sqlStatement = sqlStatement & " EDDATE=sysdate,us_code='" & Replace(CStr(HttpContext.Current.Session("usercode")), "'", "''") & "'"
                    ' Only the doctor, visit date, edit time and editing user change; if vrqSlno
                    ' matches no row the update affects nothing and the method still returns True.
                    sqlStatement = sqlStatement & " where VRQ_SLNO='" & Replace(.vrqSlno, "'", "''") & "'"
                    oDbCommand.CommandText = sqlStatement
                    oDbCommand.ExecuteNonQuery()
                Else
                    ' The database function gen_VisitReq_Slno receives the four-digit year and the
                    ' session hospital code and returns the next request serial.
                    sqlStatement = "select gen_VisitReq_Slno('" & Now.Date.Year & "','" & Replace(CStr(HttpContext.Current.Session("hocode")), "'", "''") & "') from Dual"
                    oDbCommand.CommandText = sqlStatement
                    Dim VrqSlnoResult As Object = oDbCommand.ExecuteScalar
                    ' A DBNull serial falls back to the first serial of the year for this
                    ' hospital, for example hospital code followed by 24 and 000001.
                    If Not IsDBNull(VrqSlnoResult) Then
                        sVRQSlno = VrqSlnoResult
                    Else
                        Dim dtIPD1 As Date = Now
                        Dim dtD1 As Date = dtIPD1.Date
                        Dim sVal1 As Integer = Microsoft.VisualBasic.Right(dtD1.Year, 2)
                        sVRQSlno = HttpContext.Current.Session("hocode") & sVal1 & "000001"
                    End If
                    sqlStatement = "INSERT INTO VISITREQMAST (VRQ_SLNO,VRD_DATE,PT_NO,DO_CODE,VRC_REQBY,"
                    sqlStatement = sqlStatement & " VRC_REMARKS, VSC_TYPE, VRD_VISITDATE, EDDATE, US_CODE, VRC_REQIPNO, VRC_MHCODE, VRD_LMPDATE, VRD_EDDDATE)"
                    ' Dates are written as invariant dd/MM/yyyy text and parsed with the matching
                    ' TO_DATE mask, so the server's date settings do not change the stored value.
                    sqlStatement = sqlStatement & " VALUES( '" & Replace(sVRQSlno, "'", "''") & "',TO_DATE('" & .ReqByDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sqlStatement = sqlStatement & "'" & Replace(.PatientNo, "'", "''") & "','" & Replace(.DoCode, "'", "''") & "','" & Replace(.ReqBydocode, "'", "''") & "','" & Replace(.Remarks, "'", "''") & "',"
                    sqlStatement = sqlStatement & " '" & Replace(.VSCType, "'", "''") & "',TO_DATE('" & .Reqtodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sqlStatement = sqlStatement & "SYSDATE,"
                    ' VRC_REQIPNO takes the DTO's VisitNo, and VRC_MHCODE takes the session
                    ' hospital so the request shows up in LoadVisitStatus and getCancelledRequests
                    ' for that hospital.
                    sqlStatement = sqlStatement & "'" & Replace(CStr(HttpContext.Current.Session("usercode")), "'", "''") & "', '" & Replace(CStr(.VisitNo), "'", "''") & "', '" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "', "
                    ' #12:00:00 AM# equals an unset Date, so an LMP or EDD never filled in is
                    ' stored as NULL rather than as year 1.
                    If .LMP <> #12:00:00 AM# Then
                        sqlStatement = sqlStatement & "TO_DATE('" & .LMP.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sqlStatement = sqlStatement & "NULL,"
                    End If
                    If .EDD <> #12:00:00 AM# Then
                        sqlStatement = sqlStatement & "TO_DATE('" & .EDD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    Else
                        sqlStatement = sqlStatement & "NULL"
                    End If
                    sqlStatement = sqlStatement & ")"
                    oDbCommand.CommandText = sqlStatement
                    oDbCommand.ExecuteNonQuery()
                End If
            End With
            ' Commit runs only after the single update or insert succeeds, so a failed statement
            ' never reaches it.
            oDbTransaction.Commit()
            oConn.Close()
            Return True
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return False
        Finally
            oDbCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's type 'P' visit requests in the session hospital that are finished in
    ''' some way, each with its request and registration flags defaulted to readable values.
    ''' </summary>
    Public Function getCancelledRequests(ByVal PatientNo As String) As DataTable
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDt As New DataTable
        Dim sqlStatement As String = ""
        Try
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            sClinicalUser = AppSetting.GetClinicalUser()
            oDbCommand.Connection = oConn
            sqlStatement = "SELECT visitreqmast.VRQ_SLNO,VRD_VISITDATE,"
            sqlStatement = sqlStatement & " NVL (VRC_CANCEL, 'N') ReqCancel,"
            sqlStatement = sqlStatement & " NVL (VSC_OBSTATUS, 'N') ReqStatus,"
            sqlStatement = sqlStatement & " NVL (VRC_CLOSE, 'N') Reqclose,"
            sqlStatement = sqlStatement & " NVL (OBC_CANCEL, 'N') RegCancel "
            ' The (+) join keeps requests that never got a registration; their RegCancel then
            ' defaults to 'N'.
            sqlStatement = sqlStatement & " FROM visitreqmast, obregistration WHERE visitreqmast.VRQ_SLNO = obregistration.VRQ_SLNO(+) "
            sqlStatement = sqlStatement & " AND VSC_TYPE = 'P' AND visitreqmast.pt_no = '" & Replace(PatientNo, "'", "''") & "' AND VRC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' "
            ' A row qualifies if its registration is cancelled, its request is cancelled, or it is
            ' closed with OB status 'P'. Here a NULL OB status counts as 'P', whereas
            ' LoadVisitStatus treats NULL as 'N', so a closed request with no status appears here
            ' but never among open visits.
            sqlStatement = sqlStatement & " AND  (NVL (OBC_CANCEL, 'N')='Y'  or  NVL (VRC_CANCEL, 'N')='Y' or ( NVL (VSC_OBSTATUS, 'P') ='P' and   "
            sqlStatement = sqlStatement & " NVL(VRC_CLOSE, 'N') ='Y'))"
            oDbCommand.CommandText = sqlStatement
            Using oDr = oDbCommand.ExecuteReader
                oDt.Load(oDr)
            End Using
            oConn.Close()
            Return oDt
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one OB registration with status 'H', recording who marked it, when, and the remarks;
    ''' it returns True even if no row matched OBCSlno.
    ''' </summary>
    Public Function CancelRegistration(ByVal OBCSlno As String, ByVal Remarks As String) As Boolean
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDbTransaction As OleDbTransaction
        Dim intRows As Integer = 0%
        Dim sqlStatement As String = ""
        Dim ivDocSlno As Integer = 0%
        Dim sVRQSlno As String = ""
        Try
            sClinicalUser = AppSetting.GetClinicalUser()
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            oDbCommand.Connection = oConn
            oDbTransaction = oConn.BeginTransaction
            oDbCommand.Transaction = oDbTransaction

            ' OBC_CANCEL is not changed, so the row still appears in LoadOBBookingStatus, now with
            ' Status 'H', and is not picked up by the registration-cancel test in
            ' getCancelledRequests.
            sqlStatement = "UPDATE obregistration SET OBC_STATUS='H',OBC_MARKUSCODE='" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "',"
            ' Remarks.Replace is called on the string itself, so a Nothing remark raises an
            ' exception, which is logged, and the method returns False.
            sqlStatement = sqlStatement & " OBD_MARKDT =sysdate,OBC_COMMENTS='" & Remarks.Replace("'", "''") & "' "
            sqlStatement = sqlStatement & " WHERE OBC_SLNO='" & Replace(OBCSlno, "'", "''") & "'"
            oDbCommand.CommandText = sqlStatement
            oDbCommand.ExecuteNonQuery()

            ' The transaction wraps a single update, so committing here only makes that one
            ' statement final.
            oDbTransaction.Commit()
            oConn.Close()
            Return True
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return False
        Finally
            oDbCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region

#Region " Previous course details Function "
    ''' <summary>
    ''' Returns the antenatal course entries of a patient's notes that share one starting key,
    ''' newest first, joining each course row to its notes row through OPN_KEY.
    ''' </summary>
    Public Function LoadPrevCourses(ByVal StartOPnkey As Integer, ByVal PatientNo As String) As DataTable
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDt As New DataTable
        Dim sqlStatement As String = ""
        Try
            oConn.ConnectionString = AppSetting.GetConnectionString()
            oConn.Open()
            sClinicalUser = AppSetting.GetClinicalUser()
            oDbCommand.Connection = oConn
            ' AC_DATE is selected twice: raw as ACDATE for sorting, and as dd/mm/yyyy text under
            ' its own name for display; AND_RETVISIT is likewise returned as text.
            sqlStatement = " select AC_DATE ACDATE,to_char(AC_DATE,'dd/mm/yyyy') AC_DATE,ANTENATALCOURSE.PT_NO,ANTENATALCOURSE.OPN_KEY,"
            sqlStatement = sqlStatement & "ANTENATALCOURSE.IP_NO,ANTENATALCOURSE.DO_CODE,AC_WEIGHT,AC_URINESUG,AC_SLNO,AC_SIGN,to_char(AND_RETVISIT,'dd/mm/yyyy') AND_RETVISIT,"
            sqlStatement = sqlStatement & "AC_PRESENTN,AC_ODEMAFT,AC_HRISK,AC_HB,AC_GESTAGEU,AC_GESTAGE,AC_FUNDALHT,AC_FH, AC_COMM,AC_BP,ACC_MHCODE,ACC_LIQUORSTATE,NOTES.ANN_STARTOPNKEY "
            ' Both table names are prefixed with the sClinicalUser value read from AppSettings
            ' just before.
            sqlStatement = sqlStatement & "FROM " & sClinicalUser & " ANTENATALNOTES_COURSE ANTENATALCOURSE," & sClinicalUser & " ANTENATALNOTES NOTES "
            sqlStatement = sqlStatement & " WHERE NOTES.ANN_STARTOPNKEY=" & StartOPnkey & ""
            sqlStatement = sqlStatement & " AND ANTENATALCOURSE.OPN_KEY=NOTES.OPN_KEY"
            ' Ordering by the raw ACDATE keeps true date order; ordering by the text column would
            ' sort by day first.
            sqlStatement = sqlStatement & " AND NOTES.PT_NO='" & Replace(PatientNo, "'", "''") & "' ORDER BY ACDATE DESC"
            oDbCommand.CommandText = sqlStatement
            Using oDr = oDbCommand.ExecuteReader
                oDt.Load(oDr)
            End Using
            oConn.Close()
            Return oDt
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one description per result row linked to the doctor, choosing which product text to
    ''' show from that doctor's pharmacy setting in the session hospital.
    ''' </summary>
    Public Function ObstetricsRemarks(ByVal DoCode As String) As DataTable
        Dim AppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDt As New DataTable
        Dim sqlStatement As String = ""
        Try
            oConn.ConnectionString = AppSetting.GetConnectionString()
            sClinicalUser = AppSetting.GetClinicalUser()
            oConn.Open()
            oDbCommand.Connection = oConn
            sqlStatement += " Select "
            ' PDC_PRINT wins when it is not NULL; otherwise the scalar subquery reads
            ' PSC_SHOWCPTDESC, and 'Y' selects pdc_cptdesc while anything else selects pdc_desc.
            ' No settings row yields NULL, which also selects pdc_desc; more than one row makes
            ' Oracle raise an error, so the method logs it and returns Nothing.
            sqlStatement += " NVL(PRODESCRIPTION.PDC_PRINT,( DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code='" & Replace(DoCode, "'", "''") & "'"
            sqlStatement += "  AND PHC_MHCODE ='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "'),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc))) pdc_desc"
            sqlStatement += " from drlabresult,prodescription"
            ' Every drlabresult row for the doctor produces one output row, so repeated product
            ' codes give repeated descriptions.
            sqlStatement += " where drlabresult.pd_code=prodescription.pd_code and drlabresult.DO_CODE='" & Replace(DoCode, "'", "''") & "'"
            oDbCommand.CommandText = sqlStatement
            Using oDr = oDbCommand.ExecuteReader
                oDt.Load(oDr)
            End Using

            oConn.Close()
            Return oDt
        Catch exp As Exception
            AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            ' Both disposals run on success and failure; the Close above is only reached on
            ' success.
            oDbCommand.Dispose() : oConn.Dispose()
        End Try
    End Function

#End Region

End Class
