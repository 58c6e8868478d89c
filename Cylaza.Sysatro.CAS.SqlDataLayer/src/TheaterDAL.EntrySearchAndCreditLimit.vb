' Reads theatre-booking, surgery-search, admission and patient-discount data from an Oracle
' database over OLE DB for the TheaterDAL class. Each function opens its own connection from
' AppSettings and builds SQL text. It binds values to the positional ? markers in the order they
' appear, then loads the result into a DataTable or returns a single scalar. Several queries limit
' rows to the hospital code held in the ASP.NET session under "HoCode", so they must run inside a
' live web request. No state is shared between calls. On any exception a function logs its name
' and the request URL through AppSettings.SaveTextToFile and returns Nothing, so callers must test
' for Nothing first.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web

Imports FentaVo.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlDbType
Partial Public Class TheaterDAL

#Region "DirectBooking"
    ''' <summary>
    ''' Builds one pre-filled booking row that joins a surgery's description, duration and tax
    ''' settings for a hospital code with a theatre's description. Both halves are looked up in a
    ''' single round trip.
    ''' </summary>
    Function GetDirectBookingDetails(ByVal SrCode As String, ByVal ThCode As String, Optional ByVal mhcode As String = "") As DataTable
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The outer MAX over the UNION ALL collapses the surgery row and the theatre row into
            ' one row. Each branch fills the other's columns with '' (NULL in Oracle) or 0, so MAX
            ' picks the real value. For example, hours of 2 from the surgery branch and 0 from the
            ' theatre branch give Duration 2. With no GROUP BY, one row comes back even when
            ' nothing matches, with NULLs in the looked-up columns.
            strsql = " SELECT initcap(MAX (src_desc)) SugeryName, "
            strsql &= "       MAX (sr_code) SurgCode, "
            strsql &= "       MAX (th_code) th_code, "
            ' tbd_date is the database server's current time and TBC_RESCHEDULE is always 'N'.
            ' Neither comes from stored data.
            strsql &= "       initcap(MAX (thc_desc)) thc_desc,sysdate tbd_date,MAX(SRN_HOURS) Duration ,'N' TBC_RESCHEDULE , MAX(TXC_DESC) taxdesc , MAX(TX_CODE) taxcode , max(TXN_SALPER) PERCENTAGE ,   MAX(SRN_TAXSPLITPER) SPLITPER "
            strsql &= "  FROM ( (SELECT SURMAST.SRC_DESC, "
            strsql &= "                 surmast.SR_code, "
            strsql &= "                 '' TH_CODE, "
            strsql &= "                 '' THC_DESC,SURMAST.SRN_HOURS,TAX.TXC_DESC, TAX.TX_CODE , TAX.TXN_SALPER ,SURMAST_MULTI.SRN_TAXSPLITPER "
            strsql &= "            FROM  surmast, SURMAST_MULTI,TAX "
            ' The surgery branch needs a SURMAST_MULTI row for the given hospital code. TAX is
            ' outer-joined, so a surgery with no tax code still returns with NULL tax columns.
            ' Several matching rows are reduced column by column by MAX and are not kept as one
            ' combined row.
            strsql &= "           WHERE SURMAST.SR_code = ? AND  SURMAST_MULTI.SRC_TAXCODE = TAX.TX_CODE(+) AND SURMAST_MULTI.SR_CODE = SURMAST.SR_CODE AND SURMAST_MULTI.SRC_MHCODE = ?) "
            strsql &= "        UNION ALL "
            strsql &= "        (SELECT '' SRC_DESC, "
            strsql &= "                '' SR_code, "
            strsql &= "                THEATRE.TH_CODE, "
            strsql &= "                THEATRE.THC_DESC,0 SRN_HOURS , '' TXC_DESC, '' TX_CODE , 0 TXN_SALPER ,   0 SRN_SPLITPER "
            strsql &= "           FROM theatre "
            strsql &= "          WHERE theatre.th_code = ?))   "
            ' OLE DB ignores these names and binds by position, so the order must stay SrCode,
            ' MhCode, ThCode to match the three ? markers. A Nothing SrCode or ThCode makes Trim
            ' throw, which the Catch turns into a Nothing result.
            cmd.Parameters.AddWithValue("SrCode", SrCode.Trim)
            cmd.Parameters.AddWithValue("MhCode", If(mhcode, ""))
            cmd.Parameters.AddWithValue("ThCode", ThCode.Trim)
            cmd.CommandText = strsql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request. Outside a web request this would
            ' itself throw from inside the handler.
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, so the connection is released even when
            ' Return Nothing is taken.
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists surgeries for the session's hospital code, combining inpatient rows (tied to an
    ''' admission) and outpatient rows (tied to a visit). Newest surgery date comes first, and each
    ''' row is tagged TYPE 'IP' or 'OP'.
    ''' </summary>
    Function GetSurgeryEntrySearchData(ByVal Filter As String) As DataTable
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            strsql = " SELECT PATSURGERY.PT_NO PT_NO, "
            strsql &= "       SALUTATION.SAC_ALIAS SAC_ALIAS, "
            strsql &= "       PATIENT.PTC_PTNAME PTC_PTNAME, "
            strsql &= "       SALUTATION.SAC_ALIAS || ' ' || PATIENT.PTC_PTNAME PtName, "
            strsql &= "       PATSURGERY.IP_NO IP_NO, "
            strsql &= "       PATSURGERY.VSC_SLNO, "
            strsql &= "       PATSURGERY.TH_CODE, "
            strsql &= "       PATSURGERY.SR_SLNO SR_SLNO, "
            strsql &= "       PATSURGERY.SRD_DATE SRD_DATE, "
            strsql &= "       PATSURGERY.SRC_TYPE SRC_TYPE, "
            strsql &= "       PATSURGERY.SR_CODE SR_CODE, "
            strsql &= "       SURMAST.SRC_DESC SRC_DESC, "
            strsql &= "       USERS.USC_NAME USC_NAME, "
            strsql &= "       NVL (PATSURGERY.SRC_CANCEL, 'N') SRC_CANCEL, "
            strsql &= "       'IP' TYPE "
            ' The inpatient half is an inner join through IPADMISS, so a surgery row without a
            ' matching admission is left out of this half.
            strsql &= "  FROM PATSURGERY, "
            strsql &= "       SURMAST, "
            strsql &= "       IPADMISS, "
            strsql &= "       SALUTATION, "
            strsql &= "       USERS, "
            strsql &= "       PATIENT "
            strsql &= " WHERE     PATIENT.SA_CODE = SALUTATION.SA_CODE "
            strsql &= "       AND PATSURGERY.US_CODE = USERS.US_CODE "
            strsql &= "       AND PATSURGERY.SR_CODE = SURMAST.SR_CODE "
            strsql &= "       AND PATSURGERY.IP_NO = IPADMISS.IP_NO "
            strsql &= "       and PATSURGERY.PT_NO=PATIENT.pt_no "
            strsql &= "       AND patsurgery.PTC_MHCODE = ? "
            ' The same session value is bound twice because each UNION ALL half has its own ?
            ' marker. Removing either parameter would shift the binding.
            cmd.Parameters.AddWithValue("HoCode1", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' Filter is appended as raw SQL right after the hospital-code condition, so it must
            ' start with a connector such as AND. It may only use columns visible in this half.
            If Filter.Trim.Length > 0 Then
                strsql &= Filter.Trim
            End If
            strsql &= "UNION ALL "
            strsql &= "SELECT PATSURGERY.PT_NO PT_NO, "
            strsql &= "       SALUTATION.SAC_ALIAS SAC_ALIAS, "
            strsql &= "       PATIENT.PTC_PTNAME PTC_PTNAME, "
            strsql &= "       SALUTATION.SAC_ALIAS || ' ' || PATIENT.PTC_PTNAME PtName, "
            strsql &= "       PATSURGERY.IP_NO IP_NO, "
            strsql &= "       PATSURGERY.VSC_SLNO, "
            strsql &= "       PATSURGERY.TH_CODE, "
            strsql &= "       PATSURGERY.SR_SLNO SR_SLNO, "
            strsql &= "       PATSURGERY.SRD_DATE SRD_DATE, "
            strsql &= "       PATSURGERY.SRC_TYPE SRC_TYPE, "
            strsql &= "       PATSURGERY.SR_CODE SR_CODE, "
            strsql &= "       SURMAST.SRC_DESC SRC_DESC, "
            strsql &= "       USERS.USC_NAME USC_NAME, "
            strsql &= "       NVL (PATSURGERY.SRC_CANCEL, 'N') SRC_CANCEL, "
            strsql &= "       'OP' TYPE "
            ' The outpatient half joins VISITKEY instead of IPADMISS. A surgery linked to both an
            ' admission and a visit therefore appears once in each half.
            strsql &= "  FROM PATSURGERY, "
            strsql &= "       SURMAST, "
            strsql &= "       PATIENT, "
            strsql &= "       SALUTATION, "
            strsql &= "       USERS, "
            strsql &= "       VISITKEY "
            strsql &= " WHERE     PATIENT.SA_CODE = SALUTATION.SA_CODE "
            strsql &= "       AND PATIENT.PT_NO = PATSURGERY.PT_NO "
            strsql &= "       AND PATSURGERY.US_CODE = USERS.US_CODE "
            strsql &= "       AND PATSURGERY.SR_CODE = SURMAST.SR_CODE "
            strsql &= "       AND PATSURGERY.VSC_SLNO = VISITKEY.VSC_SLNO "
            strsql &= "       AND patsurgery.PTC_MHCODE = ? "
            cmd.Parameters.AddWithValue("HoCode2", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' The same Filter text is applied to the second half as well, so any column it names
            ' must exist in both FROM lists.
            If Filter.Trim.Length > 0 Then
                strsql &= Filter.Trim
            End If

            ' ORDER BY after the last SELECT sorts the whole union result, not just the outpatient
            ' half. SRD_DATE is the alias both halves share.
            strsql &= "ORDER BY SRD_DATE DESC "
            cmd.CommandText = strsql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the admission-time diagnosis as a plain Object from ExecuteScalar. The result is
    ''' Nothing when no admission matches both numbers and DBNull when the column is empty.
    ''' </summary>
    Public Function GetDiagnosisatAdmittime(ByVal Ptno As String, ByVal IPno As String)
        ' The New Object placed here is always replaced by the scalar result before it is
        ' returned.
        Dim Value As New Object
        Dim Ac As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            strsql = "SELECT IPC_DIAGNOSIS FROM IPADMISS WHERE IPADMISS.PT_NO=? AND IPADMISS.IP_NO=?"
            cmd.Parameters.AddWithValue("PtNo", Trim(Ptno))
            cmd.Parameters.AddWithValue("IpNo", Trim(IPno))
            cmd.CommandText = strsql
            Value = cmd.ExecuteScalar
            Return Value
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection closes it, so this Finally releases it even without an
            ' explicit Close.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the visit serial numbers for a patient on the calendar day of BookDate, limited to the
    ''' session's hospital code. The result is a one-column table, empty when there was no visit
    ''' that day.
    ''' </summary>
    Function GetVisitKeyWithDate(ByVal PtNo As String, ByVal BookDate As DateTime) As DataTable
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""

        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            strsql = " SELECT VISITKEY.VSC_SLNO FROM VISITKEY WHERE VISITKEY.PT_NO=? AND  "
            ' The day is written into the SQL as a dd/MM/yyyy literal, not bound as a parameter.
            ' The time of day in BookDate is dropped, so a booking at 14:30 matches visits from
            ' 00:00:00 through 23:59:59 of that same day.
            strsql &= " VISITKEY.VSD_DATE between  to_date('" & New ClassDbFunctions().GetDateString(BookDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strsql &= "  and to_date('" & New ClassDbFunctions().GetDateString(BookDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            strsql &= " and visitkey.VSC_MHCODE = ? "
            ' Only two ? markers remain after the date literals, bound in order: patient number,
            ' then hospital code.
            cmd.Parameters.AddWithValue("PtNo", PtNo.Trim)
            cmd.Parameters.AddWithValue("HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))

            cmd.CommandText = strsql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' This early Close is repeated in Finally. Closing an already closed OleDbConnection
            ' has no effect.
            cn.Close()
            Return dt
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient number that carries this patient's credit limit, together with the
    ''' patient's disc_bal column.
    ''' </summary>
    Function GetPatientCreditLimitDetails(ByVal PtNo As String) As DataTable
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' NVL falls back to the patient's own number when PTC_CRLIMITPTNO is NULL. A patient
            ' with no linked credit-limit number therefore gets CRDLPTNO equal to PtNo.
            strsql = " select NVL(PTC_CRLIMITPTNO,PT_NO) CRDLPTNO,disc_bal  FROM PATIENT WHERE  PT_NO=? "
            cmd.Parameters.AddWithValue("PtNo", PtNo.Trim)
            cmd.CommandText = strsql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Calls the database function available_discount for one patient number and returns its single
    ''' value as an Object, or Nothing on error.
    ''' </summary>
    Function GetCreditLimitDetailsText(ByVal CrPtNo)
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            strsql = " select available_discount(?) from dual "
            ' CrPtNo is untyped, so Convert.ToString normalises it first. A Nothing argument
            ' becomes an empty string instead of throwing.
            cmd.Parameters.AddWithValue("CrPtNo", Convert.ToString(CrPtNo))

            cmd.CommandText = strsql
            Return cmd.ExecuteScalar
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function PTWISE_DISCCHECK to validate a discount for a patient. It passes
    ''' the previous amount, the current discount and the surgery date, and returns the function's
    ''' scalar result.
    ''' </summary>
    Function getValidationDiscLimit(ByVal PtNo As String, ByVal PrevAmount As Double, ByVal CurrentDiscAmount As Double, ByVal SurgDate As DateTime)
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The amounts are inlined with InvariantCulture so the decimal mark is always a
            ' period. Under a culture that uses commas, 1250.5 would otherwise render as 1250,5
            ' and split into an extra SQL argument. The date keeps only its day part. Only PtNo is
            ' bound, as the first argument.
            strsql = " select PTWISE_DISCCHECK(?," & PrevAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & CurrentDiscAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",to_date('" & New ClassDbFunctions().GetDateString(SurgDate, "dd/MM/yyyy") & "','dd/MM/yyyy')) from dual "
            cmd.Parameters.AddWithValue("PtNo", PtNo.Trim)

            cmd.CommandText = strsql
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads a surgery request by serial number with its type, surgery name, payment type, wound
    ''' level, anaesthesia type, position and clinical flags. It returns one row per resource
    ''' assigned in PATSURREQRESOURCEDETL.
    ''' </summary>
    Function GetSurgerRequestDetails(ByVal slno As String) As DataTable
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            strsql = "SELECT SURTYPE.ST_CODE, "
            ' A correlated subquery builds the requesting doctor's display name. Periods are
            ' stripped from the salutation alias, which defaults to 'DR', and '. ' plus the name
            ' is appended. An alias of 'Dr.' therefore yields 'Dr. ' followed by the doctor name.
            strsql &= "  (SELECT REPLACE (NVL (RQSAL.SAC_ALIAS, 'DR'), '.', '') "
            strsql &= "    || '. ' "
            strsql &= "    || DOCTOR.DOC_NAME "
            strsql &= "  FROM DOCTOR, SALUTATION RQSAL "
            strsql &= "  WHERE PATSURREQMAST.RQ_DOCODE=DOCTOR.DO_CODE(+) "
            strsql &= "  AND DOCTOR.SA_CODE = RQSAL.SA_CODE(+) "
            ' Double-quoted aliases keep their mixed case in Oracle instead of being upper-cased
            ' like the other column names.
            strsql &= "  ) ""Reqdoc_Name"", "
            strsql &= "  SURTYPE.STC_DESC, "
            ' Falls back to the free-text PRC_SURGERYNAME when the request has no SURMAST entry,
            ' which the outer join on SR_CODE allows.
            strsql &= "  nvl(SURMAST.SRC_DESC,PATSURREQMAST.PRC_SURGERYNAME) SRC_DESC , "
            strsql &= "  PATSURREQMAST.SRN_HOURS, "
            strsql &= "  PATSURREQMAST.RQ_DATE, "
            strsql &= "  PATSURREQMAST.RQ_SURDATE, "
            strsql &= "  PATSURREQMAST.SP_PTCODE, "
            strsql &= "  SURGPAYTYPES.SPC_DESC ""Payment_type"", "
            ' Unset priority reads as 'L' and unset yes/no flags below read as 'N', so callers
            ' never see NULL in these columns.
            strsql &= "  NVL(PATSURREQMAST.SRC_PRIORITY,'L') SRC_PRIORITY, "
            strsql &= "  PATSURREQMAST.SW_CODE , "
            strsql &= "  SURGWOUNDLEVELS.SWC_DESC ""Wound_level"", "
            strsql &= "  PATSURREQMAST.AN_CODE , "
            strsql &= "  ANESTYPE.anc_desc ""Anaes_type"", "
            strsql &= "  ( REPLACE (NVL (SALUTATION.SAC_ALIAS, 'DR'), '.', '') "
            strsql &= "  || '. ' "
            strsql &= "  || DOCTOR.DOC_NAME) SurgenName, "
            ' Resource codes AN and SR are mapped to readable labels. Any other code gives NULL,
            ' because DECODE has no default here.
            strsql &= "  DECODE(PATSURREQRESOURCEDETL.SRC_TYPE,'AN','Anaesthesiologist', 'SR','Surgeon')SRC_TYPE, "
            strsql &= "  PATSURREQRESOURCEDETL.SRC_RESOURCETYPE, "
            strsql &= "  PATSURREQMAST.SRC_REMARKS, "
            strsql &= "  NVL(PATSURREQMAST.SRC_MEDICAL,'N') SRC_MEDICAL, "
            strsql &= "  NVL(PATSURREQMAST.SRC_SURGICAL,'N') SRC_SURGICAL, "
            strsql &= "  NVL(PATSURREQMAST.SRC_OBS ,'N') SRC_OBS , "
            strsql &= "  NVL(PATSURREQMAST.SRC_OTHER,'N') SRC_OTHER, "
            strsql &= "  PATSURREQMAST.SRC_OTHERDETAILS , "
            strsql &= "  PATSURREQMAST.SRC_SITE, "
            strsql &= "  PATSURREQMAST.SRC_SIDE , "
            strsql &= "  NVL(PATSURREQMAST.SRC_ASSTREQUIRED ,'N') SRC_ASSTREQUIRED , "
            strsql &= "  NVL(PATSURREQMAST.SRC_ISOLATIONROOM ,'N') SRC_ISOLATIONROOM , "
            strsql &= "  NVL(PATSURREQMAST.SRC_PREANAESTHAPP ,'N') SRC_PREANAESTHAPP , "
            strsql &= "  NVL(PATSURREQMAST.SRC_BLOODREQUIRED ,'N') SRC_BLOODREQUIRED , "
            strsql &= "  PATSURREQMAST.SRC_BLOODREQTYPE , "
            strsql &= "  NVL(PATSURREQMAST.SRC_BLOODINVESTIGATION ,'N') SRC_BLOODINVESTIGATION , "
            strsql &= "  PATSURREQMAST.SRC_SIGMEDICALPROB, "
            strsql &= "  PATSURREQMAST.SRC_ACCOMODATIONTYPE , "
            strsql &= "  PATSURREQMAST.SRN_BLOODREQUNITS ,SURGERYPOSITION.SSC_DESC "
            strsql &= " FROM SURTYPE, "
            strsql &= "  PATSURREQMAST, "
            strsql &= "  SURMAST, "
            strsql &= "  ANESTYPE, "
            strsql &= "  SURGWOUNDLEVELS, "
            strsql &= "  SURGPAYTYPES, "
            strsql &= "  PATSURREQRESOURCEDETL, "
            strsql &= "  DOCTOR, "
            strsql &= "  SALUTATION, "
            strsql &= "  SURGERYPOSITION "
            strsql &= "WHERE SURTYPE.ST_CODE (+)     =PATSURREQMAST.SRC_TYPE "
            ' This is the only inner join besides the serial-number filter. A request with no
            ' resource rows returns an empty table, and a request with a surgeon and an
            ' anaesthesiologist returns two rows with the master columns repeated.
            strsql &= "AND PATSURREQMAST.SR_SLNO  =PATSURREQRESOURCEDETL.SR_SLNO "
            strsql &= "AND PATSURREQMAST.SR_SLNO  =? "
            strsql &= "AND PATSURREQMAST.SR_CODE  = SURMAST.SR_CODE(+) "
            strsql &= "AND PATSURREQMAST.AN_CODE  = ANESTYPE.an_code(+) "
            strsql &= "AND PATSURREQMAST.SW_CODE  =SURGWOUNDLEVELS.SW_CODE(+) "
            strsql &= "AND PATSURREQMAST.SP_PTCODE=SURGPAYTYPES.SP_PTCODE (+) "
            strsql &= "AND DOCTOR.SA_CODE         = SALUTATION.SA_CODE(+) "
            ' DOCTOR is outer-joined to each resource row, so a resource with no doctor code still
            ' returns with a NULL SurgenName part.
            strsql &= "AND DOCTOR.DO_CODE(+)      = PATSURREQRESOURCEDETL.DO_CODE "
            strsql &= "AND PATSURREQMAST.SS_CODE  =SURGERYPOSITION.SS_CODE(+)"
            ' A Nothing serial number is bound as an empty string, which does not raise an error
            ' here.
            cmd.Parameters.AddWithValue("SlNo", If(slno, ""))
            cmd.CommandText = strsql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the IPD_VERIFIEDUPTO value for one admission as a single-column table. The table is
    ''' empty when the admission number does not exist, and the result is Nothing if the query
    ''' fails.
    ''' </summary>
    Function GetIpVerifiedDate(ByVal IpNo As String) As DataTable
        Dim Ac As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            cn.ConnectionString = Ac.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            strsql = " select IPD_VERIFIEDUPTO from ipadmiss where ip_no=? "
            ' IpNo is trimmed before binding, so a Nothing argument throws and is caught, and the
            ' method returns Nothing instead of a table.
            cmd.Parameters.AddWithValue("IpNo", IpNo.Trim)
            cmd.CommandText = strsql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            Ac = Nothing
        End Try
    End Function
#End Region

End Class
