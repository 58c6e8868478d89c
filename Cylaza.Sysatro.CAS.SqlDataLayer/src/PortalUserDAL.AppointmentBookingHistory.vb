' Reads appointment, bill-count and patient records with Oracle SQL (NVL, DECODE, TRUNC, ROWNUM)
' over OLE DB and returns them as DataTables. Every method follows the same cycle: open a
' connection from AppSettings, build the SQL text piece by piece while adding positional '?'
' parameters in the same order as their placeholders, load the reader into a DataTable, and
' dispose the command and connection in Finally. No state is kept between calls, so the methods
' can be called in any order. On any exception a method logs through AppSettings.SaveTextToFile
' and returns Nothing instead of throwing, so callers must test for Nothing as well as for an
' empty table.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns MV_APPOINTMENT bookings, either for all of one portal user's patients or for a
    ''' single patient. With FutureApp False the window starts nBackDays before ToDate; for example,
    ''' nBackDays 7 starts seven days before ToDate. ToDate only anchors that start and adds no
    ''' upper limit to the query. With FutureApp True the window starts at the server's current day
    ''' and FromDate is not used.
    ''' </summary>
    Public Function GetAppointmentBookingHistory(ToDate As DateTime, nBackDays As Integer, Punslno As Long, Optional Ptno As String = "All", Optional FutureApp As Boolean = False, Optional HoCode As String = "") As DataTable

        Dim cs As New AppSettings
        Dim _dataConnection As New System.Data.OleDb.OleDbConnection
        Dim _command As New System.Data.OleDb.OleDbCommand
        Dim _list As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim qry As String = ""
        Dim FromDate As DateTime
        Try
            _dataConnection.ConnectionString = cs.GetConnectionString()
            _dataConnection.Open()
            ' FromDate is computed only in history mode. In future mode it keeps its default and
            ' never reaches the query text.
            If FutureApp = False Then
                FromDate = ToDate.AddDays(-1 * nBackDays)
            End If

            _command.Connection = _dataConnection

            qry = "    SELECT PTD_DATE,  PTD_DATETIME, DOC_NAME, STATUS, "
            qry = qry & "                 PTC_REMARKS, "
            qry = qry & "                 VAL, "
            qry = qry & "                 APPSTATUS, "
            qry = qry & "                 PT_NO, "
            qry = qry & "                 PATIENTNAME, "
            qry = qry & "                  DON_TOKEN, "
            qry = qry & "                  SESSIONNAME, "
            qry = qry & "                 DO_CODE, "
            qry = qry & "                 MH_CODE, "
            qry = qry & "                 BK_SLNO, "
            qry = qry & "                 LH_CODE, "
            qry = qry & "                RPC_SLNO "
            ' WHERE 1=1 lets every later condition begin with AND. The date condition below ends
            ' with a trailing AND, so one of the two patient conditions must follow it, and both
            ' branches of the Ptno test supply one.
            qry = qry & "            FROM MV_APPOINTMENT  WHERE 1=1 "

            If FutureApp = True Then
                qry = qry & "                 AND PTD_DATE >= TRUNC (SYSDATE) AND "
            Else
                ' The date is formatted with the invariant culture and parsed by To_Date with the
                ' same day/month/year mask, so the server's locale cannot swap day and month.
                qry = qry & "                 AND PTD_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND "
            End If
            ' "All" is a sentinel value. Any other value, trimmed, limits the rows to that one
            ' patient number through a positional parameter.
            If Ptno <> "All" Then
                qry = qry & "   PT_NO = ?"
                _command.Parameters.AddWithValue("PT_NO", Ptno.Trim())
            Else
                ' Otherwise rows are limited to patients linked to Punslno in PORTALPATIENTS.
                ' NVL(PPN_ACTIVE,1) treats a null flag as active, so only links set to some value
                ' other than 1 are dropped.
                qry = qry & "                  PT_NO IN (SELECT PT_NO "
                qry = qry & "                                             FROM PORTALPATIENTS "
                qry = qry & "                                            WHERE PUN_SLNO = " & Punslno & " AND  NVL(PPN_ACTIVE,1) = 1) "
            End If

            ' An empty HoCode applies no hospital filter. OLE DB binds '?' by position, not by
            ' name, so this parameter must be added after the PT_NO one to match its later
            ' placeholder.
            If HoCode <> "" Then
                qry = qry + " and MH_CODE = ? "
                _command.Parameters.AddWithValue("MH_CODE", HoCode)
            End If
            _command.CommandText = qry

            ' dt.Load takes both the schema and the rows from the reader. Using closes the reader
            ' before the connection is closed.
            Using _dataReader As System.Data.OleDb.OleDbDataReader = _command.ExecuteReader()
                dt.Load(_dataReader)
            End Using
            _dataConnection.Close()
            Return dt
        Catch ex As Exception
            ' The query text is logged before the message. The Nothing returned here is distinct
            ' from an empty table, which means no matches.
            cs.SaveTextToFile(qry, Nothing, "", "")
            cs.SaveTextToFile("Failed to Get AppointmentBooking Details :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            ' Disposing in Finally releases the command and the connection on both the success
            ' path and the failure path.
            _command.Dispose()
            _dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists today's and later bookings from ADVBOOKBLCK, filtered by mobile number, date of birth
    ''' and hospital. Each filter applies only when its argument is non-empty, so with all three
    ''' empty every upcoming booking is returned. DOB must be text in dd/MM/yyyy form, because
    ''' TO_DATE parses it with that mask.
    ''' </summary>
    Public Function GetNonRegisteredAppointmentBooking(Mobilenumber As String, DOB As String, Optional ByVal HoCode As String = "") As DataTable
        Dim cs As New AppSettings
        Dim _dataConnection As New System.Data.OleDb.OleDbConnection
        Dim _command As New System.Data.OleDb.OleDbCommand
        Dim _list As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim qry As String = ""
        Try
            _dataConnection.ConnectionString = cs.GetConnectionString()
            _dataConnection.Open()
            _command.Connection = _dataConnection
            ' Dates and times come back as formatted text, so callers receive strings rather than
            ' date values for PTD_DATE, PTD_DATETIME and Dob.
            qry = "    SELECT TO_CHAR(ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy')  PTD_DATE, "
            qry = qry + "                     TO_CHAR (PTD_DATETIME, 'hh:mi:ss AM')"
            qry = qry + "                    PTD_DATETIME, "
            qry = qry + "                 DOC_NAME, "
            ' STATUS is chosen in priority order. The 'Cancelled Against Move' remark gives
            ' Rescheduled; otherwise PTC_MARK 'Y' gives Visited; otherwise ADC_CANCEL 'Y' gives
            ' Cancelled; otherwise the sign of the booking day minus today gives Not Visited for
            ' -1 and Pending for anything else. For example, a booking marked both visited and
            ' cancelled shows Visited.
            qry = qry + "      CASE   WHEN ADV_CANCELREMARK='Cancelled Against Move' THEN "
            qry = qry + "           'Rescheduled' "
            qry = qry + "         ELSE "
            qry = qry + "                  DECODE ( "
            qry = qry + "                     PTC_MARK, "
            qry = qry + "                     'Y', 'Visited', "
            qry = qry + "                     DECODE ( "
            qry = qry + "                        ADC_CANCEL, "
            qry = qry + "                        'Y', 'Cancelled', "
            qry = qry + "                        DECODE ( "
            qry = qry + "                           SIGN ( "
            qry = qry + "                              TRUNC (ADVBOOKBLCK.PTD_DATE) - TRUNC (SYSDATE)), "
            qry = qry + "                           -1, 'Not Visited', "
            qry = qry + "                           'Pending'))) "
            qry = qry + "         END"
            qry = qry + "         STATUS, "
            qry = qry + "                 PTC_REMARKS,ADV_CANCELREMARK, "
            ' VAL is 1 when the booking is visited or cancelled and 0 otherwise, giving callers a
            ' numeric flag for closed bookings.
            qry = qry + "                 DECODE (PTC_MARK, 'Y', 1, DECODE (ADC_CANCEL, 'Y', 1, 0)) VAL, "
            ' APPSTATUS is 'R' while the booking's end time PTD_TODATETIME is still ahead of the
            ' server clock. It is 'O' once that time has passed or when the end time is null,
            ' because a comparison with null is not true.
            qry = qry + "                 CASE WHEN PTD_TODATETIME > SYSDATE THEN 'R' ELSE 'O' END "
            qry = qry + "                    AS APPSTATUS, "
            qry = qry + "                 ADVBOOKBLCK.PT_NO, "
            qry = qry + "                 INITCAP (ADVBOOKBLCK.PTC_NAME ) PATIENTNAME, "
            qry = qry + "                 DON_TOKEN TOKEN, "
            qry = qry + "                 (SELECT CSESSION.CSC_DESC "
            qry = qry + "                    FROM CSESSION "
            qry = qry + "                   WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE) "
            qry = qry + "                    SESSIONNAME, "
            qry = qry + "                 CS_CODE SESSIONCODE, "
            qry = qry + "                 ADVBOOKBLCK.DO_CODE, "
            qry = qry + "                 ADVBOOKBLCK.MH_CODE, "
            qry = qry + "                 BK_SLNO, "
            ' Sex maps M and F to words and anything else to an empty value. Dob is the stored
            ' birth date as dd/MM/yyyy text.
            qry = qry + "                decode(ADC_SEX,'M','Male','F','Female','') Sex, TO_CHAR (ADD_DOB, 'dd/MM/yyyy')  Dob,PTC_Mobile,PTC_Email "
            qry = qry + "            FROM ADVBOOKBLCK, DOCTOR "
            ' The (+) marks an Oracle outer join, so a booking whose doctor code has no DOCTOR row
            ' is still returned, with a null DOC_NAME.
            qry = qry + "           WHERE     DOCTOR.DO_CODE(+) = ADVBOOKBLCK.DO_CODE"
            qry = qry + " AND  PTD_DATE >= TRUNC (SYSDATE)  "
            If Mobilenumber <> "" Then
                qry = qry + " AND  PTC_Mobile = ?"
                _command.Parameters.AddWithValue("PTC_Mobile", Mobilenumber.Trim())
            End If

            If DOB <> "" Then
                ' TRUNC drops any time part of the stored birth date, so it compares equal to the
                ' day parsed from DOB.
                qry = qry & "  AND TRUNC(ADD_DOB) = TO_DATE(?,'dd/MM/yyyy')"
                _command.Parameters.AddWithValue("ADD_DOB", DOB)
            End If
            ' Placeholders are bound by position, so the add order here (mobile, DOB, hospital)
            ' must follow the order in which the conditions appear in the text.
            If HoCode <> "" Then
                qry = qry + " AND MH_CODE = ? "
                _command.Parameters.AddWithValue("MH_CODE", HoCode)
            End If

            _command.CommandText = qry

            Using _dataReader As System.Data.OleDb.OleDbDataReader = _command.ExecuteReader()
                dt.Load(_dataReader)
            End Using
            _dataConnection.Close()
            Return dt
        Catch ex As Exception
            cs.SaveTextToFile(qry, Nothing, "", "")
            cs.SaveTextToFile("Failed to Get GetNonRegisteredAppointmentBooking Details :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts bills per day for one hospital, by the department type that FormType selects: OP, ER,
    ''' IP, PHARMACY, or an empty string for all four combined. Each count is taken over a DISTINCT
    ''' set of day, patient, doctor and hospital, so repeat bills collapse. For example, three bills
    ''' on one day for the same patient and doctor give a Billcount of 1. FromDate and ToDate are
    ''' dd/MM/yyyy text.
    ''' </summary>
    Public Function GetBillcountDetails(FromDate As String, ToDate As String, Optional ByVal HoCode As String = "", Optional ByVal FormType As String = "") As DataTable
        Dim cs As New AppSettings
        Dim _dataConnection As New System.Data.OleDb.OleDbConnection
        Dim _command As New System.Data.OleDb.OleDbCommand
        Dim _list As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim qry As String = ""
        Try

            _dataConnection.ConnectionString = cs.GetConnectionString()
            _dataConnection.Open()
            _command.Connection = _dataConnection
            If FormType = "OP" Then
                qry = " Select  TO_CHAR(OPD_DATE,'dd-mm-yyyy') BillDate,'OP'AS Type, count(*) Billcount,MH_CODE from "
                qry = qry + "( SELECT  DISTINCT trunc(OPD_DATE) OPD_DATE ,PT_NO,DO_CODE ,MH_CODE FROM OPBILLMAST "
                qry = qry + " Where NVL(OPN_CANCEL,'N') = 'N' AND MH_CODE =?   "
                ' If(HoCode, "") sends an empty string rather than a null reference when no
                ' hospital code is passed. Unlike the other filters in this file, the hospital
                ' condition is always part of these queries.
                _command.Parameters.AddWithValue("MH_CODE", If(HoCode, ""))

                If FromDate <> "" Then
                    qry = qry + " AND OPD_DATE >=TO_DATE(?,'dd/MM/yyyy')  "
                    _command.Parameters.AddWithValue("FromDate", FromDate)
                End If
                ' ToDate gets 23:59:59 appended and is parsed with a time mask, so bills at any
                ' time on the final day are included. The inner ORDER BY and the closing
                ' parenthesis of the subquery are appended only here, so this branch needs a
                ' non-empty ToDate to form a complete statement.
                If ToDate <> "" Then
                    qry = qry + "  AND OPD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')  ORDER BY OPD_DATE   )"
                    _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                End If
                ' The outer query groups the distinct rows by day and hospital, giving one
                ' Billcount per date.
                qry = qry + "GROUP BY OPD_DATE,MH_CODE order by OPD_DATE "


            End If

            ' ER counts only OP bills whose doctor belongs to a speciality whose description
            ' contains EMERGENCY MEDICINE, reached through DOCTOR and SPECIALITY.
            If FormType = "ER" Then
                qry = " Select  TO_CHAR(OPD_DATE,'dd-mm-yyyy') BillDate,'ER' AS Type, count(*) Billcount,MH_CODE from "
                qry = qry + "( SELECT  DISTINCT trunc(OPBILLMAST.OPD_DATE) OPD_DATE ,OPBILLMAST.PT_NO,OPBILLMAST.DO_CODE ,"
                qry = qry + " OPBILLMAST.MH_CODE,'ER' Type FROM OPBILLMAST,DOCTOR,SPECIALITY  WHERE  OPBILLMAST.DO_CODE = DOCTOR.DO_CODE AND "
                qry = qry + " SPECIALITY.SP_CODE = DOCTOR.SP_CODE  AND SPECIALITY.SPC_DESC like '%EMERGENCY MEDICINE%' "
                qry = qry + " AND NVL(OPN_CANCEL,'N') = 'N' AND MH_CODE =? "
                _command.Parameters.AddWithValue("MH_CODE", If(HoCode, ""))

                If FromDate <> "" Then
                    qry = qry + " AND OPD_DATE >=TO_DATE(?,'dd/MM/yyyy')  "
                    _command.Parameters.AddWithValue("FromDate", FromDate)
                End If
                If ToDate <> "" Then
                    qry = qry + "  AND OPD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')  ORDER BY OPD_DATE   )"
                    _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                End If
                qry = qry + "GROUP BY OPD_DATE,MH_CODE order by OPD_DATE "


            End If
            ' IP counts come from admissions keyed on the discharge date IPD_DISC. The columns are
            ' aliased OPD_DATE and MH_CODE so the shared outer query works unchanged, and no
            ' cancellation filter is applied.
            If FormType = "IP" Then
                qry = " Select  TO_CHAR(OPD_DATE,'dd-mm-yyyy') BillDate,'IP'AS Type, count(*) Billcount,MH_CODE from  "
                qry = qry + "( SELECT  DISTINCT trunc(IPD_DISC) OPD_DATE ,PT_NO,DO_CODE,IPC_MHCODE MH_CODE FROM IPADMISS "
                qry = qry + " Where  IPC_MHCODE =?   "
                _command.Parameters.AddWithValue("IPC_MHCODE", If(HoCode, ""))

                If FromDate <> "" Then
                    qry = qry + " AND IPD_DISC  >=TO_DATE(?,'dd/MM/yyyy')  "
                    _command.Parameters.AddWithValue("FromDate", FromDate)
                End If
                If ToDate <> "" Then
                    qry = qry + "  AND IPD_DISC  <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')  ORDER BY OPD_DATE )"
                    _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                End If
                qry = qry + "GROUP BY OPD_DATE,MH_CODE order by OPD_DATE "
            End If

            ' Pharmacy counts use PBILLMAST bill dates. NVL keeps rows whose BMC_CANCEL is null or
            ' N.
            If FormType = "PHARMACY" Then
                qry = " Select  TO_CHAR(OPD_DATE,'dd-mm-yyyy') BillDate,'PHARMACY'AS Type, count(*) Billcount,MH_CODE from  "
                qry = qry + "( SELECT  DISTINCT TRUNC(BMD_DATE) OPD_DATE ,PT_NO,DO_CODE ,MH_CODE FROM PBILLMAST "
                qry = qry + " Where NVL(BMC_CANCEL,'N') = 'N' and MH_CODE = ?   "
                _command.Parameters.AddWithValue("MH_CODE", If(HoCode, ""))

                If FromDate <> "" Then
                    qry = qry + " AND BMD_DATE >=TO_DATE(?,'dd/MM/yyyy')  "
                    _command.Parameters.AddWithValue("FromDate", FromDate)
                End If
                If ToDate <> "" Then
                    qry = qry + "  AND BMD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')  ORDER BY OPD_DATE   )"
                    _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                End If
                qry = qry + "GROUP BY OPD_DATE,MH_CODE order by OPD_DATE "
            End If

            ' With no FormType, the four subqueries are combined with UNION ALL inside one derived
            ' table and also grouped by Type. This gives one row per type, day and hospital,
            ' ordered by type and then day. Both dates are required here, because every block uses
            ' them unconditionally.
            If FormType.Length = 0 Then
                qry = " Select  TO_CHAR(OPD_DATE,'dd-mm-yyyy') BillDate,Type, count(*) Billcount, MH_CODE from "
                qry = qry + " (SELECT  DISTINCT trunc(OPD_DATE) OPD_DATE ,PT_NO,DO_CODE ,MH_CODE,'OP' Type  FROM OPBILLMAST "
                qry = qry + " Where NVL(OPN_CANCEL,'N') = 'N'  AND MH_CODE =? AND "
                ' Twelve positional parameters are added in placeholder order: hospital, from and
                ' to for each of the four blocks. OLE DB ignores the names, so adding them out of
                ' step would bind values to the wrong conditions.
                _command.Parameters.AddWithValue("MH_CODE", If(HoCode, ""))
                qry = qry + " OPD_DATE >=TO_DATE(?,'dd/MM/yyyy') AND OPD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')"
                _command.Parameters.AddWithValue("FromDate", If(FromDate, ""))
                _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                qry = qry + " UNION ALL "
                ' ER bills also meet the OP block's conditions, so in the combined result they are
                ' counted under both OP and ER.
                qry = qry + " SELECT  DISTINCT trunc(OPBILLMAST.OPD_DATE) OPD_DATE ,OPBILLMAST.PT_NO,OPBILLMAST.DO_CODE ,OPBILLMAST.MH_CODE,'ER' Type "
                qry = qry + " FROM OPBILLMAST,DOCTOR,SPECIALITY  Where NVL(OPN_CANCEL,'N') = 'N' AND MH_CODE =? AND  OPBILLMAST.DO_CODE = DOCTOR.DO_CODE "
                _command.Parameters.AddWithValue("MH_CODE", If(HoCode, ""))
                qry = qry + " AND SPECIALITY.SP_CODE = DOCTOR.SP_CODE  AND SPECIALITY.SPC_DESC like '%EMERGENCY MEDICINE%' AND "
                qry = qry + " OPD_DATE >=TO_DATE(?,'dd/MM/yyyy') AND OPD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')"
                _command.Parameters.AddWithValue("FromDate", If(FromDate, ""))
                _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                qry = qry + " UNION ALL "
                qry = qry + " SELECT  DISTINCT trunc(IPD_DISC) OPD_DATE ,PT_NO,DO_CODE,IPC_MHCODE MH_CODE,'IP' Type FROM IPADMISS "
                qry = qry + " Where  IPC_MHCODE =? AND IPD_DISC >=TO_DATE(?,'dd/MM/yyyy')   "
                _command.Parameters.AddWithValue("IPC_MHCODE", If(HoCode, ""))
                _command.Parameters.AddWithValue("FromDate", If(FromDate, ""))

                qry = qry + " AND IPD_DISC <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss') "
                _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
                qry = qry + " UNION ALL "
                qry = qry + " SELECT  DISTINCT TRUNC(BMD_DATE) OPD_DATE ,PT_NO,DO_CODE ,MH_CODE ,'PHARMACY' AS Type FROM PBILLMAST "
                qry = qry + " Where NVL(BMC_CANCEL,'N') = 'N' and MH_CODE = ? AND BMD_DATE >=TO_DATE(?,'dd/MM/yyyy')  "
                _command.Parameters.AddWithValue("MH_CODE", If(HoCode, ""))
                _command.Parameters.AddWithValue("FromDate", If(FromDate, ""))
                ' This closing parenthesis ends the derived table that opened before the first
                ' block.
                qry = qry + " AND BMD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')) GROUP BY Type, OPD_DATE,MH_CODE order by TYPE, OPD_DATE "
                _command.Parameters.AddWithValue("ToDate", ToDate & " 23:59:59")
            End If

            _command.CommandText = qry

            Using _dataReader As System.Data.OleDb.OleDbDataReader = _command.ExecuteReader()
                dt.Load(_dataReader)
            End Using
            _dataConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log line takes the declaring class and method names through reflection, adds the
            ' current web request's raw URL, and passes the exception object itself.
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            _command.Dispose()
            _dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the most recent outpatient visit and the most recent inpatient admission matching
    ''' the patient id and hospital code, as at most two rows tagged OP and IP. Each half is sorted
    ''' newest first inside a subquery, and the outer ROWNUM = 1 keeps that first row; applying
    ''' ROWNUM before the sort would pick an arbitrary row. Empty arguments drop their filter, so
    ''' with both empty the latest visit and the latest admission across all patients are returned.
    ''' </summary>
    Public Function GetPatientADTList(ByVal PatientId As String, ByVal HospitalCode As String) As DataTable
        Dim ClinicalUser As String = ""
        Dim cs As New AppSettings
        Dim _dataConnection As New System.Data.OleDb.OleDbConnection
        Dim _command As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable()
        Dim SqlStr As String = ""
        Try
            ClinicalUser = cs.GetClinicalUser()

            _dataConnection.ConnectionString = cs.GetConnectionString

            _dataConnection.Open()


            _command.Connection = _dataConnection
            ' When a salutation alias exists, it is prefixed to the capitalised name with a
            ' trailing space. A missing alias leaves only the name.
            SqlStr = " select * from (select 'OP' PatientType ,visitmast.pt_no  PT_NO,decode(nvl(SAC_ALIAS,''),'','',SAC_ALIAS||' ')|| INITCAP(PTC_PTNAME) PTC_PTNAME ,PTC_MOBILE,  PTC_EMAIL, "
            SqlStr = SqlStr & " initcap(doctor.DOC_NAME) DOC_NAME,decode(patient.PTC_SEX,'M','M','F','F') SEX,TO_CHAR (PTD_DOB, 'YYYY-MM-DD') PTD_DOB,PTC_NATIONALITY, "
            ' The OP half supplies empty IP_NO and DischargeDate, and the IP half an empty
            ' VSC_ENT, so both halves have the same columns in the same order for UNION ALL.
            SqlStr = SqlStr & " Speciality.DP_CODE, department.DPC_DESC, Speciality.SPC_DESC,TO_CHAR (visitmast.VSD_DATE, 'YYYY-MM-DD HH24:MI:SS') VisitDate, visitmast.VSC_ENT,''IP_NO,'' DischargeDate "
            SqlStr = SqlStr & " from visitmast, visitdetl, patient,doctor,speciality,salutation ,department,Multihospital  "
            SqlStr = SqlStr & " where visitmast.vsc_slno= visitdetl.vsc_slno and visitmast.pt_no = patient.pt_no and  "
            SqlStr = SqlStr & " doctor.do_code = visitdetl.do_code and doctor.sp_code = speciality.sp_code AND "
            SqlStr = SqlStr & " department.dp_code = speciality.dp_code And salutation.sa_code = patient.sa_code And "
            ' Multihospital is joined only as a condition, so visits whose hospital code has no
            ' Multihospital row are left out.
            SqlStr = SqlStr & " Visitmast.MH_CODe = Multihospital.MH_CODE  "
            If PatientId <> "" Then
                SqlStr = SqlStr & " and visitmast.pt_no = ? "
                _command.Parameters.AddWithValue("pt_no", PatientId)
            End If
            If HospitalCode <> "" Then
                SqlStr = SqlStr & " and visitmast.MH_CODE = ? "
                _command.Parameters.AddWithValue("MH_CODE", HospitalCode)
            End If
            SqlStr = SqlStr & "order by visitmast.VSD_DATE desc ) where rownum =1 "

            ' The text before this ends with a space and the next piece starts with one, which
            ' keeps UNION ALL separated from both halves.
            SqlStr = SqlStr & "Union all"

            SqlStr = SqlStr & " select * from (SELECT 'IP' PatientType,ipadmiss.PT_NO PT_NO,decode(nvl(SAC_ALIAS,''),'','',SAC_ALIAS||' ')|| INITCAP(ipadmiss.PTC_PTNAME) PTC_PTNAME,  patient.PTC_MOBILE,patient.PTC_EMAIL,"
            SqlStr = SqlStr & " nvl(initcap(D1.DOC_NAME),'') doc_name,decode(patient.PTC_SEX,'M','M','F','F') SEX,TO_CHAR (patient.PTD_DOB, 'YYYY-MM-DD') PTD_DOB,PTC_NATIONALITY,"
            ' VisitDate and DischargeDate are returned as sortable YYYY-MM-DD text, not as date
            ' values.
            SqlStr = SqlStr & " Speciality.DP_CODE, department.DPC_DESC, Speciality.SPC_DESC,TO_CHAR (ipadmiss.IPD_DATE, 'YYYY-MM-DD HH24:MI:SS')   VisitDate,'' VSC_ENT,ipadmiss.IP_NO ,TO_CHAR (ipadmiss.IPD_DISC, 'YYYY-MM-DD') DischargeDate "
            SqlStr = SqlStr & " FROM ipadmiss,    doctor D1,  doctor D2, salutation, speciality,  department,  Patient ,Multihospital  WHERE  "
            ' D1 is the treating doctor and supplies the name and speciality. D2 is joined on the
            ' admitting doctor code, so an admission appears only when its admitting doctor exists
            ' in DOCTOR.
            SqlStr = SqlStr & " ipadmiss.do_code = D1.do_code  and  D1.sp_code = speciality.sp_code   AND ipadmiss.IPC_ADMITDOCODE = D2.DO_CODE  "
            SqlStr = SqlStr & " And department.dp_code = speciality.dp_code And salutation.sa_code = patient.sa_code "
            SqlStr = SqlStr & " and ipadmiss.IPC_MHCODE = Multihospital.MH_CODE and salutation.sa_code = patient.sa_code "
            SqlStr = SqlStr & " AND patient.pt_no = ipadmiss.pt_no   "
            ' The IP half repeats the same filters, so each value is added a second time. With
            ' both filters set, the positional order is patient, hospital, patient, hospital.
            If PatientId <> "" Then
                SqlStr = SqlStr & "and ipadmiss.pt_no = ? "
                _command.Parameters.AddWithValue("pt_no", PatientId)
            End If
            If HospitalCode <> "" Then
                SqlStr = SqlStr & " and ipadmiss.IPC_MHCODE = ? "
                _command.Parameters.AddWithValue("IPC_MHCODE", HospitalCode)
            End If
            SqlStr = SqlStr & "order by ipadmiss.IPD_DATE desc ) where rownum =1 "
            _command.CommandText = SqlStr
            Using _ReaderUserExists As System.Data.OleDb.OleDbDataReader = _command.ExecuteReader()
                dt.Load(_ReaderUserExists)
            End Using
            _dataConnection.Close()
            Return dt
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds patients whose mobile number contains the given digits anywhere and returns PT_NO and
    ''' PTC_MOBILE for each match. The value is wrapped in % on both sides, so '4567' matches any
    ''' number containing that run. An empty value matches every row whose mobile number is not
    ''' null.
    ''' </summary>
    Public Function GetMobilePatientList(ByVal Mobilenumber As String, ByVal HospitalCode As String) As DataTable
        Dim ClinicalUser As String = ""
        Dim cs As New AppSettings
        Dim _dataConnection As New System.Data.OleDb.OleDbConnection
        Dim _command As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable()
        Dim SqlStr As String = ""
        Try
            ClinicalUser = cs.GetClinicalUser()

            _dataConnection.ConnectionString = cs.GetConnectionString

            _dataConnection.Open()


            _command.Connection = _dataConnection
            SqlStr = SqlStr & " Select PT_NO,PTC_MOBILE FROM Patient where PTC_MOBILE LIKE ?"
            _command.Parameters.AddWithValue("PTC_MOBILE", "%" & Mobilenumber & "%")
            _command.CommandText = SqlStr
            Using _ReaderUserExists As System.Data.OleDb.OleDbDataReader = _command.ExecuteReader()
                dt.Load(_ReaderUserExists)
            End Using
            _dataConnection.Close()
            Return dt
        Catch ex As Exception
            cs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _dataConnection.Dispose()
        End Try
    End Function

End Class
