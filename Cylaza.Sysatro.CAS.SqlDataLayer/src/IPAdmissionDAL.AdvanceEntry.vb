' Reads and checks inpatient advance-receipt data in an Oracle database over OleDb: identifiers
' and serial numbers from database functions called through dual, patient and admission details,
' active banks, cash-close and day-close coverage, and search and detail rows for receipts. Each
' method is self-contained: it builds a connection from the AppSettings connection string, runs
' one command with positional "?" parameters, and disposes the command and connection in Finally.
' On any exception the method logs the method name, message and current request URL through
' SaveTextToFile and returns Nothing, or an empty string for the two close checks, so callers must
' test the result before using it.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the single value that the database function FIND_IPNO computes from the patient
    ''' number and hospital code, as a string.
    ''' </summary>
    Public Function findIpno(ByVal ptNo As String, ByVal Hocode As String) As String
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim retids As String = ""

        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con


            sqlstr = " select FIND_IPNO( ?,?)  from dual  "
            cmd.CommandText = sqlstr
            ' OleDb ignores parameter names and binds by position, so these two calls must stay in
            ' the same order as the placeholders in FIND_IPNO(?,?). A Nothing argument is sent as
            ' an empty string rather than left unbound.
            cmd.Parameters.AddWithValue("?", If(ptNo, ""))
            cmd.Parameters.AddWithValue("?", If(Hocode, ""))
            ' Concatenating with "" turns a NULL (DBNull) function result into "" instead of
            ' failing the String conversion, so this method returns "" when no value is found and
            ' Nothing only on error.
            retids = cmd.ExecuteScalar() & ""
            Return retids

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so the handler expects to run inside
            ' an ASP.NET request. The same logging pattern is repeated in every method below.
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and the error path, so the connection is released
            ' even after the early Return inside Try.
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Loads one row per admission of the given patient, with salutation, address, age parts, photo
    ''' name, the hospital image path and bed and room labels. The first row is the most recent
    ''' admission.
    ''' </summary>
    Public Function GetPatientInfo(ByVal PtNo As String, ByVal Mhcode As String) As DataTable
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim dt As New DataTable


        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con

            sqlstr = "SELECT PATIENT.PT_NO, "
            sqlstr &= "         SALUTATION.SAC_ALIAS, "
            sqlstr &= "         PATIENT.ptc_ptname, "
            sqlstr &= "         PATIENT.ptc_loadd1, "
            sqlstr &= "         PATIENT.PTC_PATIENTIMAGENAME PtPhoto, "
            sqlstr &= "         IPADMISS.IP_NO, "
            sqlstr &= "         IPADMISS.IPD_DATE, "
            sqlstr &= "         PATIENT.ptc_loadd2, "
            sqlstr &= "         PATIENT.PTC_LOADD3, "
            sqlstr &= "         PATIENT.PTC_LOADD4, "
            sqlstr &= "         PATIENT.ptc_mobile, "
            sqlstr &= "         PATIENT.PTD_DATE, "
            sqlstr &= "         IPADMISS.DMC_SLNO, "
            sqlstr &= "         patient.ptn_yearage, "
            sqlstr &= "         patient.ptn_monthage, "
            sqlstr &= "         patient.ptn_dayage, "
            sqlstr &= "         patient.ptc_sex, "
            sqlstr &= "         patient.PTC_TYPE, "
            sqlstr &= "         HOSPITAL.HOC_WEB_IMAGEPATH PATH, "
            sqlstr &= "         BED.BDC_NO, "
            sqlstr &= "         ROOMMASTER.RMC_ALIAS "
            sqlstr &= "    FROM patient, "
            sqlstr &= "         salutation, "
            sqlstr &= "         hospital, "
            sqlstr &= "         ipadmiss, "
            sqlstr &= "         bed, "
            sqlstr &= "         roommaster "
            sqlstr &= "   WHERE     PATIENT.SA_CODE = SALUTATION.SA_CODE "
            sqlstr &= "         AND PATIENT.PT_NO = ? "
            ' HOSPITAL has no join condition to the other tables, only this code filter, so each
            ' admission row is paired with each hospital row matching the code, which supplies the
            ' PATH column. An unknown code yields no rows.
            sqlstr &= "         AND HOSPITAL.HO_CODE = ? "
            sqlstr &= "         AND IPADMISS.PT_NO = PATIENT.PT_NO "
            ' The Oracle (+) markers make BED and ROOMMASTER outer joins, so an admission without
            ' a bed still appears with BDC_NO and RMC_ALIAS empty. PATIENT and SALUTATION are
            ' inner-joined, so a patient whose SA_CODE has no salutation row returns nothing.
            sqlstr &= "         and BED.BD_CODE(+)=IPADMISS.BD_CODE "
            sqlstr &= "         and BED.RM_CODE=ROOMMASTER.RM_CODE(+) "
            ' Newest admission date first. For example, with admissions on two dates, row 0 holds
            ' the later IP_NO.
            sqlstr &= "ORDER BY IPADMISS.IPD_DATE DESC "

            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(PtNo, ""))
            cmd.Parameters.AddWithValue("?", If(Mhcode, ""))

            ' DataTable.Load takes its column names from the reader, so the aliases PtPhoto and
            ' PATH become the column names callers see.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists active banks (BKC_STATUS = 'Y') for the hospital code held in the session, as code and
    ''' description columns.
    ''' </summary>
    Public Function GetBank() As DataTable
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim dt As New DataTable


        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = " select BKC_CODE, BKC_DESC from BANKMAST where BKC_STATUS='Y' AND BKC_MHCODE=?"

            cmd.CommandText = sqlstr
            ' The hospital code comes from Session("HoCode") rather than a parameter. If that
            ' session entry is missing, ToString throws, and the method logs and returns Nothing.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the value that GEN_ADVANCE_NO_JJ computes from the given code.
    ''' </summary>
    Public Function GetAdvNo(ByVal CntrCode As String) As String
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim AdvNo As String = ""
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = "select GEN_ADVANCE_NO_JJ(?) from dual"
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(CntrCode, ""))
            ' ExecuteScalar returns Object, which VB converts to String on assignment. A NULL
            ' result cannot be converted, so it ends in Catch and the method returns Nothing
            ' rather than "".
            AdvNo = cmd.ExecuteScalar
            Return AdvNo
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts cash-close detail rows of type 'IP Advance' for the user, on or after the given date,
    ''' whose serial range contains ARSLNO. The count comes back as a string, so "0" means no such
    ''' cash close covers the receipt.
    ''' </summary>
    Public Function ChkcashclosedoneY(ByVal USCODE As String, ByVal ARSLNO As String, ByVal arddate As DateTime) As String

        Dim MyAppSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim id As String = ""

        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = ""
            sqlstr &= "SELECT COUNT(*) "
            sqlstr &= "FROM CASHCLOSEMAST, "
            sqlstr &= "  CASHCLOSEDETL "
            sqlstr &= "WHERE CASHCLOSEMAST.CMC_SLNO     = CASHCLOSEDETL.CMC_SLNO "
            sqlstr &= "AND CASHCLOSEMAST.US_CODE        = ? "
            ' The date is sent as text and parsed by Oracle with a 12-hour mask plus meridian, so
            ' the .NET format string further down must produce exactly this layout.
            sqlstr &= "AND CASHCLOSEMAST.CMD_DATE      >=  TO_DATE (?, 'dd/MM/yyyy hh:mi:ss AM') "
            sqlstr &= "AND CASHCLOSEDETL.CDC_TRANSTYPE IN('IP Advance') "
            sqlstr &= "AND (? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL)"

            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(USCODE, ""))
            ' InvariantCulture keeps the separators and the AM/PM designator fixed regardless of
            ' server culture. For example, a time of 14:07:09 is written as "02:07:09 PM", which
            ' the hh:mi:ss AM mask reads back as 14:07:09.
            cmd.Parameters.AddWithValue("?", arddate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("?", If(ARSLNO, ""))
            ' COUNT(*) never returns NULL, so the scalar always converts to a digit string such as
            ' "0" or "2".
            id = cmd.ExecuteScalar()
            con.Close()
            Return id
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns "" on error rather than Nothing, which a caller comparing the result with
            ' "0" sees as a non-zero answer.
            Return ""
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts IPDAYCLOSE rows for the given code whose receipt range DAC_FROM_RP to DAC_TO_RP
    ''' contains ARSLNO, returned as a string count as in the method above.
    ''' </summary>
    Public Function ChkcashclosedoneN(ByVal cncode As String, ByVal ARSLNO As String) As String
        Dim MyAppSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim id As String = ""
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = ""
            sqlstr &= "SELECT COUNT(*) "
            sqlstr &= "FROM IPDAYCLOSE "
            sqlstr &= "WHERE ? BETWEEN IPDAYCLOSE.DAC_FROM_RP AND IPDAYCLOSE.DAC_TO_RP "
            sqlstr &= "AND CN_CODE =?"
            cmd.CommandText = sqlstr
            ' The serial number is bound first and the code second, because the BETWEEN
            ' placeholder comes before CN_CODE in the SQL.
            cmd.Parameters.AddWithValue("?", If(ARSLNO, ""))
            cmd.Parameters.AddWithValue("?", If(cncode, ""))
            id = cmd.ExecuteScalar()
            con.Close()
            Return id
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the value that GEN_ADV_SLNO computes from the financial year and hospital code. As
    ''' in GetAdvNo, a NULL result leads to Nothing.
    ''' </summary>
    Public Function GetAdvSlNo(ByVal Finyear As String, ByVal HoCode As String) As String
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim AdvSlNo As String = ""
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = " select GEN_ADV_SLNO(?,?) from dual "
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(Finyear, ""))
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            AdvSlNo = cmd.ExecuteScalar

            Return AdvSlNo
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the raw result of CHK_EDIT_REC for the IP number and hospital code. The caller
    ''' decides how to interpret it.
    ''' </summary>
    Public Function CheckDischargeStatus(ByVal IpNo As String, ByVal HoCode As String) As String
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim BillSlNo As String = ""
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = " select CHK_EDIT_REC( ?,?) from dual"
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(IpNo, ""))
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            BillSlNo = cmd.ExecuteScalar
            Return BillSlNo
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the database server's sysdate, not the web server's clock. VB's implicit
    ''' Date-to-String conversion produces the text, so its format follows the current culture.
    ''' </summary>
    Public Function GetAdvDate() As String
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim AdvDate As String = ""
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = " select sysdate from dual "
            cmd.CommandText = sqlstr
            AdvDate = cmd.ExecuteScalar
            Return AdvDate
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns advance receipts with patient name, salutation, type, amount, cancel flag and
    ''' entering user's name, restricted by a caller-built condition and sorted newest first.
    ''' </summary>
    Public Function GetAdvanceSearchData(ByVal _Filter As String) As DataTable
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' ARD_DATE is formatted by Oracle into a dd/mm/yyyy hh:mi:ss AM string, so the
            ' DataTable column holds text, not a date. PATIENT is joined only to require a
            ' matching patient row and contributes no column.
            sqlstr = " SELECT  IPADVANCE.AR_no,IPADVANCE.AR_SLNO ,to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY hh:mi:ss AM') ARD_DATE , " & _
" IPADMISS.PT_NO , " & _
" IPADVANCE.IP_NO , " & _
" IPADVANCE.ARN_AMOUNT, " & _
"   IPADVANCE.ARC_CANCEL ,SALUTATION.SAC_ALIAS, " & _
" IPADMISS.PTC_PTNAME ,IPADVANCE.ARC_TYPE , " & _
"  IPADVANCE.ARC_DESCRIPTION , users.usc_name " & _
"    FROM IPADVANCE ,IPADMISS,SALUTATION,users,Patient " & _
" WHERE   (IPADVANCE.IP_NO = IPADMISS.IP_NO ) and " & _
"  (SALUTATION.SA_CODE = IPADMISS.SA_CODE) and " & _
" IPADVANCE.us_code = users.us_code and IPADMISS.PT_NO=Patient.pt_no and"
            ' The fixed SQL ends with "and" and no trailing space, so _Filter must supply the last
            ' condition and begin with a space or parenthesis. The fragment is placed into the
            ' statement as-is, with no parameters.
            sqlstr += _Filter
            sqlstr += "   " & _
" ORDER BY IPADVANCE.ARD_DATE desc ,IPADVANCE.AR_no  "
            cmd.CommandText = sqlstr

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads every field of one advance receipt, identified by AR_SLNO, together with admission,
    ''' patient, bed and room details, for display or editing. Dates are converted to text by
    ''' Oracle.
    ''' </summary>
    Public Function AdvanceDetails(ByVal ArSlNo As String) As DataTable
        Dim MyAppSettings As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = MyAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            sqlstr = "SELECT IPADMISS.PT_NO, "
            sqlstr &= "       IPADVANCE.ARN_AMOUNT,            "
            sqlstr &= "       IPADVANCE.ARC_CRCODE, "
            sqlstr &= "       IPADVANCE.ARC_TYPE, "
            sqlstr &= "       IPADVANCE.ARC_CHEQUNO, "
            sqlstr &= "      to_char(IPADVANCE.ARC_CHEQDATE,'dd/mm/YYYY') ARC_CHEQDATE, "
            sqlstr &= "       IPADVANCE.ARC_BANK, "
            sqlstr &= "       IPADVANCE.ARc_ref, "
            sqlstr &= "       IPADVANCE.ARC_DESCRIPTION, "
            sqlstr &= "       IPADVANCE.AR_no, "
            sqlstr &= "       IPADVANCE.ARc_finyear, "
            sqlstr &= "       IPADVANCE.IP_NO, "
            sqlstr &= "        to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY hh:mi:ss AM') ARD_DATE, "
            sqlstr &= "       IPADVANCE.ARN_REFUND, "
            sqlstr &= "       IPADVANCE.AR_SLNO, "
            sqlstr &= "       IPADVANCE.ARC_CANCEL, "
            sqlstr &= "       IPADVANCE.US_CODE, "
            sqlstr &= "       IPADVANCE.ARC_DISBILLONLY, "
            sqlstr &= "       IPADVANCE.ARN_EXRATE, "
            ' A constant zero column, so callers get a Currency_total field without any stored
            ' value behind it.
            sqlstr &= "       0.00 AS Currency_total, "
            sqlstr &= "       IPADMISS.PTC_PTNAME, "
            sqlstr &= "       IPADMISS.SA_CODE, "
            sqlstr &= "       IPADMISS.BD_CODE, "
            sqlstr &= "       to_char(IPADMISS.IPD_DATE,'dd/mm/YYYY hh:mi:ss AM') IPD_DATE, "
            sqlstr &= "       IPADMISS.do_CODE, "
            sqlstr &= "       IPADVANCE.ARC_ENT, "
            sqlstr &= "       IPADMISS.ptc_loadd1, "
            sqlstr &= "       IPADMISS.ptc_loadd2, "
            sqlstr &= "       IPADMISS.ptc_loadd3, "
            sqlstr &= "       IPADMISS.ptc_loadd4, "
            sqlstr &= "       SALUTATION.SAC_ALIAS, "
            sqlstr &= "       IPADMISS.pt_code, "
            sqlstr &= "       IPADMISS.BD_CODE, "
            ' Maps the sex code to a label: F, M, T and O map to their words, and any other code
            ' or NULL falls to 'Other'.
            sqlstr &= "       DECODE (PATIENT.ptc_sex, 'F', 'Female','M', 'Male','T','Transgender','O','Other','Other') AS ptc_sex, "
            ' Age text uses the largest non-zero unit. For example, year 0 and month 3 give "3
            ' Months"; year 2 gives "2 Years"; year, month and day all NULL give "0 Days".
            sqlstr &= "       DECODE ( "
            sqlstr &= "          NVL (PATIENT.ptn_yearage, 0), "
            sqlstr &= "          0, DECODE (NVL (PATIENT.ptn_monthage, 0), "
            sqlstr &= "                     0, TO_CHAR (NVL (PATIENT.ptn_dayage, 0)) || ' Days', "
            sqlstr &= "                     TO_CHAR (PATIENT.ptn_monthage) || ' Months'), "
            sqlstr &= "          TO_CHAR (PATIENT.ptn_yearage) || ' Years') "
            sqlstr &= "          AS ptc_age, "
            sqlstr &= "       IPADVANCE.CN_CODE, "
            sqlstr &= "       arc_transfer, "
            sqlstr &= "       IPADMISS.dmc_slno, "
            sqlstr &= "       IPADVANCE.IAC_MHCODE, "
            sqlstr &= "       arc_cardno, "
            sqlstr &= "       arc_cardname, "
            sqlstr &= "        to_char(ard_expdate,'dd/mm/YYYY') ard_expdate, "
            sqlstr &= "       arc_cardappcode, "
            sqlstr &= "       ARN_CASH, "
            sqlstr &= "       ARN_CHEQUE, "
            sqlstr &= "       ARN_CARD, "
            sqlstr &= "       ARC_CCAUTHCODE, "
            sqlstr &= "       arN_NEFT, "
            sqlstr &= "       arC_NEFTREFNO, "
            sqlstr &= "        to_char(arD_NEFTDATE,'dd/mm/YYYY') arD_NEFTDATE, "
            sqlstr &= "       arC_HOSBKCCODE, "
            sqlstr &= "       arC_NEFTBANK, "
            ' The raw age parts are also returned with NULL replaced by 0, so callers can do
            ' arithmetic without checking for DBNull.
            sqlstr &= "       PATIENT.PTC_MOBILE,NVL (PATIENT.ptn_yearage, 0) ptn_yearage,NVL (PATIENT.ptn_monthage, 0) ptn_monthage,NVL (PATIENT.ptn_dayage, 0) ptn_dayage, "
            sqlstr &= "       Ipadvance.Arc_Pan, "
            sqlstr &= "       BED.BDC_NO, "
            sqlstr &= "        ROOMMASTER.RMC_ALIAS, "
            ' Joins the hospital bank code and SW_CODE with a comma, for example "B1" and "S2"
            ' give "B1,S2". Oracle treats NULL as empty in ||, so both NULL give ",".
            sqlstr &= "     (IPADVANCE.arC_HOSBKCCODE || ',' || IPADVANCE.SW_CODE)SW_CODE, "
            sqlstr &= "        IPADVANCE.BP_CODE "
            sqlstr &= "  FROM IPADVANCE, "
            sqlstr &= "       IPADMISS, "
            sqlstr &= "       SALUTATION, "
            sqlstr &= "       PATIENT, "
            sqlstr &= "       BED, "
            sqlstr &= "       ROOMMASTER "
            sqlstr &= " WHERE     (IPADVANCE.IP_NO = IPADMISS.IP_NO) "
            ' Filtering on AR_SLNO selects one receipt, so a normal result has zero or one row.
            sqlstr &= "       AND ( (IPADVANCE.AR_SLNO = ?)) "
            sqlstr &= "       AND (SALUTATION.SA_CODE = IPADMISS.SA_CODE) "
            sqlstr &= "       AND (IPADMISS.PT_NO = PATIENT.PT_NO) "
            ' BED and ROOMMASTER are outer-joined as in GetPatientInfo, so a receipt whose
            ' admission has no bed still returns, with BDC_NO and RMC_ALIAS empty.
            sqlstr &= "       AND BED.BD_CODE(+)    =IPADMISS.BD_CODE "
            sqlstr &= "       AND BED.RM_CODE       =ROOMMASTER.RM_CODE(+) "
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(ArSlNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing rather than an empty table on error, so callers must tell a failed
            ' query apart from a missing receipt.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
