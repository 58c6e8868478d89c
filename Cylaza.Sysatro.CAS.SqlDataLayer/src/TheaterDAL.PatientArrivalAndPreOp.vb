' Looks up an anesthetist fee and reads and updates theatre bookings (THEATBOOK) for the patient
' arrival and pre-operative stages, using OleDb with Oracle SQL (NVL, DECODE, SYSDATE, (+) outer
' joins). Every method opens its own connection from AppSettings.GetConnectionString and builds
' its SQL by concatenating strings, doubling single quotes in the values it inserts. It disposes
' the command and connection in Finally. Hospital scope comes from a MhCode argument or from the
' session value "HoCode". The read methods tie each booking's TD_CODE to a THDISPLAYSTATUS
' description, uppercased with spaces removed, and the two save methods move a booking to a new
' TD_CODE and record who made the change and when. Errors caught inside each Try are logged
' through SaveTextToFile and become a Nothing or fallback return instead of being rethrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.DataLayer
Imports System.Web

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns the SRN_AMOUNT for a surgery/anesthesia code pair in the session hospital. IPOP "I"
    ''' reads SURANESTH and needs all three codes. IPOP "O" reads OPSURANESTH and ignores rccode.
    ''' Len of an omitted or Nothing argument is 0, so a missing code skips its branch. For example,
    ''' srcode "s1", ancode "a2", IPOP "O" queries OPSURANESTH with SR_CODE='S1' and AN_CODE='A2'.
    ''' </summary>
    Public Function GetAnesthesiolegistFeeForIncentiveType(Optional ByVal srcode As String = "", Optional ByVal rccode As String = "", Optional ByVal ancode As String = "", Optional ByVal IPOP As String = "") As Double
        Dim objAppSettings As New AppSettings
        Dim objDBCommand As OleDb.OleDbCommand
        Dim objDBConn As New OleDb.OleDbConnection
        objDBCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSelectSql As String = ""
        Dim strFilterSql As String = ""
        Try
            objDBConn.ConnectionString = objAppSettings.GetConnectionString
            objDBConn.Open()
            ' Starts at 0 so that a query returning no row still gives 0: ExecuteScalar then
            ' yields Nothing, and converting Nothing to Double gives 0.
            Dim AnesthesiolegistFee As Double = 0.0
            objDBCommand.Connection = objDBConn

            ' And evaluates every operand. This causes no error here because Len accepts Nothing.
            ' Code values are trimmed and uppercased before comparison, so " ab " matches the
            ' stored code AB.
            If Len(srcode) > 0 And Len(rccode) > 0 And Len(ancode) > 0 And IPOP = "I" Then
                ' NVL turns a null amount into 0, so a matching row with no amount returns 0
                ' instead of DBNull, which could not be converted to Double.
                strSelectSql = "SELECT NVL(SRN_AMOUNT,0) SURGEONCHARGEFRMSETTINGS "
                strSelectSql &= "FROM SURANESTH "
                strSelectSql &= "WHERE SR_CODE='" & Replace(UCase(Trim(srcode)), "'", "''") & "' "
                strSelectSql &= "AND AN_CODE  ='" & Replace(UCase(Trim(ancode)), "'", "''") & "' "
                strSelectSql &= "AND RC_CODE  ='" & Replace(UCase(Trim(rccode)), "'", "''") & "' "
                ' The hospital code is read from the ASP.NET session, so this method depends on an
                ' active HttpContext with "HoCode" set.
                strSelectSql &= "AND SRC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            ElseIf Len(srcode) > 0 And Len(ancode) > 0 And IPOP = "O" Then
                ' The alias differs from the inpatient branch, but ExecuteScalar reads only the
                ' first column of the first row, so the alias has no effect on the result.
                strSelectSql = "SELECT NVL(SRN_AMOUNT,0) AnesthesiolegistFee "
                strSelectSql &= "FROM OPSURANESTH "
                strSelectSql &= "WHERE SR_CODE='" & Replace(UCase(Trim(srcode)), "'", "''") & "' "
                strSelectSql &= "AND AN_CODE  ='" & Replace(UCase(Trim(ancode)), "'", "''") & "' "
                strSelectSql &= "AND SRC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "


            End If

            ' If neither branch matched, the command text is still empty. The execution then
            ' fails, and the Catch block returns Nothing.
            objDBCommand.CommandText = strSelectSql
            ' Converts the scalar Object implicitly to Double. When several rows match, only the
            ' first row the database returns is used.
            AnesthesiolegistFee = objDBCommand.ExecuteScalar()
            objDBConn.Close()
            Return AnesthesiolegistFee
        Catch ex As Exception

            ' Logs the class and method names, the exception message and the requesting URL.
            ' HttpContext.Current must be non-null here as well, or the logging itself throws.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing returned from a Double function arrives as 0, so callers cannot tell a
            ' failure apart from a zero fee.
            Return Nothing
        Finally
            objDBCommand.Dispose()
            objDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the theatre patient board for one hospital. It combines current inpatients with
    ''' outpatients whose visit falls between yesterday 00:00 and today 23:59:59, and attaches each
    ''' row's booking and normalized status description. ShowAll keeps patients without a theatre
    ''' booking. filter is raw SQL appended with AND to the final WHERE clause. It may refer to
    ''' PATDETAILS or DISPLAYSTAUS columns, such as TDC_DESC or TYP.
    ''' </summary>
    Public Function GetPatientList(ByVal filter As String, ByVal MhCode As String, Optional ByVal ShowAll As Boolean = False) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDBCommand As OleDb.OleDbCommand
        Dim objDBConn As New OleDb.OleDbConnection
        objDBCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            objDBConn.ConnectionString = objAppSettings.GetConnectionString
            objDBConn.Open()
            objDBCommand.Connection = objDBConn
            ' The whole WITH query is wrapped in SELECT * FROM (...), so the appended filter
            ' applies after the two named subqueries are joined.
            strSql = " SELECT * "

            strSql += "  FROM (WITH PATDETAILS "


            ' The first half of the union covers admitted patients. Its column list must match the
            ' outpatient half in count and order, because UNION ALL combines by position. That is
            ' why fields that do not apply are filled with '' or NULL.
            strSql += "             AS (SELECT IPADMISS.IP_NO, "
            strSql += "                        IPADMISS.PT_NO, "
            strSql += "                        IPADMISS.DO_CODE DOCODE, "
            strSql += "                        IPADMISS.IPD_DATE, "
            strSql += "                        INITCAP (IPADMISS.PTC_PTNAME) PTC_PTNAME, "
            strSql += "                        NURSTATION.NSC_ALIAS, "
            strSql += "                        NURSTATION.NSC_DESC, "
            strSql += "                        IPADMISS.PTN_YEARAGE, "
            strSql += "                        IPADMISS.PTN_MONTHAGE, "
            strSql += "                        IPADMISS.PTN_DAYAGE, "
            strSql += "                        IPADMISS.PTC_SEX, "
            strSql += "                        IPADMISS.PTD_DOB, "
            strSql += "                        BED.BDC_NO, "
            strSql += "                        ADMNREASON.RSC_DESC, "
            strSql += "                        INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
            strSql += "                        IPADMISS.IPC_STATUS, "
            strSql += "                        INITCAP (IPADMISS.PTC_LANGUAGE) PTC_LANGUAGE, "
            strSql += "                        IPADMISS.PTC_CARETYPE, "
            strSql += "                        NULL TRD_DATE, "
            strSql += "                        '' CVC_CLOSE, "
            strSql += "                        '' CV_SLNO, "
            strSql += "                        '' TR_SLNO, "
            strSql += "                        PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO, "
            strSql += "                        INITCAP (PATIENT.PTC_NATIONALITY) PTC_NATIONALITY, "
            strSql += "                        IPADMISS.INS_SLNO, "
            strSql += "                        IPADMISS.SC_CODE, "
            strSql += "                        DOC_NAME, "
            ' INFECTSTATUS returns 'CN' when the patient's PAT_DIS_STATUS row of type CN has
            ' status 'Y'. Failing that, it returns 'VL' for a VL row with 'Y'. A missing row is
            ' treated as 'N' by NVL and yields 'N'. Any other VL status value falls through both
            ' DECODEs to null.
            strSql += "                        DECODE ( "
            strSql += "                           NVL ( "
            strSql += "                              (SELECT PDC_STATUS "
            strSql += "                                 FROM PAT_DIS_STATUS "
            strSql += "                                WHERE PDC_DISTYPE = 'CN' "
            strSql += "                                      AND PAT_DIS_STATUS.PT_NO = "
            strSql += "                                             IPADMISS.PT_NO), "
            strSql += "                              'N'), "
            strSql += "                           'Y', 'CN', "
            strSql += "                           DECODE ( "
            strSql += "                              NVL ( "
            strSql += "                                 (SELECT PDC_STATUS "
            strSql += "                                    FROM PAT_DIS_STATUS "
            strSql += "                                   WHERE PDC_DISTYPE = 'VL' "
            strSql += "                                         AND PAT_DIS_STATUS.PT_NO = "
            strSql += "                                                IPADMISS.PT_NO), "
            strSql += "                                 'N'), "
            strSql += "                              'Y', 'VL', "
            strSql += "                              'N', 'N')) "
            strSql += "                           INFECTSTATUS, "
            strSql += "                        NVL (PATIENT.PTC_PTTYPE, 'NO') PTTYPE, "
            ' SHORTNAME joins up to three letters of each name part, so first "John", middle null
            ' and last "Smith" give "JohSmi". Only when all three parts are null does it fall back
            ' to the full name: INITCAP gives "John Smith", and removing lowercase letters and
            ' spaces leaves "JS".
            strSql += "                        NVL ( "
            strSql += "                              SUBSTR (PATIENT.FIRSTNAME, 1, 3) "
            strSql += "                           || SUBSTR (PATIENT.MIDDLENAME, 1, 3) "
            strSql += "                           || SUBSTR (PATIENT.LASTNAME, 1, 3), "
            strSql += "                           REGEXP_REPLACE (INITCAP (PATIENT.PTC_PTNAME), "
            strSql += "                                           '([[:lower:]]| )')) "
            strSql += "                           SHORTNAME, "
            strSql += "                        THEATBOOK.TB_SLNO, "
            strSql += "                        THEATBOOK.TH_CODE, "
            strSql += "                        THEATBOOK.TD_CODE, "
            ' TYP marks the source of the row: 'I' for admissions and 'O' for outpatient visits.
            ' Callers can filter on it.
            strSql += "                        'I' TYP "
            strSql += "                   FROM IPADMISS, "
            strSql += "                        PATIENT, "
            strSql += "                        SALUTATION, "
            strSql += "                        ADMNREASON, "
            strSql += "                        BED, "
            strSql += "                        NURSTATION, "
            strSql += "                        DOCTOR, "
            strSql += "                        THEATBOOK, "
            strSql += "                        SURMAST "
            strSql += "                  WHERE     IPADMISS.PT_NO = PATIENT.PT_NO "
            strSql += "                        AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
            strSql += "                        AND IPADMISS.RS_CODE = ADMNREASON.RS_CODE "
            strSql += "                        AND IPADMISS.BD_CODE = BED.BD_CODE "
            strSql += "                        AND BED.NS_CODE = NURSTATION.NS_CODE "
            ' Restricts rows to patients with a salutation, admission reason, bed, nursing station
            ' and doctor, because these are inner joins.
            strSql += "                        AND IPADMISS.DO_CODE = DOCTOR.DO_CODE "

            ' With ShowAll, the (+) marks make THEATBOOK optional, so admitted patients without a
            ' booking appear with null booking columns. Without it, only booked patients are
            ' returned.
            If ShowAll Then
                strSql += "                        AND THEATBOOK.IP_NO(+) = IPADMISS.IP_NO "
                strSql += "                        AND THEATBOOK.PT_NO(+) = IPADMISS.PT_NO "
            Else
                strSql += "                        AND THEATBOOK.IP_NO = IPADMISS.IP_NO "
                strSql += "                        AND THEATBOOK.PT_NO = IPADMISS.PT_NO "
            End If
            strSql += "                        AND THEATBOOK.SR_CODE = SURMAST.SR_CODE(+) "
            ' IPD_DISC IS NULL keeps only patients not yet discharged. Together with IPC_STATUS IS
            ' NULL below, this limits the list to active admissions.
            strSql += "                        AND IPD_DISC IS NULL  AND IPADMISS.IPC_MHCODE = THEATBOOK.TBC_MHCODE(+) "
            strSql += "                        AND IPADMISS.IPC_MHCODE = '" & Replace(MhCode, "'", "''") & "' "
            strSql += "                        AND IPC_STATUS IS NULL "
            ' The outpatient half has no admission, so IP_NO is '' and the visit date takes the
            ' place of the admission date in column 4.
            strSql += "                 UNION ALL "
            strSql += "                 SELECT '' IP_NO, "
            strSql += "                        PATIENT.PT_NO, "
            strSql += "                        VISITDETL.DO_CODE DOCODE, "
            strSql += "                        VISITMAST.VSD_DATE, "
            strSql += "                        INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            strSql += "                        '' NSC_ALIAS, "
            strSql += "                        '' NSC_DESC, "
            strSql += "                        PATIENT.PTN_YEARAGE, "
            strSql += "                        PATIENT.PTN_MONTHAGE, "
            strSql += "                        PATIENT.PTN_DAYAGE, "
            strSql += "                        PATIENT.PTC_SEX, "
            strSql += "                        PATIENT.PTD_DOB, "
            strSql += "                        '' BDC_NO, "
            strSql += "                        '' RSC_DESC, "
            strSql += "                        INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
            strSql += "                        '' IPC_STATUS, "
            strSql += "                        '' PTC_LANGUAGE, "
            strSql += "                        '' PTC_CARETYPE, "
            strSql += "                        NULL TRD_DATE, "
            strSql += "                        '' CVC_CLOSE, "
            strSql += "                        '' CV_SLNO, "
            strSql += "                        '' TR_SLNO, "
            strSql += "                        PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO, "
            strSql += "                        INITCAP (PATIENT.PTC_NATIONALITY) PTC_NATIONALITY, "
            strSql += "                        VISITMAST.INS_SLNO, "
            strSql += "                        VISITMAST.SC_CODE, "
            strSql += "                        DOC_NAME, "
            strSql += "                        DECODE ( "
            strSql += "                           NVL ( "
            strSql += "                              (SELECT PDC_STATUS "
            strSql += "                                 FROM PAT_DIS_STATUS "
            strSql += "                                WHERE PDC_DISTYPE = 'CN' "
            strSql += "                                      AND PAT_DIS_STATUS.PT_NO = "
            strSql += "                                             PATIENT.PT_NO), "
            strSql += "                              'N'), "
            strSql += "                           'Y', 'CN', "
            strSql += "                           DECODE ( "
            strSql += "                              NVL ( "
            strSql += "                                 (SELECT PDC_STATUS "
            strSql += "                                    FROM PAT_DIS_STATUS "
            strSql += "                                   WHERE PDC_DISTYPE = 'VL' "
            strSql += "                                         AND PAT_DIS_STATUS.PT_NO = "
            strSql += "                                                PATIENT.PT_NO), "
            strSql += "                                 'N'), "
            strSql += "                              'Y', 'VL', "
            strSql += "                              'N', 'N')) "
            strSql += "                           INFECTSTATUS, "
            strSql += "                        NVL (PATIENT.PTC_PTTYPE, 'NO') PTTYPE, "
            strSql += "                        NVL ( "
            strSql += "                              SUBSTR (PATIENT.FIRSTNAME, 1, 3) "
            strSql += "                           || SUBSTR (PATIENT.MIDDLENAME, 1, 3) "
            strSql += "                           || SUBSTR (PATIENT.LASTNAME, 1, 3), "
            strSql += "                           REGEXP_REPLACE (INITCAP (PATIENT.PTC_PTNAME), "
            strSql += "                                           '([[:lower:]]| )')) "
            strSql += "                           SHORTNAME, "
            strSql += "                        THEATBOOK.TB_SLNO, "
            strSql += "                        THEATBOOK.TH_CODE, "
            strSql += "                        THEATBOOK.TD_CODE, "
            strSql += "                        'O' TYP "
            strSql += "                   FROM VISITMAST, "
            strSql += "                        VISITDETL, "
            strSql += "                        PATIENT, "
            strSql += "                        SALUTATION, "
            strSql += "                        DOCTOR, "
            strSql += "                        THEATBOOK, "
            strSql += "                        SURMAST "
            strSql += "                  WHERE VISITMAST.VSC_SLNO = VISITDETL.VSC_SLNO "
            ' The window runs from the start of yesterday to the end of today, as judged by the
            ' database clock (SYSDATE). For example, on the 10th it covers visits from the 9th
            ' 00:00:00 to the 10th 23:59:59.
            strSql += "                        AND VISITMAST.VSD_DATE >= "
            strSql += "                               TO_DATE ( "
            strSql += "                                     TO_CHAR (SYSDATE - 1, 'dd/MM/yyyy') "
            strSql += "                                  || ' ' "
            strSql += "                                  || '00:00:00', "
            strSql += "                                  'dd/MM/yyyy hh24:mi:ss') "
            strSql += "                        AND VISITMAST.VSD_DATE <= "
            strSql += "                               TO_DATE ( "
            strSql += "                                     TO_CHAR (SYSDATE, 'dd/MM/yyyy') "
            strSql += "                                  || ' ' "
            strSql += "                                  || ' 23:59:59', "
            strSql += "                                  'dd/MM/yyyy hh24:mi:ss') "
            strSql += "                        AND VISITMAST.PT_NO = PATIENT.PT_NO "
            strSql += "                        AND PATIENT.SA_CODE = SALUTATION.SA_CODE "
            strSql += "                        AND VISITDETL.DO_CODE = DOCTOR.DO_CODE "
            ' This mirrors the inpatient branch. ShowAll makes the THEATBOOK join optional, so any
            ' outpatient in the date window appears even without a booking.
            If ShowAll Then
                strSql += "                        AND THEATBOOK.PT_NO(+) = PATIENT.PT_NO "
            Else
                strSql += "                        AND THEATBOOK.PT_NO = PATIENT.PT_NO "
            End If
            ' Keeps only bookings with no IP_NO, which stops an admitted patient's booking from
            ' being repeated under an outpatient visit. With the outer join, rows with no booking
            ' at all also pass, because IP_NO is then null.
            strSql += "                        AND THEATBOOK.IP_NO IS NULL "
            strSql += "                        AND THEATBOOK.SR_CODE = SURMAST.SR_CODE(+)  AND  VISITMAST.MH_CODE  = THEATBOOK.TBC_MHCODE(+) "
            strSql += "                        AND VISITMAST.MH_CODE = '" & Replace(MhCode, "'", "''") & "' "
            ' Sorts by the fourth column, the admission or visit date, newest first.
            strSql += "                 ORDER BY 4 DESC), "
            strSql += "             DISPLAYSTAUS "
            ' Normalizes status descriptions by uppercasing them and removing spaces. For example,
            ' "Pre Op" becomes "PREOP", the same form that GetIP_INPatientList compares against.
            strSql += "             AS (SELECT UPPER (REPLACE (TDC_DESC, CHR (32), '')) TDC_DESC, "
            strSql += "                        TD_CODE "
            strSql += "                   FROM THDISPLAYSTATUS) "
            strSql += "        SELECT PATDETAILS.*, DISPLAYSTAUS.TDC_DESC "
            strSql += "          FROM PATDETAILS, DISPLAYSTAUS "
            ' The outer join keeps patients whose booking has no status, or who have no booking at
            ' all. Their TDC_DESC is null.
            strSql += "         WHERE PATDETAILS.TD_CODE = DISPLAYSTAUS.TD_CODE(+)          "
            If filter.Trim.Length > 0 Then
                strSql += " AND " & filter
            End If
            strSql += "         ) "
            objDBCommand.CommandText = strSql
            Using objDataReader As OleDbDataReader = objDBCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objDBConn.Close()
            ' An empty result is returned as Nothing rather than as an empty table, so callers
            ' must check for Nothing before using the result.
            If Not IsNothing(dt) And dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Closing a connection that is already closed does nothing, so this runs on both the
            ' success and the error path.
            objDBConn.Close()
            objDBCommand.Dispose()
            objDBConn.Dispose()
            objAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every theatre display status as TDC_DESC (uppercase, spaces removed) with its
    ''' TD_CODE. _filter is appended directly after the table name, so it must begin with WHERE or
    ''' ORDER BY. Unlike GetPatientList, this method returns an empty table when there are no rows.
    ''' </summary>
    Public Function GetTheatreStatus(Optional ByVal _filter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDBCommand As OleDb.OleDbCommand
        Dim objDBConn As New OleDb.OleDbConnection
        objDBCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            objDBConn.ConnectionString = objAppSettings.GetConnectionString
            objDBConn.Open()
            objDBCommand.Connection = objDBConn
            strSql = " SELECT UPPER(REPLACE(TDC_DESC, CHR(32), ''))TDC_DESC,TD_CODE  FROM  THDISPLAYSTATUS  "
            strSql += _filter
            objDBCommand.CommandText = strSql
            Using objDataReader As OleDbDataReader = objDBCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objDBConn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDBConn.Close()
            objDBCommand.Dispose()
            objDBConn.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Records arrival for each booking in ParamData under one transaction. Each dictionary must
    ''' hold "BookingSlno" and "ShortName". The method returns True if at least one booking was
    ''' updated, and False if none was. The return type is undeclared, so the result is an Object,
    ''' which becomes Nothing on error.
    ''' </summary>
    Public Function SavePatientArrival(ByVal ParamData As List(Of Dictionary(Of String, String)), ByVal status As String, ByVal MhCode As String)
        Dim objAppSettings As New AppSettings
        Dim objDBConn As New OleDb.OleDbConnection
        Dim objDBCommand As New OleDb.OleDbCommand
        Dim dr As OleDb.OleDbDataReader
        Dim objDBTran As OleDb.OleDbTransaction
        Dim objParam As Dictionary(Of String, String)
        Dim dtPTDet As New DataTable
        Dim strSql As String = ""
        Dim intValue As Integer
        Dim Arr As ArrayList
        Try
            objDBConn.ConnectionString = objAppSettings.GetConnectionString
            objDBConn.Open()
            objDBCommand.Connection = objDBConn
            ' One transaction spans every booking, so an exception on any item rolls back the
            ' updates already made for earlier items.
            objDBTran = objDBConn.BeginTransaction
            objDBCommand.Transaction = objDBTran
            Arr = New ArrayList
            For Each objParam In ParamData
                ' Reads the booking within the given hospital. A missing "BookingSlno" key throws
                ' KeyNotFoundException, which sends the whole batch to the Catch block.
                strSql = "SELECT TB_SLNO,TBC_ARRIVEDBY FROM THEATBOOK WHERE TB_SLNO='" & Replace(objParam("BookingSlno"), "'", "''") & "' AND TBC_MHCODE='" & Replace(MhCode, "'", "''") & "' "
                objDBCommand.CommandText = strSql
                ' The same DataTable is reused for each item, so it is cleared first to stop rows
                ' from the previous booking from being read as this one's.
                dtPTDet.Clear()
                dr = objDBCommand.ExecuteReader
                Using dr
                    dtPTDet.Load(dr)
                End Using
                If (dtPTDet.Rows.Count > 0) Then
                    ' Arrival is recorded only once. A booking that already has TBC_ARRIVEDBY is
                    ' skipped, so repeated submissions neither overwrite the arrival time nor
                    ' change the status.
                    If IsDBNull(dtPTDet.Rows(0)("TBC_ARRIVEDBY")) Then
                        ' Sets the arrival time and TBD_EDDDATE to the database clock. It stamps
                        ' the session user as the arriving user and moves the booking to the
                        ' caller's status code.
                        strSql = " UPDATE THEATBOOK SET TBD_ARRIVEDON= SYSDATE,TBD_EDDDATE= SYSDATE, "
                        strSql += " TBC_ARRIVEDBY    ='" & Replace(CStr(System.Web.HttpContext.Current.Session("usercode")), "'", "''") & "',"
                        strSql += "  TD_CODE  ='" & Replace(status, "'", "''") & "',"
                        strSql += "  TBC_SHTNAME     ='" & Replace(objParam("ShortName"), "'", "''") & "'"
                        strSql += " WHERE TB_SLNO    ='" & Replace(objParam("BookingSlno"), "'", "''") & "'"
                        strSql += " AND TBC_MHCODE='" & Replace(MhCode, "'", "''") & "'"
                        objDBCommand.CommandText = strSql
                        intValue = objDBCommand.ExecuteNonQuery()
                        ' Arr collects only a marker per updated booking. Only its count is used,
                        ' to choose the Boolean result.
                        If intValue > 0 Then
                            Arr.Add("SUCCESS")
                        End If
                    End If
                End If
            Next
            ' Commits only after every item has been processed.
            objDBTran.Commit()
            objDBConn.Close()
            If Arr.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' objDBTran is still Nothing if Open or BeginTransaction failed, and the check avoids
            ' calling Rollback on it.
            If objDBTran IsNot Nothing Then objDBTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDBCommand.Dispose()
            objDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bookings in the session hospital whose status is IN, PREOP, ANESTHESIASTART or
    ''' SURGERYSTART, compared after uppercasing and removing spaces. Each row includes the patient
    ''' name, the computed SHORTNAME and the normalized status. _filter is appended as raw SQL after
    ''' the hospital condition, so it must start with AND or ORDER BY.
    ''' </summary>
    Public Function GetIP_INPatientList(Optional ByVal _filter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDBCommand As OleDb.OleDbCommand
        Dim objDBConn As New OleDb.OleDbConnection
        objDBCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            objDBConn.ConnectionString = objAppSettings.GetConnectionString
            objDBConn.Open()
            objDBCommand.Connection = objDBConn
            strSql = "SELECT TB_SLNO, " & _
            "  P.PTC_PTNAME PTC_PTNAME, " & _
            "  NVL (SUBSTR (FIRSTNAME, 1, 3) " & _
            "  || SUBSTR (MIDDLENAME, 1, 3) " & _
            "  || SUBSTR (LASTNAME, 1, 3), " & _
            "  REGEXP_REPLACE (INITCAP (PTC_PTNAME), '([[:lower:]]| )')) SHORTNAME, " & _
            "  T.PT_NO , " & _
            "  T.TH_CODE, " & _
            "  T.DO_CODE, " & _
            "  T.IP_NO, " & _
            "  T.TD_CODE, " & _
            "  upper(REPLACE(TDC_DESC, chr(32), ''))TDC_DESC, " & _
            " T.TBD_DATE  " & _
            "FROM theatbook T, " & _
            "  PATIENT P, " & _
            "  THDISPLAYSTATUS " & _
            "WHERE T.TD_CODE IN " & _
            "  (SELECT TD_CODE " & _
            "  FROM THDISPLAYSTATUS " & _
            "  WHERE upper(REPLACE(TDC_DESC, chr(32), '')) = 'IN' " & _
            "  OR upper(REPLACE(TDC_DESC, chr(32), ''))    = 'PREOP' " & _
            "  OR upper(REPLACE(TDC_DESC, chr(32), ''))    = 'ANESTHESIASTART' " & _
            "  OR upper(REPLACE(TDC_DESC, chr(32), ''))    = 'SURGERYSTART' " & _
            "  ) " & _
            "AND P.PT_NO         =T.Pt_No " & _
            "AND T.TD_CODE=THDISPLAYSTATUS.TD_CODE "
            ' Hospital scope comes from the session "HoCode" rather than from a parameter, so this
            ' method needs an active session.
            strSql &= " AND T.Tbc_Mhcode='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            If _filter.Trim.Length > 0 Then
                strSql += _filter
            End If
            objDBCommand.CommandText = strSql
            Using objDataReader As OleDbDataReader = objDBCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objDBConn.Close()
            ' Returns the table even when it is empty, unlike GetPatientList.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDBConn.Close()
            objDBCommand.Dispose()
            objDBConn.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Moves one booking to the given status and stamps the pre-op time and the session user. On
    ''' success it returns "success". After a caught error it returns strSql, which this method
    ''' never assigns, so callers should compare the result with "success".
    ''' </summary>
    Public Function SavePre_OPTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objAppSettings As New AppSettings
        Dim objDBConn As New OleDb.OleDbConnection
        Dim objDBCommand As New OleDb.OleDbCommand
        Dim objDBTran As OleDb.OleDbTransaction
        Dim intValue As Integer = 0
        Dim strResult As String = ""
        Dim strSql As String = ""
        Dim strSql1 As String = ""
        ' The connection and transaction are opened before Try. A failure to connect therefore
        ' reaches the caller directly instead of being logged, and it also skips the Finally
        ' cleanup.
        objDBConn.ConnectionString = objAppSettings.GetConnectionString()
        objDBConn.Open()
        objDBCommand.Connection = objDBConn
        objDBTran = objDBConn.BeginTransaction
        objDBCommand.Transaction = objDBTran
        Try
            strSql1 = " UPDATE THEATBOOK SET TBD_PREOPENTRY= SYSDATE,TBD_EDDDATE= SYSDATE, "
            strSql1 += " TBC_PREOPBY    ='" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',"
            strSql1 += "  TD_CODE  ='" & Replace(Status, "'", "''") & "'"
            ' Matches on TB_SLNO alone, with no hospital condition. The affected row count is not
            ' checked, so "success" is returned even when no booking matches.
            strSql1 += " WHERE TB_SLNO    ='" & Replace(TbSlno, "'", "''") & "'"
            objDBCommand.CommandText = strSql1
            objDBCommand.ExecuteNonQuery()
            strResult = "success"
            objDBTran.Commit()
            Return strResult
        Catch ex As Exception
            ' Undoes the update if it fails, then logs the error in the same format as the other
            ' methods.
            objDBTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return strSql
        Finally
            ' Runs after the commit or rollback, so the connection is released on both outcomes.
            objDBConn.Close()
            objDBCommand.Dispose()
            objDBConn.Dispose()
        End Try
    End Function

End Class
