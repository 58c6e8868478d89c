''' <summary>
''' Loads and saves surgery booking data used to postpone or prepone a scheduled surgery. Each
''' method opens its own OleDb connection from AppSettings.GetConnectionString, builds SQL text with
''' positional ? placeholders, and disposes the command and connection in Finally. The read methods
''' fill DataTables with theatres, OT tables, booked surgeries, booking dates or patient names, and
''' the count methods return a scalar as a string. PostponePreponeSurgSchedule inserts or updates
''' the PatSurgPostReq row for one THEATBOOK serial number. Several methods read the web Session
''' keys hoCode, DoCode and UserCode. On any exception each method logs through
''' AppSettings.SaveTextToFile and returns Nothing, an empty string or False instead of throwing.
''' </summary>
Public Class PostponeSurgeryScheduleDAL

    ''' <summary>
    ''' Returns theatres whose THC_STATUS is 'Y', with TH_CODE, OU_CODE and MH_CODE. A blank or
    ''' whitespace-only _filter returns all of them. Otherwise the trimmed, upper-cased text is
    ''' matched anywhere in the upper-cased description, so " or 2 " becomes "%OR 2%". A Nothing
    ''' _filter throws inside Try, so the call logs the error and returns Nothing.
    ''' </summary>
    Public Function GetTheatreDetails(Optional ByVal _filter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim OraConnection As New OleDb.OleDbConnection
        Dim OraCommand As New OleDb.OleDbCommand
        Dim dtData As New DataTable
        Dim sSql As String = ""
        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            sSql = " SELECT THEATRE.THC_DESC,THEATRE.TH_CODE,OU_CODE,MH_CODE FROM " & _
                    " THEATRE WHERE THEATRE.THC_STATUS='Y' "
            If _filter.Trim.Length > 0 Then
                sSql = sSql & "  AND  UPPER(THEATRE.THC_DESC) LIKE ? "
                ' OleDb binds ? placeholders by position and ignores the name given here, so every
                ' AddWithValue must be made in the same order as its ? appears in the SQL text.
                OraCommand.Parameters.AddWithValue("filter", "%" & (_filter.Trim.ToUpper) & "%")
            End If

            OraCommand.CommandText = sSql
            ' DataTable.Load takes its column names from the SELECT list, and the Using block
            ' closes the reader before the connection is closed.
            Using OraDatareader As OleDb.OleDbDataReader = OraCommand.ExecuteReader
                dtData.Load(OraDatareader)
            End Using

            OraConnection.Close()
            Return dtData
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this handler relies on
            ' running inside a web request.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraConnection.Close()
            OraCommand.Dispose()
            OraConnection.Dispose()
            objAppSettings = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Function to provide Theatre details to fill up table
    ''' </summary>
    Public Function GetTheatreTableDetails(Optional ByVal dCurDate As Date = Nothing, Optional ByVal _filter As String = "", _
                                  Optional ByVal _ptNo As String = "", Optional ByVal _doCode As String = "", Optional ByVal _ptName As String = "") As DataTable
        ' Returns distinct OT tables whose OTC_STATUS is 'Y', each with its theatre, limited to
        ' theatres whose MH_CODE equals Session("hoCode"). THEATBOOK and PATIENT are inner-joined
        ' even when no booking filter is given, so a table appears only if it has at least one
        ' booking for an existing patient. Patient number, doctor code, table description, patient
        ' name and a day can each narrow the list further.
        Dim objAppSettings As New AppSettings
        Dim OraConnection As New OleDb.OleDbConnection
        Dim OraCommand As New OleDb.OleDbCommand
        Dim dtData As New DataTable
        Dim sSql As String = ""
        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection
            sSql += "               SELECT DISTINCT OTTABLES.OTC_DESC," & _
                        "         OTTABLES.OT_CODE," & _
                        "         THEATRE.THC_DESC," & _
                        "         THEATRE.TH_CODE" & _
                        "    FROM OTTABLES, THEATRE,THEATBOOK,PATIENT" & _
                        "   WHERE OTTABLES.TH_CODE = THEATRE.TH_CODE and OTTABLES.OTC_STATUS='Y'" & _
                          " AND THEATBOOK.TH_CODE=THEATRE.TH_CODE  AND OTTABLES.OT_CODE=THEATBOOK.OT_CODE AND THEATBOOK.PT_NO = PATIENT.PT_NO "

            ' This condition is always present, so hoCode is always the first parameter. Appending
            ' "" turns a missing session value into an empty string rather than raising an error.
            sSql = sSql & "  AND THEATRE.MH_CODE=? "
            OraCommand.Parameters.AddWithValue("hoCode", System.Web.HttpContext.Current.Session("hoCode") & "")

            ' Each optional filter adds its ? and its parameter together, which keeps the
            ' parameter list in placeholder order: hoCode, then ptNo, doCode, filter and ptName,
            ' in that order, for whichever of them are present.
            If _ptNo.Trim.Length > 0 Then
                sSql = sSql & " AND THEATBOOK.PT_NO =? "
                OraCommand.Parameters.AddWithValue("ptNo", _ptNo.Trim)
            End If
            If _doCode.Trim.Length > 0 Then
                sSql = sSql + " AND THEATBOOK.DO_CODE=? "
                OraCommand.Parameters.AddWithValue("doCode", _doCode)
            End If
            If _filter.Trim.Length > 0 Then
                sSql = sSql & "         AND UPPER (OTTABLES.OTC_DESC) LIKE ? " & _
                            ""
                OraCommand.Parameters.AddWithValue("filter", "%" & (_filter.Trim.ToUpper) & "%")
            End If

            If _ptName.Trim.Length > 0 Then
                sSql = sSql + "AND UPPER(PATIENT.PTC_PTNAME) LIKE ? "
                OraCommand.Parameters.AddWithValue("ptName", "%" & _ptName.Trim.ToUpper & "%")
            End If

            ' Comparing with Nothing tests for the Date default value, so omitting dCurDate or
            ' passing that default disables the day filter. The day is written into the SQL text
            ' as a dd/MM/yyyy literal, which takes no parameter slot. A booking matches if it
            ' starts or ends on that day, or if the day lies between its truncated start and end.
            ' For example, a booking from the 10th to the 12th matches the 11th through the range
            ' branch. The outer parentheses keep the OR branches inside the preceding AND chain.
            If dCurDate <> Nothing Then
                sSql = sSql + "  AND ( (TRUNC (THEATBOOK.TBD_DATE) = " & _
                                          "                   TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') " & _
                                               "              OR TRUNC (THEATBOOK.TBD_ENDDATE) = " & _
                                                "                    TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')) " & _
                                               "              OR (TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') >= " & _
                                                                  "                     TRUNC (THEATBOOK.TBD_DATE) " & _
                                                                  "                  AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') <= " & _
                                                                  "                         TRUNC (THEATBOOK.TBD_ENDDATE))) "
            End If

            OraCommand.CommandText = sSql
            Using OraDatareader As OleDb.OleDbDataReader = OraCommand.ExecuteReader
                dtData.Load(OraDatareader)
            End Using

            OraConnection.Close()
            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraConnection.Close()
            OraCommand.Dispose()
            OraConnection.Dispose()
            objAppSettings = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Function to provide Surgery request details to fill up table
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal sOuCode As String, ByVal sMhCode As String, Optional ByVal dCurDate As Date = Nothing,
                                          Optional ByVal _ptno As String = "", Optional ByVal _ptName As String = "",
                                          Optional ByVal _fCode As String = "", Optional ByVal _usCode As String = "") As DataTable
        ' Lists non-cancelled THEATBOOK bookings whose TBC_MHCODE is sMhCode, newest TB_SLNO
        ' first, with patient, doctor, surgery, theatre and PatSurgPostReq columns. When _usCode
        ' is blank, rows are limited to bookings whose PAT_TYPE is 'I' (NULL counts as 'I') and
        ' whose IP_NO leads through ipadmiss and bed to a nurstation with ou_code sOuCode. When
        ' _usCode is given, that restriction is dropped and only doctors linked to the user in
        ' userdrlink for sMhCode are kept.
        Dim dtData As New DataTable
        Dim objAppSettings As New AppSettings
        Dim OraCommand As New OleDb.OleDbCommand
        Dim OraConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            ' STHOUR and ENDHOUR turn booking times into decimal hours rounded to three places:
            ' 14:45 gives 14 + 45/60 = 14.75, and 09:20 gives 9.333. PTC_PTFULLNAME replaces the
            ' whole alias with itself carrying exactly one trailing period, so 'MR' and 'Mr.' both
            ' become 'Mr.', followed by a space and the initcapped name. GenderDesc is NULL for
            ' any PTC_SEX other than M, F, T or O, because the CASE has no ELSE. The NVL calls
            ' default PAT_TYPE to 'I' and both status flags to 'N'.
            sSql = "   SELECT THEATBOOK.TB_SLNO," & _
                        "         PSD_REQDATE,NVL(PAT_TYPE,'I') PAT_TYPE," & _
                        "         PSC_REMARKS, " & _
                        "         THEATBOOK.PT_NO, " & _
                        "         THEATBOOK.TH_CODE, " & _
                        "         THEATBOOK.SR_CODE, " & _
                        "         THEATBOOK.DO_CODE, " & _
                        "         THN_HOURS, " & _
                        "         AN_CODE, " & _
                        "         IC_CODE, " & _
                        "         TH_REMARK, " & _
                        "         TO_CHAR (TheatBook.TBD_DATE, 'dd/mm/yyyy hh24:mi') TBD_DATE, to_date(TBD_DATE) BD_DATE, " & _
                        "         TO_CHAR (TheatBook.TBD_ENDDATE, 'dd/mm/yyyy hh24:mi') TBD_ENDDATE, " & _
                        "         THEATBOOK.IP_NO, " & _
                        "         BK_STATUS, " & _
                        "         VSC_SLNOUNIQ, " & _
                        "         OT_CODE, " & _
                        "         TBC_STATUS, " & _
                        "          ROUND(TO_NUMBER (TO_CHAR (TBD_DATE, 'HH24')) " & _
                        "         + TO_NUMBER (TO_CHAR (TBD_DATE, 'MI')) / 60,3) " & _
                        "            STHOUR, " & _
                        "          ROUND(TO_NUMBER (TO_CHAR (TBD_ENDDATE, 'HH24')) " & _
                        "         + TO_NUMBER (TO_CHAR (TBD_ENDDATE, 'MI')) / 60,3) " & _
                        "            ENDHOUR, " & _
                        "         INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, " & _
                        "         INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, " & _
                        "         INITCAP (DOCTOR.DOC_NAME) DOC_NAME, " & _
                        "         (REPLACE (INITCAP (SALUTATION.SAC_ALIAS), " & _
                        "                   INITCAP (SALUTATION.SAC_ALIAS), " & _
                        "                   RTRIM (INITCAP (SALUTATION.SAC_ALIAS), '.') || '.') " & _
                        "          ||' '|| INITCAP (PATIENT.PTC_PTNAME)) " & _
                        "            PTC_PTFULLNAME, " & _
                        "         PATIENT.PTC_SEX, " & _
                        "         (CASE " & _
                        "             WHEN PATIENT.PTC_SEX = 'M' THEN 'Male' " & _
                        "             WHEN PATIENT.PTC_SEX = 'F' THEN 'Female' " & _
                        "             WHEN PATIENT.PTC_SEX = 'T' THEN 'Transgender' " & _
                        "             WHEN PATIENT.PTC_SEX = 'O' THEN 'Others' " & _
                        "          END) " & _
                        "            GenderDesc, " & _
                        "         INITCAP (SURMAST.SRC_DESC) SRC_DESC, " & _
                        "         PATIENT.PTN_YEARAGE,NVL(THEATBOOK.TBC_EMERGENCY,'N') TBC_EMERGENCY, " & _
                        "         NVL(TBC_RESAPPROVSTATUS,'N') TBC_RESAPPROVSTATUS"

            ' ICN_SLNO is a correlated lookup of the IPCHECKLISTMST row with the same IP_NO, PT_NO
            ' and TB_SLNO and with CK_CODE equal to _fCode, and is 0 when no such row exists. This
            ' ? sits in the select list, ahead of every WHERE placeholder, so fCode must be the
            ' first parameter added.
            sSql = sSql + "     ,NVL((SELECT ICN_SLNO FROM IPCHECKLISTMST WHERE THEATBOOK.IP_NO=IP_NO AND THEATBOOK.PT_NO = PT_NO AND THEATBOOK.TB_SLNO=TB_SLNO AND CK_CODE=?),0) ICN_SLNO,THC_DESC "
            OraCommand.Parameters.AddWithValue("fCode", _fCode)

            ' THEATRE is inner-joined, so bookings whose TH_CODE has no theatre row are dropped.
            ' PatSurgPostReq is outer-joined, so bookings without a request still appear, with
            ' NULL PSD_REQDATE and PSC_REMARKS.
            sSql = sSql + "    FROM THEATBOOK,THEATRE, " & _
                        "         PATIENT, " & _
                        "         SALUTATION, " & _
                        "         DOCTOR, " & _
                        "         SURMAST ,PatSurgPostReq"

            ' These three tables are added only under the same blank-_usCode test that later adds
            ' their join conditions. Both blocks must stay in step, or the query would either
            ' cross-join the tables or refer to tables that are not in FROM.
            If _usCode.Trim.Length <= 0 Then
                sSql = sSql + "          ,ipadmiss, " & _
                        "         bed, " & _
                        "         nurstation "

            End If

            ' The (+) marks the optional side of each Oracle outer join. Bookings with no matching
            ' patient, salutation, doctor or surgery row are still returned, with NULLs in those
            ' columns.
            sSql = sSql + "   WHERE     THEATBOOK.PT_NO = PATIENT.PT_NO(+) " & _
                        "   AND THEATBOOK.TH_CODE=THEATRE.TH_CODE" & _
                        "   AND THEATBOOK.TB_SLNO=PATSURGPOSTREQ.TB_SLNO(+)" & _
                        "         AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) " & _
                        "         AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE(+) " & _
                        "         AND THEATBOOK.SR_CODE = SURMAST.SR_CODE(+) "
            ' These are inner joins, so in this mode a booking without an IP_NO, or whose
            ' admission, bed or station row is missing, is excluded. ouCode becomes the second
            ' parameter, right after fCode.
            If _usCode.Trim.Length <= 0 Then
                sSql = sSql + "     AND THEATBOOK.IP_NO=IPADMISS.IP_NO " & _
                            "          AND IPADMISS.BD_CODE = BED.BD_CODE " & _
                            "          AND bed.ns_code = nurstation.ns_Code " & _
                            "          AND nurstation.ou_code = ? " & _
                            "          AND NVL(THEATBOOK.PAT_TYPE,'I')='I'"
                OraCommand.Parameters.AddWithValue("ouCode", sOuCode)
            End If
            ' This is the same day-overlap test as in GetTheatreTableDetails. It adds literals
            ' only, so it takes no parameter slot.
            If dCurDate <> Nothing Then
                sSql = sSql + "  AND ( (TRUNC (THEATBOOK.TBD_DATE) = " & _
                                          "                   TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') " & _
                                               "              OR TRUNC (THEATBOOK.TBD_ENDDATE) = " & _
                                                "                    TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')) " & _
                                               "              OR (TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') >= " & _
                                                                  "                     TRUNC (THEATBOOK.TBD_DATE) " & _
                                                                  "                  AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') <= " & _
                                                                  "                         TRUNC (THEATBOOK.TBD_ENDDATE))) "
            End If

            ' A NULL TB_CANCEL counts as not cancelled. The full parameter order is fCode, then
            ' ouCode if present, then mhCode, ptNo, ptName, usCode and udMhCode for whichever are
            ' present, matching the placeholders as the text is built.
            sSql = sSql + "         AND THEATBOOK.TBC_MHCODE = ? AND NVL(TB_CANCEL,'N')='N' "
            OraCommand.Parameters.AddWithValue("mhCode", sMhCode)
            If _ptno.Trim.Length > 0 Then
                sSql = sSql + " AND THEATBOOK.PT_NO=? "
                OraCommand.Parameters.AddWithValue("ptNo", _ptno)
            End If
            If _ptName.Trim.Length > 0 Then
                sSql = sSql + " AND upper(PATIENT.PTC_PTNAME) LIKE ? "
                OraCommand.Parameters.AddWithValue("ptName", "%" & UCase(Trim(_ptName)) & "%")
            End If
            ' The userdrlink subquery binds sMhCode a second time, against UD_MHCODE, so usCode
            ' and udMhCode are always added as a pair.
            If _usCode.Trim.Length > 0 Then
                sSql = sSql + " AND THEATBOOK.DO_CODE IN (SELECT userdrlink.do_code " & _
                            "FROM userdrlink " & _
                            "WHERE us_code = ? " & _
                            "AND UD_MHCODE = ?) "
                OraCommand.Parameters.AddWithValue("usCode", _usCode)
                OraCommand.Parameters.AddWithValue("udMhCode", sMhCode)
            End If
            sSql += "ORDER BY TB_SLNO DESC "
            OraCommand.CommandText = sSql
            Using OraDatareader As OleDb.OleDbDataReader = OraCommand.ExecuteReader
                dtData.Load(OraDatareader)
            End Using
            ' The connection is not closed here. Dispose in Finally releases it, and that also
            ' closes it.
            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()
        End Try
    End Function

    Public Function GetAppointmentDetailsDateDiff(ByVal sOuCode As String, ByVal sMhCode As String,
                                          Optional ByVal _ptno As String = "", Optional ByVal _ptName As String = "") As String
        ' Counts the distinct to_date(TBD_DATE) values among non-cancelled bookings whose
        ' TBC_MHCODE is sMhCode and whose doctor is Session("DoCode"), optionally narrowed by
        ' exact patient number and by partial, case-insensitive patient name. For example, three
        ' bookings whose to_date values fall on two distinct values give 2. With the same
        ' arguments and session, the result matches the row count of GetAppointmentDetailsDate.
        Dim objAppSettings As New AppSettings
        Dim sCount As String = ""
        Dim OraCommand As New OleDb.OleDbCommand
        Dim OraConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            sSql = "SELECT COUNT(*) FROM (SELECT DISTINCT to_date(TBD_DATE) TBD_DATE "
            sSql = sSql + "    FROM THEATBOOK, " & _
                        "         PATIENT " & _
                        "   WHERE     THEATBOOK.PT_NO = PATIENT.PT_NO(+) " & _
                        "         AND THEATBOOK.TBC_MHCODE = ? AND NVL(TB_CANCEL,'N')='N' "
            OraCommand.Parameters.AddWithValue("mhCode", sMhCode)
            If _ptno.Trim.Length > 0 Then
                sSql = sSql + " AND THEATBOOK.PT_NO=? "
                OraCommand.Parameters.AddWithValue("ptNo", _ptno)
            End If
            If _ptName.Trim.Length > 0 Then
                sSql = sSql + " AND upper(PTC_PTNAME) LIKE ? "
                OraCommand.Parameters.AddWithValue("ptName", "%" & UCase(Trim(_ptName)) & "%")
            End If

            ' The doctor condition is always added last inside the subquery, so doCode is always
            ' the final parameter. A missing session value becomes an empty string.
            sSql = sSql + " AND THEATBOOK.DO_CODE=? "
            OraCommand.Parameters.AddWithValue("doCode", System.Web.HttpContext.Current.Session("DoCode") & "")
            ' The parenthesis that closes the inner SELECT must come after every condition, or
            ' later filters would apply to the outer COUNT.
            sSql = sSql + ")"

            OraCommand.CommandText = sSql
            ' ExecuteScalar returns the count as an object, which is converted to text here. A
            ' successful call therefore never yields "", and "" from this method signals a logged
            ' failure.
            sCount = OraCommand.ExecuteScalar()
            Return sCount
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()
        End Try
    End Function

    Public Function GetAppointmentDetailsDate(ByVal sOuCode As String, ByVal sMhCode As String,
                                          Optional ByVal _ptno As String = "", Optional ByVal _ptName As String = "") As DataTable
        ' Returns the distinct to_date(TBD_DATE) values that GetAppointmentDetailsDateDiff counts,
        ' with the same filters and the same parameter order (mhCode, optional ptNo and ptName,
        ' then doCode), sorted from earliest to latest.
        Dim dtData As New DataTable
        Dim objAppSettings As New AppSettings
        Dim OraCommand As New OleDb.OleDbCommand
        Dim OraConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            sSql = "     SELECT DISTINCT to_date(TBD_DATE) TBD_DATE "
            sSql = sSql + "    FROM THEATBOOK, " & _
                        "         PATIENT " & _
                        "   WHERE     THEATBOOK.PT_NO = PATIENT.PT_NO(+) " & _
                        "         AND THEATBOOK.TBC_MHCODE = ? AND NVL(TB_CANCEL,'N')='N' "
            OraCommand.Parameters.AddWithValue("mhCode", sMhCode)
            If _ptno.Trim.Length > 0 Then
                sSql = sSql + " AND THEATBOOK.PT_NO=? "
                OraCommand.Parameters.AddWithValue("ptNo", _ptno)
            End If
            If _ptName.Trim.Length > 0 Then
                sSql = sSql + " AND upper(PTC_PTNAME) LIKE ? "
                OraCommand.Parameters.AddWithValue("ptName", "%" & UCase(Trim(_ptName)) & "%")
            End If

            sSql = sSql + " AND THEATBOOK.DO_CODE=? "
            OraCommand.Parameters.AddWithValue("doCode", System.Web.HttpContext.Current.Session("DoCode") & "")
            sSql = sSql + " ORDER BY TBD_DATE ASC"

            OraCommand.CommandText = sSql
            Using OraDatareader As OleDb.OleDbDataReader = OraCommand.ExecuteReader
                dtData.Load(OraDatareader)
            End Using
            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Function to get patient details from pt_no
    ''' </summary>
    Public Function LoadPatDetails(ByVal _PtNo As String) As DataTable
        ' Returns pt_no and ptc_ptname for the patient whose Pt_No equals _PtNo exactly. The table
        ' is empty when there is no such patient, and Nothing is returned after a logged error.
        Dim objAppSettings As AppSettings
        Dim dtPat As New DataTable
        Dim OraCommand As New OleDb.OleDbCommand
        Dim OraConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        objAppSettings = New AppSettings
        Try

            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection
            sSql = " select pt_no,ptc_ptname from patient"
            sSql = sSql + " WHERE     Pt_No = ? "
            OraCommand.Parameters.AddWithValue("ptNo", _PtNo)
            OraCommand.CommandText = sSql
            Using OraDatareader As OleDb.OleDbDataReader = OraCommand.ExecuteReader
                dtPat.Load(OraDatareader)
            End Using
            Return dtPat
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records a postpone or prepone request for booking _slNo. It first obtains a new request id,
    ''' then inserts a PatSurgPostReq row if none exists for that TB_SLNO; otherwise it updates the
    ''' existing row's remarks and requested date and sets its status back to 'N'. The command runs
    ''' three statements one after another on the same connection, and the method returns True only
    ''' when all of them complete.
    ''' </summary>
    Public Function PostponePreponeSurgSchedule(Optional ByVal _slNo As String = "", Optional ByVal _Remarks As String = "",
                                     Optional ByVal _reqDate As Date = Nothing) As Boolean
        Dim objAppSettings As New AppSettings
        Dim OraCommand As New OleDb.OleDbCommand
        Dim OraConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim sCount As String = ""
        Dim sNewRid As String = ""
        Dim sCurYear As String = ""
        Try

            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            ' The current year is formatted with the invariant culture, so it is always four
            ' Western digits. It is written into the call as a number, and the session hoCode is
            ' bound as the single parameter.
            sCurYear = " Select  F_PATSURGPOSTREQ(" & DateTime.Today.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",?) from dual "
            OraCommand.Parameters.AddWithValue("hoCode", System.Web.HttpContext.Current.Session("hoCode") & "")
            OraCommand.CommandText = sCurYear
            ' Appending "" turns a NULL or missing result into an empty string. In that case the
            ' id falls back to the four-digit year followed by 000001, ten characters in all.
            sNewRid = OraCommand.ExecuteScalar & ""
            If sNewRid = "" Then
                sNewRid = DateTime.Today.Year & "000001"
            End If

            ' The command object is reused for every statement, so its parameters are cleared each
            ' time; any leftover values would otherwise bind to the next statement's ?
            ' placeholders.
            OraCommand.Parameters.Clear()
            sSql = "select count(*) count from PatSurgPostReq where TB_SLNO=?"
            OraCommand.Parameters.AddWithValue("slNo", _slNo)
            OraCommand.CommandText = sSql
            sCount = OraCommand.ExecuteScalar
            OraCommand.Parameters.Clear()
            ' ExecuteScalar's count is compared as text, so only "0" selects the insert branch. In
            ' the INSERT, PSC_SLNO and PSD_REQDATE are literals that take no slot, leaving the
            ' parameter order as slNo, remarks, doCode, userCode and hoCode.
            If sCount = "0" Then
                sSql = "INSERT INTO PatSurgPostReq("
                sSql += " PSC_SLNO,"
                sSql += " TB_SLNO,"
                sSql += " PSD_REQDATE,"
                sSql += " PSC_REMARKS,"
                sSql += " PSC_REQDOCODE,"
                sSql += " PSD_EDDATE,"
                sSql += " US_CODE,"
                sSql += " MH_CODE,"
                sSql += " PSC_REQSTATUS)"
                sSql += " VALUES ("
                sSql += " '" & sNewRid & "',"
                sSql += " ?,"
                OraCommand.Parameters.AddWithValue("slNo", _slNo)
                ' The invariant pattern with HH writes 24-hour time to match the hh24 mask, so
                ' 3:05 PM becomes 15:05:00. If _reqDate is omitted, the Date default, year 1, is
                ' written.
                sSql += " to_date('" & _reqDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                sSql += " ?,"
                OraCommand.Parameters.AddWithValue("remarks", _Remarks)
                sSql += " ?,"
                ' Unlike the other session reads, this one calls ToString directly, so a missing
                ' DoCode raises an exception, which the Catch turns into False.
                OraCommand.Parameters.AddWithValue("doCode", Web.HttpContext.Current.Session("DoCode").ToString.Trim())
                ' PSD_EDDATE takes the database's sysdate, not the web server's clock.
                sSql += " sysdate,"
                sSql += " ?, "
                OraCommand.Parameters.AddWithValue("userCode", System.Web.HttpContext.Current.Session("UserCode") & "")
                sSql += " ?, "
                OraCommand.Parameters.AddWithValue("hoCode", System.Web.HttpContext.Current.Session("hoCode") & "")
                sSql += " 'N' )"
                OraCommand.CommandText = sSql
                OraCommand.ExecuteNonQuery()
            Else
                ' The update keeps PSC_SLNO, PSC_REQDOCODE, US_CODE and MH_CODE as they were, and
                ' resets PSC_REQSTATUS to 'N', the value a new row gets. It applies to every row
                ' with that TB_SLNO, and its parameters are bound as remarks then slNo to match
                ' the placeholders.
                sSql = " update PatSurgPostReq set PSC_REQSTATUS='N' ,"
                sSql += " PSC_REMARKS=?,"
                OraCommand.Parameters.AddWithValue("remarks", _Remarks)
                sSql += " PSD_REQDATE=to_date('" & _reqDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                sSql += " WHERE TB_SLNO = ? "
                OraCommand.Parameters.AddWithValue("slNo", _slNo)
                OraCommand.CommandText = sSql
                OraCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()
        End Try
    End Function


    Public Function SurgeryApprovalCount(ByVal Docode As String, Optional ByRef TbcType As String = "SR") As String
        ' Counts THEATBOOKRESOURCESDETL rows that match TbcType (default "SR"), have TBC_APPROVED
        ' 'N', have MH_CODE equal to Session("hoCode") and DO_CODE equal to Docode, and were
        ' created between 00:00:00 today and 23:59:59 seven days later, both ends inclusive.
        ' Called on a Monday, the window covers that Monday through the following Monday, eight
        ' calendar days. DocSurType returns values of the same 'SR'/'AN' form as TbcType.
        Dim objAppSettings As New AppSettings
        Dim sCount As String = ""
        Dim OraCommand As New OleDb.OleDbCommand
        Dim OraConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            sSql = "SELECT COUNT(*) FROM THEATBOOKRESOURCESDETL WHERE"
            sSql = sSql + " TBC_TYPE=? "
            OraCommand.Parameters.AddWithValue("tbcType", TbcType)

            sSql += " AND TBC_APPROVED='N' "

            sSql = sSql + " AND MH_CODE=? "
            OraCommand.Parameters.AddWithValue("hoCode", System.Web.HttpContext.Current.Session("hoCode") & "")
            sSql = sSql + " AND DO_CODE=? "
            OraCommand.Parameters.AddWithValue("doCode", Docode)
            sSql += " and (theatbookresourcesdetl.TBN_CREATEDDATE >= "
            ' Both bounds are built from the web server's date using invariant formatting,
            ' matching the 'dd/MM/yyyy hh24:mi:ss' mask, and are embedded as literals, so the
            ' parameters stay tbcType, hoCode and doCode.
            sSql = sSql + "TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            sSql += "   AND theatbookresourcesdetl.TBN_CREATEDDATE <= "
            sSql = sSql + "TO_DATE ('" & DateTime.Today.AddDays(7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss'))  "
            OraCommand.CommandText = sSql

            ' Appending "" turns a Nothing result into an empty string, which callers also receive
            ' on a logged error.
            sCount = OraCommand.ExecuteScalar & ""
            Return sCount

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()

        End Try
    End Function

    Public Function DocSurType(ByVal Docode As String) As String
        ' Maps the doctor's department type to a code. A dpc_dptype of 'N' gives 'AN', and any
        ' other value, including NULL (made 'S' by NVL), gives 'SR'. If the doctor has no matching
        ' speciality and department row, ExecuteScalar returns Nothing and the method returns "".
        ' In this method, sCount holds the SQL text, not a count.
        Dim OraConnection As New OleDb.OleDbConnection
        Dim OraCommand As New OleDb.OleDbCommand
        Dim sType As String = ""
        Dim objAppSettings As New AppSettings
        Dim sCount As String = ""
        Try
            OraConnection.ConnectionString = objAppSettings.GetConnectionString
            OraConnection.Open()
            OraCommand.Connection = OraConnection

            sCount = " SELECT DECODE (NVL (dpc_dptype, 'S'), 'N', 'AN', 'SR') Dptype "
            sCount += "  FROM doctor, speciality, department "
            sCount += " WHERE     doctor.sp_code = speciality.sp_code "
            sCount += "       AND speciality.dp_code = department.dp_code "
            sCount = sCount + "       AND doctor.do_code = ? "
            OraCommand.Parameters.AddWithValue("doCode", Docode)
            sCount += "  "
            OraCommand.CommandText = sCount
            sType = OraCommand.ExecuteScalar & ""
            Return sType
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            OraCommand.Dispose()
            OraConnection.Dispose()
        End Try
    End Function

End Class
