' Read-only queries for machine scheduling: sterilisation equipment bookings, radiology bookings
' and their detail view, equipment slot blocks, radiology checklists, a patient's radiology
' history and equipment rows. Each method opens its own connection, loads one DataTable, and
' disposes the command and connection in Finally; on failure it logs through AppSettings and
' returns Nothing. Conditions are written as literal SQL: text values have single quotes doubled,
' and dates are formatted as dd/MM/yyyy with the invariant culture to match the to_date mask. The
' booking and block queries also expose start and end times as HHMM integers, so callers can
' compare them numerically.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class CssdDAL

    ''' <summary>
    ''' Returns every booking on the given machines whose start date falls between FromDate and
    ''' ToDate inclusive, with the equipment name; cancelled rows are returned too, with
    ''' CSC_CANCELLED. trunc drops the time of day, so a booking at 23:00 on ToDate still counts.
    ''' </summary>
    Public Function GetAppointmentForCSSDMachine(ByVal MachineCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim strWhere As String = ""
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim str As String = ""
        Dim i As Integer = 0
        Try
            ' Turns a comma-separated code list into a quoted IN list: "M1,M2" becomes "'M1','M2'"
            ' and "O'B" becomes "'O''B'". Quotes are doubled before commas are expanded, so the
            ' quotes added around each comma are not doubled again. Spaces are kept, so "M1, M2"
            ' yields the code ' M2'.
            MachineCode = "'" & MachineCode.Replace("'", "''").Replace(",", "','") & "'"
            strWhere = " CSSDBOOKING.EQ_CODE in (" & MachineCode & ") and trunc(CSD_STARTTIME) >= to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strWhere += " and trunc(CSD_STARTTIME) <= to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            strSQL = " SELECT  "
            strSQL += "   CSN_SLNO,  "
            strSQL += "   CSSDBOOKING.EQ_CODE,  "
            strSQL += "   EQUIPMENTS.EQ_NAME,  "
            strSQL += "   CSD_STARTTIME,  "
            strSQL += "   CSD_ENDTIME,  "
            strSQL += "   CSC_BOOKEDBY,  "
            strSQL += "   CSC_REMARKS,  "
            strSQL += "   CSC_CANCELLED,  "
            ' HH24MI read as a number gives an integer time of day: 09:05 becomes 905 and 14:30
            ' becomes 1430, which sort and compare directly.
            strSQL += "   TO_NUMBER (TO_CHAR (CSD_STARTTIME, 'HH24MI')) APBK_APPNFROM,  "
            strSQL += "   TO_NUMBER (TO_CHAR (CSD_ENDTIME, 'HH24MI')) APBK_APPNTO,"
            strSQL += "   CSSDBOOKING.ENT_DATE,trunc(CSD_STARTTIME) AS EntDate, CSC_ITEMADDED  "
            strSQL += " FROM CSSDBOOKING, EQUIPMENTS WHERE CSSDBOOKING.EQ_CODE=EQUIPMENTS.EQ_CODE "
            ' strWhere is always set above, so the machine and date conditions are always joined
            ' on with AND.
            If strWhere.Length > 0 Then
                strSQL = strSQL & " AND " & strWhere
            End If
            ' Rows are ordered by entry date first and start time second, not by start time alone.
            strSQL += " ORDER BY  ENT_DATE ,CSD_STARTTIME "
            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    '' To get radiology appoint
    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As Date, toDate As Date, Optional MhCode As String = "") As DataTable
        ' Reads radiology bookings for the listed machines over an inclusive BOOK_DATE range,
        ' optionally limited to one hospital code. Cancellation, DNA and status fields are
        ' returned for the caller to interpret rather than filtered. Rows are ordered by booking
        ' date and then from-time.
        Dim strWhere As String = ""
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim str As String = ""
        Dim i As Integer = 0

        Try
            ' The codes are quoted the same way as in GetAppointmentForCSSDMachine. Both BETWEEN
            ' bounds are inclusive once BOOK_DATE is truncated.
            MachineCode = "'" & MachineCode.Replace("'", "''").Replace(",", "','") & "'"
            'BOOK_DATE
            strWhere = " EQ_CODE in (" & MachineCode & ") and trunc(BOOK_DATE) between to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strWhere += " and to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ' An empty MhCode leaves all hospitals in. Otherwise BMC_MHCODE must equal it, with
            ' quotes doubled.
            If MhCode.Trim.Length > 0 Then
                strWhere += " and BMC_MHCODE = '" & MhCode.Replace("'", "''") & "' "
            End If
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            strSQL = " SELECT  "
            strSQL += "   BK_SLNO, EQ_CODE, EQ_TYPE_CODE,  "
            strSQL += "   REF_DOCODE, RD_CODE, PTC_NAME,  "
            strSQL += "   PT_NO, PTC_ADD1, PTC_ADD2,  "
            strSQL += "   PTC_MOBILE, PTC_EMAIL, PTC_SEX,  "
            strSQL += "   SA_CODE,  PTC_DOB, PTN_DAYAGE,  "
            strSQL += "   PTN_MONTHAGE, PTN_YEARAGE, PTC_CONFIRM,  "
            strSQL += "   REMARKS, RD_NOTES, BOOK_DATE,  "
            strSQL += "   BOOK_FRMTIME, BOOK_TOTIME, BOOK_STATUS,  "
            strSQL += "   TO_NUMBER(TO_CHAR(BOOK_FRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(BOOK_TOTIME,'HH24MI')) ApBk_AppNTo,"
            strSQL += "   BOOK_CANCEL, IS_DNA, COMPLETED_TIME,  "
            strSQL += "   ARRIVED_TIME, BMC_SLNO, RH_CODE,  "
            strSQL += "   PG_CODE, ENT_DATE, EDIT_DATE,  "
            strSQL += "   US_CODE, PTC_MARK, EMERGENCY_MARK,  "
            strSQL += "   ADV_EDDATE, DOD_EDDATE, PD_CODE,(SELECT PDC_DESC FROM PRODESCRIPTION WHERE RADIOLOGYBOOKING.PD_CODE=PRODESCRIPTION.PD_CODE) AS PROCNAME,  "
            strSQL += "   DO_CODE, BC_CODE, OU_CODE,  "
            strSQL += "   PROC_COMPLETE_REMARKS,PTC_CONFIRM AS CONFIRMAPP,IP_NO,PTC_PREFIX SALUTATION "
            ' pttype falls back to 'NO' when the patient's type is null. A booking whose PT_NO has
            ' no PATIENT row gets null instead, since the scalar subquery returns no row.
            strSQL += "   ,(SELECT nvl(B.ptc_pttype,'NO') FROM PATIENT B WHERE B.PT_NO=RADIOLOGYBOOKING.PT_NO) pttype  "
            strSQL += " FROM RADIOLOGYBOOKING "
            If strWhere.Length > 0 Then
                strSQL = strSQL & " where " & strWhere
            End If
            strSQL += " order by BOOK_DATE ,BOOK_FRMTIME "
            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a display-ready view of non-cancelled radiology bookings, with column aliases that
    ''' contain spaces. Lookup tables are joined with outer joins, so a missing doctor, procedure,
    ''' hospital or user gives null text. EQUIPMENTS is an inner join, so a booking whose EQ_CODE
    ''' has no equipment row is dropped. No ORDER BY is applied.
    ''' </summary>
    Public Function GetAppointmentDetailsByBookNo(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim strWhere As String = ""
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim str As String = ""
        Dim i As Integer = 0

        Try


            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            strSQL = "SELECT BOOK_DATE, "
            strSQL += "       EMERGENCY_MARK, "
            strSQL += "       PT_NO ""Patient Id"", "
            strSQL += "       INITCAP (SALUTATION.SAC_ALIAS || ' ' || PTC_NAME) ""Patient Name"", "
            strSQL += "       DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other') ""Gender"", "
            ' Age shows the largest non-zero unit. A year age of 0 with a month age of 3 gives '3
            ' Months', a year age of 2 gives '2 Yrs', and all three zero or null gives '0 Days'.
            strSQL += "       DECODE ( "
            strSQL += "          NVL (ptn_yearage, 0), "
            strSQL += "          0, DECODE (NVL (ptn_monthage, 0), "
            strSQL += "                     0, NVL (ptn_dayage, 0) || ' Days', "
            strSQL += "                     ptn_monthage || ' Months'), "
            strSQL += "          ptn_yearage || ' Yrs') "
            strSQL += "          ""Age"", "
            strSQL += "       INITCAP ( "
            strSQL += "          DECODE (NVL (PTC_add1, ''), '', '', PTC_add1 || ' ') "
            strSQL += "          || DECODE (NVL (PTC_Add2, ''), '', '', PTC_add2 || ' ')) "
            strSQL += "          ""Address"", "
            strSQL += "       INITCAP (DOCTOR.DOC_NAME) ""Consult Doctor"", "
            strSQL += "       INITCAP (REFHOSP.RHC_DESC) ""Reference Hospital"", "
            strSQL += "       INITCAP (REFDOCTOR.DOC_NAME) ""Reference Doctor"", "
            strSQL += "       INITCAP (PRODESCRIPTION.PDC_DESC) ""Procedure"", "
            strSQL += "       INITCAP (EQUIPMENTS.EQ_NAME) ""Equipment"", "
            strSQL += "       INITCAP (EQUIPMENT_TYPES.EQ_TYPE) ""Equipment Type"", "
            strSQL += "       PTC_MOBILE ""Mobile"", "
            strSQL += "       RD_NOTES ""Radiology Note"", "
            ' DECODE treats null as matching null, and '' is null in the database, so a missing
            ' status falls through to the PTC_MARK check: 'Y' reads Arrived and a null mark reads
            ' Non Show. Any other status or mark yields null.
            strSQL += "       DECODE (BOOK_STATUS, "
            strSQL += "               'A', 'Arrived', "
            strSQL += "               'C', 'Completed', "
            strSQL += "               '', DECODE (PTC_MARK,  'Y', 'Arrived',  '', 'Non Show')) "
            strSQL += "          ""Status"", "
            strSQL += "       TO_CHAR (BOOK_FRMTIME, 'HH:MI:SS AM') ""From"", "
            strSQL += "       TO_CHAR (BOOK_TOTIME, 'HH:MI:SS AM') ""To"", "
            strSQL += "       REMARKS, "
            strSQL += "       COMPLETED_TIME ""Completed Time"", "
            strSQL += "       USERS.USC_NAME ""User"",RADIOLOGYBOOKING.PD_CODE,RADIOLOGYBOOKING.IP_NO,RADIOLOGYBOOKING.RBN_ORALCHARGE,RADIOLOGYBOOKING.RBN_IVCHARGE,NVL(PRODESCRIPTION.PDN_RATE,0) PDN_RATE,NVL(RDN_TOKEN,0) RDN_TOKEN "
            strSQL += "  FROM RADIOLOGYBOOKING, "
            strSQL += "       EQUIPMENTS, "
            strSQL += "       EQUIPMENT_TYPES, "
            strSQL += "       REFDOCTOR, "
            strSQL += "       REFHOSP, "
            strSQL += "       DOCTOR, "
            strSQL += "       PRODESCRIPTION, "
            strSQL += "       SALUTATION, "
            strSQL += "       USERS "
            strSQL += " WHERE     USERS.US_CODE(+) = RADIOLOGYBOOKING.US_CODE "
            strSQL += "       AND SALUTATION.SA_CODE(+) = RADIOLOGYBOOKING.SA_CODE "
            strSQL += "       AND PRODESCRIPTION.PD_CODE(+) = RADIOLOGYBOOKING.PD_CODE "
            strSQL += "       AND EQUIPMENTS.EQ_CODE = RADIOLOGYBOOKING.EQ_CODE "
            strSQL += "       AND EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = RADIOLOGYBOOKING.EQ_TYPE_CODE "
            strSQL += "       AND REFDOCTOR.DO_CODE(+) = RADIOLOGYBOOKING.REF_DOCODE "
            strSQL += "       AND REFHOSP.RH_CODE(+) = RADIOLOGYBOOKING.RH_CODE "
            strSQL += "       AND DOCTOR.DO_CODE(+) = RADIOLOGYBOOKING.DO_CODE "
            strSQL += "       AND NVL (RADIOLOGYBOOKING.BOOK_CANCEL, 'N') <> 'Y' "
            ' An empty BookNo removes the booking filter, leaving every non-cancelled booking that
            ' _sFilter allows. _sFilter is appended as written, so it must begin with AND.
            If Not BookNo = "" Then
                strSQL = strSQL & " AND RADIOLOGYBOOKING.BK_SLNO='" & BookNo.Replace("'", "''") & "' "
            End If
            If _sFilter <> "" Then
                strSQL += _sFilter
            End If

            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the active checklist items (RCC_STATUS 'Y') for one procedure code.
    ''' </summary>
    Public Function GetRadiologyCheckList(Optional ByVal Pd_Code As String = "") As DataTable
        Dim strWhere As String = ""
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim str As String = ""
        Dim i As Integer = 0

        Try


            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            strSQL = " SELECT RCC_CHECKLIST, "
            strSQL += "       RCC_STATUS, "
            strSQL += "       RCC_US_CODE, "
            strSQL += "       RC_SLNO "
            ' An empty Pd_Code compares PD_CODE to '', which the database treats as null, so no
            ' rows match and an empty table is returned.
            strSQL += "  FROM RADIOCHECKLISTMAST WHERE RCC_STATUS='Y'AND PD_CODE='" & Replace(Pd_Code, "'", "''") & "' "
            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns slot blocks on the listed machines whose block date falls in the inclusive range, in
    ''' order of date and start time. BLOCK_CANCEL is returned rather than filtered, so callers must
    ''' skip cancelled blocks themselves.
    ''' </summary>
    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim strWhere As String = ""
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim str As String = ""
        Dim i As Integer = 0

        Try

            sMachines = "'" & sMachines.Replace("'", "''").Replace(",", "','") & "'"
            strWhere = " EQ_CODE in (" & sMachines & ") and trunc(EQ_BLOCKDATE) between to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strWhere += " and to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            strSQL = " SELECT  "
            strSQL += "EQ_BLOCK_NO, EQ_TYPE_CODE, EQ_CODE,  "
            strSQL += "   EQ_BLOCKDATE, EQ_BLOCKFROMTIME, EQ_BLOCKTOTIME,  "
            ' These use the same ApBk_AppNFrom and ApBk_AppNTo names and HHMM form as the booking
            ' queries, so blocks and bookings can be compared column for column.
            strSQL += "   TO_NUMBER(TO_CHAR(EQ_BLOCKFROMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(EQ_BLOCKTOTIME,'HH24MI')) ApBk_AppNTo,"
            strSQL += "   REMARKS, BLOCK_CANCEL, ENT_DATE,  "
            strSQL += "   EDIT_DATE, US_CODE "
            strSQL += "FROM EQUIPMENTBLOCK "
            If strWhere.Length > 0 Then
                strSQL = strSQL & " where " & strWhere
            End If
            strSQL += " order by EQ_BLOCKDATE, EQ_BLOCKFROMTIME "
            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists one patient's radiology bookings with a derived status, newest first, numbered by
    ''' ROW_NUMBER. With FutureApp False, the lower bound is ToDate minus nBackDays days; for
    ''' example, 30 back days gives a bound 30 days before ToDate. With FutureApp True, the lower
    ''' bound is today. In both cases only a lower bound on BOOK_DATE is applied.
    ''' </summary>
    Public Function GetMachineAppointmentHistory(ByVal PTNO As String, ByVal ToDate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim strFromDate As Date
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim _UserGroupCol As New List(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            ' strFromDate is computed only in history mode. In future mode it keeps its default
            ' value and is not read.
            If FutureApp = False Then
                strFromDate = ToDate.AddDays(-1 * nBackDays)
            End If
            cm.Connection = cn
            ' The equipment name is returned in a column named DOC_NAME.
            strSQL = "   SELECT ROW_NUMBER() OVER (ORDER BY PTD_DATETIME DESC) SLNO, PTD_DATETIME , INITCAP(EQ_NAME) DOC_NAME , STATUS ,PTC_REMARKS, VAL, APPSTATUS,  "
            strSQL += "  PT_NO, PATIENTNAME  "
            strSQL += " FROM (  "
            strSQL += " SELECT  "
            strSQL += " RADIOLOGYBOOKING.BOOK_DATE,  "
            ' PTD_DATETIME merges the booking date with the from-time, seconds set to 00, so rows
            ' sort by the actual slot start.
            strSQL += " TO_DATE(TO_CHAR(RADIOLOGYBOOKING.BOOK_DATE,'dd/MM/yyyy') || ' ' || TO_CHAR(RADIOLOGYBOOKING.BOOK_FRMTIME,'hh24:mi') || ':00','dd/MM/yyyy hh24:mi:ss') PTD_DATETIME, "
            strSQL += " EQUIPMENTS.EQ_NAME , "
            ' Status precedence runs as follows: a visit mark wins, then cancellation, then a date
            ' before today reads Not Visited, and anything else is Pending. A cancelled booking
            ' that was marked visited therefore still shows Visited.
            strSQL += " DECODE(RADIOLOGYBOOKING.PTC_MARK ,'Y','Visited',DECODE( RADIOLOGYBOOKING.BOOK_CANCEL,'Y','Cancelled',DECODE(sign(trunc(RADIOLOGYBOOKING.BOOK_DATE)-trunc(sysdate)),-1,'Not Visited','Pending'))) Status ,  "
            strSQL += " RADIOLOGYBOOKING.REMARKS PTC_REMARKS,  "
            ' val is 1 for visited or completed bookings and 0 otherwise. APPSTATUS reads Reserved
            ' while the slot's end time is still in the future.
            strSQL += " DECODE(RADIOLOGYBOOKING.PTC_MARK,'Y',1,DECODE( RADIOLOGYBOOKING.BOOK_STATUS,'C',1,0)) val , CASE WHEN RADIOLOGYBOOKING.BOOK_TOTIME >sysdate THEN 'Reserved' ELSE 'Previous Appointments' END AS  APPSTATUS,  "
            strSQL += " RADIOLOGYBOOKING.PT_NO, INITCAP(PATIENT.PTC_PTNAME) PATIENTNAME  "
            strSQL += " FROM RADIOLOGYBOOKING, EQUIPMENTS,PATIENT "
            strSQL += " WHERE EQUIPMENTS.EQ_CODE =RADIOLOGYBOOKING.EQ_CODE AND RADIOLOGYBOOKING.PT_NO=PATIENT.PT_NO   "
            If FutureApp = True Then
                strSQL += "AND trunc(RADIOLOGYBOOKING.BOOK_DATE ) >= trunc(SYSDATE)  "
            Else
                strSQL += "AND trunc(RADIOLOGYBOOKING.BOOK_DATE ) >= To_Date('" & strFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            strSQL += " AND RADIOLOGYBOOKING.PT_NO = '" & PTNO.Trim.Replace("'", "''") & "'"
            strSQL += ") order by  PTD_DATETIME desc "
            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()

            Return dt
        Catch ex As Exception
            ' The failing SQL text is logged on its own, before the exception details.
            _AppSettings.SaveTextToFile(strSQL, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all EQUIPMENTS columns: for every machine when EquipCode is blank, or for the single
    ''' exact match on the trimmed code.
    ''' </summary>
    Public Function RetrieveEquipDt(Optional ByVal EquipCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim _UserGroupCol As New List(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            strSQL = "select * from EQUIPMENTS "
            If EquipCode.Trim.Length > 0 Then
                strSQL = strSQL & " where EQ_CODE='" & EquipCode.Trim.Replace("'", "''") & "'"
            End If
            With cm
                .CommandText = strSQL
                Using rdr As OleDbDataReader = .ExecuteReader()
                    dt.Load(rdr)
                End Using
            End With
            cn.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile(strSQL, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
