' Reads appointment, visit and fee data and changes appointment tokens for the API layer, using
' Oracle SQL through OleDb. Each method opens its own connection from the AppSettings connection
' string and binds values to positional "?" placeholders, so parameters must be added in the order
' the placeholders appear in the SQL text. Errors are not thrown to the caller: each method logs
' through SaveTextToFile and returns Nothing or False. The methods share no state and can be
' called in any order. Only SaveChangeToken writes, and it groups all of its statements in one
' transaction.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class AppointmentDAL


    ''' <summary>
    ''' Returns one table that merges advance bookings (AppType 'A') with walk-in visits that have
    ''' no booking (AppType 'D') for the given doctors, hospital and inclusive date range. Both
    ''' halves alias their columns to the same APBK_ names, so callers can treat every row alike. On
    ''' any failure the result is Nothing, not an empty table.
    ''' </summary>
    Function GetAppointmentAsDtForApi(ByVal sDoctorCode As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal sHospitalCode As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim lstusgr As New List(Of UserGroupDto)
        Dim appCanceldt As New DataTable
        Dim queryStr As String = ""
        Try
            Con.ConnectionString = ClsAppSettings.GetConnectionString
            Con.Open()
            ' sDoctorCode is a comma-separated list, and each code gets its own placeholder. For
            ' example, "D1,D2" becomes "?,?", and the loops further down bind D1 and D2 once for
            ' each half of the query. A null sDoctorCode throws here, inside the Try, so the
            ' method logs the error and returns Nothing.
            Dim doctorCodes As String() = sDoctorCode.Split(","c)
            sDoctorCode = String.Join(",", Enumerable.Repeat("?", doctorCodes.Length))
            Com.Connection = Con
            ' The first branch reads booking rows from ADVBOOKBLCK. PTD_DATETIME and
            ' PTD_TODATETIME are also turned into HHMM numbers, so 09:30 becomes 930, which makes
            ' slot times easy to compare as integers.
            queryStr = "   SELECT BK_SLNO APBK_SLNO, "
            queryStr += "         LH_CODE APBK_LOCALHOSPITALCODE, "
            queryStr += "         DO_CODE APBK_DOCTORCODE, "
            queryStr += "         PTD_DATE APBK_APPDATE, "
            queryStr += "         TO_CHAR (PTD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            queryStr += "         DON_TOKEN APBK_APPTOKEN, "
            queryStr += "         CS_CODE APBK_SESSIONCODE, "
            queryStr += "         PT_NO APBK_PTNO, "


            queryStr += "         PTD_DATETIME APBK_APPFROM, "
            queryStr += "         PTD_TODATETIME APBK_APPTO, "
            queryStr += "         TO_NUMBER (TO_CHAR (PTD_DATETIME, 'HH24MI')) APBK_APPNFROM, "
            queryStr += "         TO_NUMBER (TO_CHAR (PTD_TODATETIME, 'HH24MI')) APBK_APPNTO, "

            queryStr += "         MH_CODE APBK_APPHOSPITALCODE, "
            queryStr += "         SA_CODE APBK_PTSALUTATIONCODE, "
            queryStr += "         PTC_NAME APBK_PTNAME, "
            queryStr += "         PTC_ADD1 APBK_PTADDRESS, "
            queryStr += "         PTC_EMAIL APBK_PTEMAIL, "
            queryStr += "         PTC_MOBILE APBK_PTMOBILE, "
            queryStr += "         PTC_CONTACT APBK_PTPHONE, "
            queryStr += "         PTC_REMARKS APBK_APPREMARKS, "
            queryStr += "         DOD_EDDATE APBK_APPCREATEDON, "
            queryStr += "         US_CODE APBK_APPUSERCODE, "
            queryStr += "         NVL (PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            queryStr += "         NVL (PTC_CONFIRM, 'N') APBK_APPCONFIRM, "
            queryStr += "         NVL (ADC_CANCEL, 'N') APBK_APPCANCEL, "
            queryStr += "         ADV_CANCELREMARK APBK_APPCANCELREMARK, "
            queryStr += "         NVL (PTC_MARK, 'N') APBK_APPARRIVALMARK, "
            queryStr += "         ADV_FROM APBK_APPFROMMODULE, "
            queryStr += "         ADV_EDDATE EDITDATE, OPDC_CODE,'A' AppType, "
            ' A scalar subquery gives the patient type from PATIENT and falls back to 'NO' when
            ' the type is null or the patient row is missing.
            queryStr += "         (SELECT nvl(B.ptc_pttype,'NO') FROM PATIENT B WHERE B.PT_NO=ADVBOOKBLCK.PT_NO) pttype, "

            ' Finds the ward alias by following the booking's visit request to the inpatient
            ' admission, its bed and its nurse station. It is null unless that whole chain exists.
            queryStr += "(SELECT Nsc_Alias "
            queryStr += "FROM Nurstation, "
            queryStr += "  Bed, "
            queryStr += "  Ipadmiss, "
            queryStr += "  Visitreqmast "
            queryStr += "WHERE Nurstation.Ns_Code    =Bed.Ns_Code "
            queryStr += "AND Bed.Bd_Code             =Ipadmiss.Bd_Code "
            queryStr += "AND Visitreqmast.Vrc_Reqipno=Ipadmiss.Ip_No "
            queryStr += "AND Advbookblck.Vrq_Slno    =Visitreqmast.Vrq_Slno "
            queryStr += ")Nsc_Alias,"
            queryStr += " nvl(ADVBOOKBLCK.ADC_TELECONSULT,'N') ADC_TELECONSULT "

            queryStr += "    FROM ADVBOOKBLCK "
            queryStr += "   WHERE     DO_CODE IN (" & sDoctorCode & ")    "
            ' The dates are written into the SQL as dd/MM/yyyy with the invariant culture, so day
            ' and month order does not depend on the server culture. TRUNC drops the time part,
            ' which makes both ends of the range count as whole days.
            queryStr += "         AND TRUNC (PTD_DATE) BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            queryStr += "                                  AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            ' This is the hospital placeholder for the booking branch. It is bound right after
            ' that branch's doctor codes.
            queryStr += "         AND MH_CODE = ? "
            ' to avoid duplication of appointments
            queryStr += "         AND  NVL (PTC_STANDBY, 'N') ='N' "
            ' The second branch adds visits from VISITDETL. It must return the same number of
            ' columns, in the same order and with compatible types, as the first branch.
            queryStr += "UNION ALL "
            ' Visit rows get a negative serial built from the digits of VSC_SLNO after its first
            ' two characters, multiplied by -1. A visit whose serial ends in 123 therefore shows
            ' as -123, so it cannot collide with a positive booking serial.
            queryStr += " SELECT TO_NUMBER(SUBSTR(A.VSC_SLNO,3))*-1 APBK_SLNO, "
            ' The local hospital code comes from the HOSPITAL table, and this scalar subquery
            ' expects that table to hold a single row.
            queryStr += "         (SELECT HO_CODE FROM HOSPITAL) APBK_LOCALHOSPITALCODE, "
            queryStr += "         A.DO_CODE APBK_DOCTORCODE, "
            queryStr += "         A.VSD_DATE APBK_APPDATE, "
            queryStr += "         TO_CHAR (A.VSD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            queryStr += "         A.VSN_TOKEN APBK_APPTOKEN, "
            queryStr += "         A.CS_CODE APBK_SESSIONCODE, "
            queryStr += "         A.PT_NO APBK_PTNO, "
            queryStr += "         A.VSD_APPTIME APBK_APPFROM, "
            queryStr += "         A.VSD_TOAPPTIME APBK_APPTO, "
            queryStr += "         TO_NUMBER (TO_CHAR (A.VSD_APPTIME, 'HH24MI')) APBK_APPNFROM, "
            queryStr += "         TO_NUMBER (TO_CHAR (A.VSD_TOAPPTIME, 'HH24MI')) APBK_APPNTO, "
            queryStr += "         A.MH_CODE APBK_APPHOSPITALCODE, "
            queryStr += "         B.SA_CODE APBK_PTSALUTATIONCODE, "
            queryStr += "         B.PTC_PTNAME APBK_PTNAME, "
            queryStr += "         B.PTC_LOADD1 APBK_PTADDRESS, "
            queryStr += "         B.PTC_EMAIL APBK_PTEMAIL, "
            queryStr += "         B.PTC_MOBILE APBK_PTMOBILE, "
            queryStr += "         B.PTC_LOPHONE APBK_PTPHONE, "
            ' Visits have no booking workflow, so remarks, confirm, cancel, arrival and module
            ' take fixed values. A visit is always reported as arrived and never as cancelled.
            queryStr += "         'D-Visit'  APBK_APPREMARKS, "
            queryStr += "         C.VSD_EDDATE APBK_APPCREATEDON, "
            queryStr += "         A.US_CODE APBK_APPUSERCODE, "
            queryStr += "         NVL (A.PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            queryStr += "         'N' APBK_APPCONFIRM, "
            queryStr += "         'N' APBK_APPCANCEL, "
            queryStr += "         ' ' APBK_APPCANCELREMARK, "
            queryStr += "         'Y' APBK_APPARRIVALMARK, "
            queryStr += "         'OP'  APBK_APPFROMMODULE, "
            queryStr += "         A.VSD_EDDATE EDITDATE, A.VSC_OPDCODE OPDC_CODE,'D' AppType,  "
            ' UNION ALL takes its column names from the first branch, so this column reaches
            ' callers as Nsc_Alias and is always empty for visit rows.
            queryStr += "        nvl(B.ptc_pttype,'NO') pttype,'' NSC_DESC ,"
            queryStr += "nvl(A.VSC_TELECONSULT,'N') ADC_TELECONSULT"
            queryStr += "    FROM VISITDETL A, PATIENT B, VISITMAST C "
            queryStr += "   WHERE   A.PT_NO=B.PT_NO AND   "

            ' The hospital settings are read on every call. The appointment mode they hold decides
            ' whether the visit branch gets extra filters.
            Dim objSettingsDAL As New SettingsDAL
            Dim _hospitalSettingsDto As HospitalSettingsDto = objSettingsDAL.GetHospitalSettingsForApi()
            ' In doctor token allocation mode, only visits with tokens 301 to 750 that also have
            ' an appointment time are listed. Other visit tokens are left out of the result.
            If _hospitalSettingsDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.DoctorTokenAllocation Then
                queryStr += "           A.VSN_TOKEN BETWEEN 301 AND 750 AND "
                queryStr += "            A.VSD_APPTIME IS NOT NULL AND "
            End If
            queryStr += "           A.VSC_SLNO=C.VSC_SLNO AND "
            ' Cancelled visits are dropped, and a null cancel flag counts as not cancelled.
            queryStr += "           NVL(A.VSC_CANCEL,'N')='N' AND "
            queryStr += "          A.DO_CODE IN (" & sDoctorCode & ") "
            queryStr += "         AND TRUNC ( A.VSD_DATE) BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            ' Only visits with no booking serial are included, so a visit that came from a booking
            ' is represented by the booking branch, not here.
            queryStr += "                                  AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') AND A.BK_SLNO IS NULL "
            queryStr += "         AND A.MH_CODE = ?  "


            ' ORDER BY uses column positions: 4 is the appointment date, 9 the start time and 23
            ' the standby flag. Adding or removing a column before position 23 changes this sort.
            queryStr += " ORDER BY 4, 9, 23 "
            Com.CommandText = queryStr
            ' The binding order must follow the placeholders in the text: the booking doctors, the
            ' booking hospital, the visit doctors, then the visit hospital. A null hospital code
            ' is bound as an empty string.
            For Each doctorCode As String In doctorCodes
                Com.Parameters.AddWithValue("?", doctorCode)
            Next
            Com.Parameters.AddWithValue("?", If(sHospitalCode, ""))
            For Each doctorCode As String In doctorCodes
                Com.Parameters.AddWithValue("?", doctorCode)
            Next
            Com.Parameters.AddWithValue("?", If(sHospitalCode, ""))
            ' Loading the reader fills the table with the column names and types from the query.
            ' The Using block closes the reader before the connection is closed.
            Using sdr As OleDb.OleDbDataReader = Com.ExecuteReader
                appCanceldt.Load(sdr)
            End Using
            Con.Close()
            Return appCanceldt
        Catch ex As Exception
            ' The log line reads the current request's URL, so this method expects to run within
            ' an HTTP request.
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are disposed on both
            ' success and failure.
            Com.Dispose()
            Con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a one-row table with the booking's ADD_DATE as text, in the form dd-MM-yyyy followed
    ''' by the 24-hour time. Returns Nothing when no booking matches or when the query fails.
    ''' </summary>
    Public Function GetSysDate(ByVal sBokkingId As String, ByVal Hocode As String)
        Dim ClsAppSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Try
            Dim dt As New DataTable
            Dim sQuery As String = ""
            Con.ConnectionString = ClsAppSettings.GetConnectionString
            Con.Open()
            Com.Connection = Con
            sQuery = "select to_char(ADD_DATE,'dd-MM-yyyy hh24:mi:ss') ADD_DATE from advbookblck where  BK_SLNO=?"
            ' A null booking id is bound as an empty string, so it matches no row.
            Com.Parameters.AddWithValue("?", If(sBokkingId, ""))
            ' In VB, Nothing compares equal to "", so a null or empty Hocode skips the hospital
            ' filter and looks the booking up across all hospitals.
            If Hocode <> "" Then
                sQuery += " AND MH_CODE = ?"
                Com.Parameters.AddWithValue("?", Hocode)
            End If
            Com.CommandText = sQuery
            Using sdr As OleDb.OleDbDataReader = Com.ExecuteReader
                dt.Load(sdr)
            End Using
            Con.Close()
            ' An empty result is turned into Nothing, so callers must check for Nothing, not for
            ' zero rows.
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            Con.Dispose()
        End Try
    End Function

    ' Added for Tele Consultation
    Function GetTeleconsultFeesForPatient(ByVal HospitalCode As String, ByVal DoCode As String, ByVal SchemeCode As String) As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim com As New OleDbCommand
        Dim dt As New DataTable
        Dim strQry As String = ""

        Dim mCon As New ClassDbFunctions

        Try
            Dim sdr As OleDbDataReader
            cn.ConnectionString = clsAppSettings.GetConnectionString
            cn.Open()
            com.Connection = cn
            ' Returns the teleconsultation fee, with null fees read as 0. With no scheme, the fee
            ' comes from the doctor's active DOCTOR_MULTI row for the hospital. With a scheme, it
            ' comes from SCHEMEOPDOCFEE for that doctor, hospital and scheme. A Nothing SchemeCode
            ' equals "" in VB and takes the first path. When nothing matches, the table is empty,
            ' not Nothing.
            If SchemeCode = "" Then
                strQry = " SELECT nvl(DON_TELECONSULTFEE,0) " & _
               " as ConsultFee FROM DOCTOR_MULTI WHERE DO_CODE = ? and DOC_STATUS = 'Y' and MH_CODE = ? "
                com.Parameters.AddWithValue("?", If(DoCode, ""))
                com.Parameters.AddWithValue("?", If(HospitalCode, ""))
            Else
                strQry = " SELECT nvl(DON_SCTELECONFEE,0) as ConsultFee " & _
                " FROM SCHEMEOPDOCFEE WHERE DO_CODE = ? and DOC_MHCODE = ? and SC_CODE = ? "
                com.Parameters.AddWithValue("?", If(DoCode, ""))
                com.Parameters.AddWithValue("?", If(HospitalCode, ""))
                ' SchemeCode is bound as given, and only this branch uses it.
                com.Parameters.AddWithValue("?", SchemeCode)
            End If
            com.CommandText = strQry
            sdr = com.ExecuteReader
            Using sdr
                dt.Load(sdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' Unlike the other methods, this log entry passes no exception object and does not
            ' read the request URL.
            clsAppSettings.SaveTextToFile(Me.GetType().Name & " - Method Name : " & MethodBase.GetCurrentMethod().Name & _
                                      ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            com.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one visit shaped like a booking row, so it can be shown with the same fields as an
    ''' appointment. The visit is matched by its serial and hospital. Many booking-only fields are
    ''' filled with constants, and doctor, speciality, session and hospital names are added.
    ''' </summary>
    Public Function GetAppointmentVisitInfo(ByVal vscSlno As String, ByVal mhCode As String) As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim com As New OleDbCommand
        Dim dtAppBooksDto As New DataTable
        Dim strQry As String = ""

        Try
            cn.ConnectionString = clsAppSettings.GetConnectionString
            cn.Open()
            com.Connection = cn
            ' Doctor, Speciality, CSession and MultiHospital are inner joins, so a visit that is
            ' missing any of them returns no row. Patient and salutation use (+) outer joins, so a
            ' visit without a patient still appears, with its patient fields filled by the NVL
            ' defaults. The patient name is the salutation alias, two spaces, then the name.
            strQry = " SELECT A.BK_SLNO ApBk_SLNO," _
                      & "  A.MH_CODE ApBk_LocalHospitalCode," _
                      & "  A.DO_CODE ApBk_DoctorCode," _
                      & "  A.VSD_DATE ApBk_AppDate," _
                      & "  TO_CHAR(A.VSD_DATE,'dd/MM/yyyy') ApBk_CAppDate," _
                      & "  A.VSN_TOKEN ApBk_AppToken," _
                      & "  A.CS_CODE ApBk_SessionCode," _
                      & "  A.PT_NO ApBk_PtNo," _
                      & "  A.VSD_APPTIME ApBk_AppFrom," _
                      & "  A.VSD_TOAPPTIME ApBk_AppTo," _
                      & "  TO_NUMBER(TO_CHAR(A.VSD_APPTIME,'HH24MI')) ApBk_AppNFrom," _
                      & "  TO_NUMBER(TO_CHAR(A.VSD_TOAPPTIME,'HH24MI')) ApBk_AppNTo," _
                      & "  A.MH_CODE ApBk_AppHospitalCode," _
                      & "  H.SA_CODE ApBk_PtSalutationCode," _
                      & "  I.SAC_ALIAS" _
                      & "  || '  '" _
                      & "  || H.PTC_PTNAME ApBk_PtName," _
                      & "  NVL(H.PTC_LOADD1,' ') ApBk_PtAddress," _
                      & "  NVL(H.PTC_EMAIL,' ') ApBk_PtEmail," _
                      & "  NVL(H.PTC_MOBILE,'') ApBk_PtMobile," _
                      & "  NVL(H.PTC_LOPHONE,'') ApBk_PtPhone," _
                      & "                '' ApBk_AppRemarks," _
                      & "  A.VSD_DATE ApBk_AppCreatedOn," _
                      & "  A.US_CODE ApBk_AppUserCode," _
                      & "                'N' ApBk_AppStandBy," _
                      & "                'Y' ApBk_AppConfirm," _
                      & "                'N' ApBk_AppCancel," _
                      & "                '' ApBk_AppCancelRemark," _
                      & "                'Y' ApBk_AppArrivalMark," _
                      & "                'OP' ApBk_AppFromModule," _
                      & "  A.VSD_EDDATE EditDate ," _
                      & "  A.US_CODE CreatedUserCode ," _
                      & "  B.DOC_NAME DOC_NAME," _
                      & "  C.SPC_DESC ," _
                      & "  D.CSC_DESC," _
                      & "  E.MHC_DESC AppHospital," _
                      & "  E.MHC_DESC LocalHosiptal," _
                      & "  DECODE(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex," _
                      & "  H.PTD_DOB Dob," _
                      & "                '' OPDTypeCode," _
                      & "  A.VSD_APPTIME TIMESLOT," _
                      & "                '' APN_SERIALNO," _
                      & "                '' RPC_SLNO," _
                      & "  NVL(A.VSC_FEES,'N') ADC_CONSULTFEE," _
                       & "  TO_CHAR(A.VSD_APPTIME,'dd/MM/yyyy hh:mi:ss AM') AppnTime," _
                      & "  0 PUN_SLNO," _
                      & "  0 PPN_MEMBERSLNO," _
                      & "  (SELECT NVL(USC_NAME,'') FROM Users WHERE Users.US_CODE=A.US_CODE" _
                      & "  ) EditedBy," _
                      & "  (SELECT NVL(USC_NAME,'') FROM Users WHERE Users.US_CODE=A.US_CODE" _
                      & "  ) CreatedBy," _
                      & "  NVL(VSC_TELECONSULT,'N') ADC_TELECONSULT," _
                      & "  A.VSD_TELECONSULTSTART ADC_TELECONSULTID," _
                      & "  VSD_TELECONSULTSTART" _
                      & " FROM visitdetl A," _
                      & "  Doctor B," _
                      & "  Speciality C," _
                      & "  CSession D," _
                      & "  MultiHospital E," _
                      & "  Patient H," _
                      & "  salutation I" _
                      & " WHERE A.DO_CODE=B.DO_CODE" _
                      & " AND B.SP_CODE  =C.SP_CODE" _
                      & " AND A.CS_CODE  =D.CS_CODE" _
                      & " AND A.MH_CODE  =E.MH_CODE" _
                      & " AND A.CS_CODE  =D.CS_CODE" _
                      & " AND A.PT_NO    =H.PT_NO(+)" _
                      & " AND H.SA_CODE  =I.SA_CODE(+)"
            ' The hospital and visit serial filters come last, which makes their placeholders the
            ' only two in the statement.
            strQry = strQry & " AND A.MH_CODE  =?"
            strQry = strQry & " AND A.vsc_slno  =?"
            com.CommandText = strQry
            ' The bind order is hospital first, then visit serial, to match the placeholder order
            ' above. Null values are bound as empty strings and match no visit.
            com.Parameters.AddWithValue("?", If(mhCode, ""))
            com.Parameters.AddWithValue("?", If(vscSlno, ""))
            Using sdr As OleDb.OleDbDataReader = com.ExecuteReader
                dtAppBooksDto.Load(sdr)
            End Using
            cn.Close()
            Return dtAppBooksDto
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            com.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves a patient to a new token number on the visit record, the booking record, or both, and
    ''' writes an audit row. Returns True only when every statement succeeded and the transaction
    ''' committed. An update that matches no row is not an error, so True does not prove that a
    ''' record changed.
    ''' </summary>
    Public Function SaveChangeToken(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal tokenNo As String, ByVal ptNo As String, ByVal mhCode As String, ByVal vscslno As String, ByVal bkslno As Long, ByVal nCurToken As Integer) As Boolean
        Dim clsAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim com As New OleDbCommand
        Dim mCon As New ClassDbFunctions
        Dim Tran As OleDbTransaction
        Dim strQry As String = ""
        Dim retval As Boolean = False
        Try
            cn.ConnectionString = clsAppSettings.GetConnectionString
            cn.Open()
            com.Connection = cn
            ' All three statements share this transaction, so a failure in any of them undoes the
            ' token updates already made.
            Tran = cn.BeginTransaction
            com.Transaction = Tran
            ' The visit is updated only when a visit serial is supplied. A Nothing serial equals
            ' "" in VB and skips this step. The extra doctor and patient conditions keep the
            ' update limited to that doctor's visit for that patient.
            If vscslno <> "" Then
                strQry = "update visitdetl set VSN_TOKEN=? where vsc_slno=? and do_code=? and pt_no=?"
                com.CommandText = strQry
                ' The same command object is reused for each statement, so its parameters are
                ' cleared before each new set is bound.
                com.Parameters.Clear()
                com.Parameters.AddWithValue("?", tokenNo)
                com.Parameters.AddWithValue("?", vscslno)
                com.Parameters.AddWithValue("?", If(doCode, ""))
                com.Parameters.AddWithValue("?", If(ptNo, ""))
                com.ExecuteNonQuery()
            End If
            ' The booking is updated only for a positive booking serial, and only when its doctor
            ' and session also match.
            If bkslno > 0 Then
                strQry = "update advbookblck set DON_TOKEN=? where bk_slno=? and do_code=? and cs_code=?"
                com.CommandText = strQry
                com.Parameters.Clear()
                com.Parameters.AddWithValue("?", tokenNo)
                ' The serial is bound as text, matching how the other methods bind BK_SLNO.
                com.Parameters.AddWithValue("?", CStr(bkslno))
                com.Parameters.AddWithValue("?", If(doCode, ""))
                com.Parameters.AddWithValue("?", If(sessionCode, ""))
                com.ExecuteNonQuery()
            End If
            ' Create Applog Entry
            strQry = " INSERT INTO APPLOG ( "
            ' The audit row is always written, even when neither token update ran. It records the
            ' doctor code as the document number, the before and after token text, the patient,
            ' and the logged-in user.
            strQry += "   APC_MODULE, APD_DATE,  "
            strQry += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            strQry += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            strQry += "   PT_NO, US_CODE, APC_REASON,  "
            strQry += "   DA_CODE)  "
            strQry += "VALUES ("
            strQry += " 'WP', "
            strQry += " SYSDATE , "
            strQry += " ?, "
            strQry += " SYSDATE , "
            strQry += " 'Change Token', "
            strQry += " ?, "
            strQry += " 'M', "
            strQry += " ?, "
            strQry += " ?, "
            strQry += " ? , "
            strQry += " 'Token Change', "
            strQry += " ' ') "
            com.CommandText = strQry
            com.Parameters.Clear()
            com.Parameters.AddWithValue("?", If(doCode, ""))
            ' The before text combines both tokens. For example, a new token "12" with a current
            ' token 7 gives "Token:12- From 7".
            com.Parameters.AddWithValue("?", "Token:" & tokenNo & "- From " & nCurToken)
            com.Parameters.AddWithValue("?", If(tokenNo, ""))
            com.Parameters.AddWithValue("?", If(ptNo, ""))
            ' The user code comes from the web session. If the session holds no UserCode,
            ' Convert.ToString turns Nothing into an empty string.
            com.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            com.ExecuteNonQuery()
            ' The commit makes the updates and the audit row visible together, and True is
            ' returned only after it succeeds.
            Tran.Commit()
            Return True
        Catch ex As Exception
            ' The rollback discards every statement run so far in this call before the error is
            ' logged and False is returned.
            If Tran IsNot Nothing Then Tran.Rollback()
            clsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            com.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
