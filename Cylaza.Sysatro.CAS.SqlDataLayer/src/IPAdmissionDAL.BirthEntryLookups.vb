' Read-only lookups and checks for entering a birth against an inpatient admission, all in one
' partial class. Each method stands alone: it builds a connection from the AppSettings connection
' string, runs one Oracle query with positional "?" markers, and returns either a DataTable loaded
' from a reader or a single scalar. No state is shared between calls, and no call order is
' required. On any exception the method logs through SaveTextToFile and returns a fallback value
' (Nothing, 0, an empty string or 1), so callers must tell that value apart from a real result.
' Both the logging line and GetValidIpNo read HttpContext.Current, so these methods expect to run
' inside a web request.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Data.SqlClient

Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the newborn salutation code and its alias for one hospital code, by joining
    ''' IPPARAM's newborn salutation code to SALUTATION. If IPPARAM has no row for that MH_CODE, or
    ''' its code has no matching salutation, the table comes back empty rather than Nothing.
    ''' </summary>
    Public Function GetBabySalutation(ByVal HoCode As String) As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            strSQLQuery = "Select ipc_newborn_sacode,SALUTATION.SAC_ALIAS FRom IPPARAM,salutation Where MH_CODE =? and IPPARAM.IPC_NEWBORN_SACODE=SALUTATION.SA_CODE"

            objCmd.CommandText = strSQLQuery
            ' OLE DB binds "?" markers by position, not by name. The If() passes an empty string
            ' in place of Nothing, so the parameter always has a value.
            objCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' The Using block closes the reader before Finally disposes the connection.
            ' DataTable.Load takes both the columns and every row from the reader.
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            ' The log entry records the class name, the method name, the exception message and the
            ' request's raw URL. Returning Nothing, not an empty table, is what lets a caller tell
            ' a failed query from one that found no rows.
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success path and the error path, after the Return value is
            ' set, so the command and connection are released either way.
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active delivery entries (DLC_STATUS = 'Y') as code, alias and description, sorted by
    ''' description. It takes no parameters, so every call returns the same list until the table
    ''' changes.
    ''' </summary>
    Public Function GetDeliveryForBirth() As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            ' Only the literal 'Y' counts as active. Rows with any other status, including NULL,
            ' are left out of the list.
            strSQLQuery = "SELECT  DL_CODE ,DLC_ALIAS,DLC_DESC  FROM(DELIVERYOB) WHERE DLC_STATUS ='Y' ORDER BY DLC_DESC ASC "

            objCmd.CommandText = strSQLQuery
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            ' Same error handling as the other lookups: log the error, then return Nothing in
            ' place of a table.
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active delivery types from DELIVERYTYPEOB as code, alias and description, sorted by
    ''' description in ascending order.
    ''' </summary>
    Public Function GetDeliveryTypeForBirth() As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            ' The extra spaces before ASC have no effect on the sort.
            strSQLQuery = "SELECT  DT_CODE,DTC_ALIAS,DTC_DESC FROM(DELIVERYTYPEOB) WHERE DTC_STATUS ='Y' ORDER BY DTC_DESC        ASC"

            objCmd.CommandText = strSQLQuery
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active PARA entries. The columns come back in the order code, description, alias, so
    ''' description comes before alias, unlike the two delivery lookups.
    ''' </summary>
    Public Function GetParaForBirth() As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            ' No ASC is written, but Oracle sorts ascending by default, so the order matches the
            ' other lookups.
            strSQLQuery = "SELECT PR_CODE,PRC_DESC,PRC_ALIAS FROM PARA WHERE  PRC_STATUS ='Y' ORDER BY PRC_DESC"

            objCmd.CommandText = strSQLQuery
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active GRAVIDA entries in the same shape as GetParaForBirth: code, description, alias,
    ''' sorted by description.
    ''' </summary>
    Public Function GetGravidaForBirth() As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            strSQLQuery = "SELECT GV_CODE,GVC_DESC,GVC_ALIAS FROM GRAVIDA WHERE  GVC_STATUS ='Y' ORDER BY GVC_DESC"

            objCmd.CommandText = strSQLQuery
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts birth-detail rows flagged as a primary delivery across every birth registration of
    ''' one patient, joining master to detail on BR_SLNO. Rows are counted, not registrations: two
    ''' registrations with one flagged row each give 2, and one registration with two flagged rows
    ''' also gives 2. An error returns 0, the same as finding no primary delivery.
    ''' </summary>
    Public Function GetPrimaryBirthCount(ByVal ptno As String) As Double
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dbl As Double = 0
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            strSQLQuery += "SELECT COUNT(*) "
            strSQLQuery += "FROM BRITHREGDETL, "
            strSQLQuery += "  BIRTHREGMAST "
            ' This join is what ties each detail row to its master, so the PT_NO filter on the
            ' master can pick which detail rows are counted.
            strSQLQuery += "WHERE BIRTHREGMAST.BR_SLNO = BRITHREGDETL.BR_SLNO "
            strSQLQuery += "AND BRC_PRIMDELIVERY       ='Y' "
            strSQLQuery += "AND BIRTHREGMAST.PT_NO     =?"

            objCmd.CommandText = strSQLQuery
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            ' COUNT(*) always returns exactly one row, so ExecuteScalar always has a value here.
            ' The Object it returns is converted to Double implicitly.
            dbl = objCmd.ExecuteScalar
            Return dbl

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Same count as GetPrimaryBirthCount, but leaves out one registration so it does not count
    ''' itself. For example, if a patient has registrations 101 and 102, each with one flagged row,
    ''' passing 102 returns 1.
    ''' </summary>
    Public Function GetPrimaryBirthCountSearch(ByVal ptno As String, ByVal brSlno As String) As Double
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dbl As Double = 0
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            strSQLQuery += "SELECT COUNT(*) "
            strSQLQuery += "FROM BRITHREGDETL, "
            strSQLQuery += "  BIRTHREGMAST "
            strSQLQuery += "WHERE BIRTHREGMAST.BR_SLNO = BRITHREGDETL.BR_SLNO "
            strSQLQuery += "AND BRC_PRIMDELIVERY       ='Y' "
            strSQLQuery += "AND BIRTHREGMAST.PT_NO     =? "
            ' If brSlno is Nothing it is bound as an empty string. Oracle treats an empty string
            ' as NULL, and a <> comparison with NULL is never true, so that call would count no
            ' rows.
            strSQLQuery += "AND BIRTHREGMAST.BR_SLNO  <> ?"


            objCmd.CommandText = strSQLQuery
            ' The parameters must be added in marker order: the patient number first, then the
            ' registration serial to exclude.
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            objCmd.Parameters.AddWithValue("?", If(brSlno, ""))
            dbl = objCmd.ExecuteScalar
            Return dbl

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the birth-weight panic limits and the APGAR normal range. NVL turns any missing limit
    ''' into 0, so a NULL limit reaches the caller as 0. There is no WHERE clause, so every row of
    ''' vital_normvalue is returned.
    ''' </summary>
    Public Function GetVitalNormValue() As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn
            strSQLQuery += "SELECT NVL(BIRTHWEIGHT_PANIC_MIN,0) MinWeight, "
            strSQLQuery += "  NVL(BIRTHWEIGHT_PANIC_MAX,0) MaxWeight, "
            strSQLQuery += "  NVL(VNN_APGAR_NORM_MIN,0) ApgarMin, "
            strSQLQuery += "  NVL(VNN_APGAR_NORM_MAX,0) ApgarMax "
            strSQLQuery += "FROM vital_normvalue"

            objCmd.CommandText = strSQLQuery
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt
        Catch ex As Exception
            ' On failure the method returns Nothing, not a table of zeros.
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the name, sex, salutation code, age in years and salutation alias for one patient
    ''' number. It is an inner join, so a patient whose SA_CODE has no matching salutation returns
    ''' no row at all.
    ''' </summary>
    Public Function GetPatient(ByVal ptno As String) As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            strSQLQuery = "  select patient.ptc_ptname , patient.ptc_sex , patient.sa_code , patient.PTN_YEARAGE,SALUTATION.SAC_ALIAS from patient,salutation where pt_no =? and PATIENT.SA_CODE=SALUTATION.SA_CODE "

            objCmd.CommandText = strSQLQuery
            ' The one marker is the patient number. A null ptno is bound as an empty string.
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the BR_SLNO of every birth-detail row that carries this patient number. The result
    ''' is an empty table when the patient appears in no detail row, and Nothing only on error.
    ''' </summary>
    Public Function GetChildPatient(ByVal ptno As String) As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            strSQLQuery = "  select br_slno from brithregdetl where pt_no =? "

            objCmd.CommandText = strSQLQuery
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the highest admission number for the patient whose admission period contains the given
    ''' date, within the hospital code held in session. AdmDate must be in dd/MM/yyyy form. It is
    ''' joined to the current clock time (hh:mi:ss AM) before to_date parses it, so the check
    ''' compares a full date and time.
    ''' </summary>
    Public Function GetValidIpNo(ByVal ptno As String, ByVal AdmDate As String) As String
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim objValue As String = ""
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            ' The time of day comes from sysdate, not from the caller. An admission that started
            ' later today than the current time will not match today's date.
            strSQLQuery = " SELECT max(IP_NO) FROM IPADMISS WHERE PT_NO =? and to_date(? || ' ' || to_char(sysdate,'hh:mi:ss AM'),'dd/MM/yyyy hh:mi:ss AM') between  ipd_date "
            ' A NULL ipd_disc is replaced by sysdate, so an admission with no discharge yet counts
            ' as running up to now.
            strSQLQuery = strSQLQuery & "and nvl (ipd_disc, sysdate) and IPC_MHCODE =? "

            objCmd.CommandText = strSQLQuery
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            objCmd.Parameters.AddWithValue("?", If(AdmDate, ""))
            ' The third marker is the hospital code read from Session("HoCode"), so session state
            ' must be available. A missing value is bound as an empty string.
            objCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            ' When no admission matches, MAX returns NULL. The DBNull cannot convert to String, so
            ' control passes to the Catch, which logs the error and returns an empty string.
            objValue = objCmd.ExecuteScalar
            Return objValue

        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns how many other patients already hold this registration number, so any value
    ''' above 0 means the number is in use. An error returns 1, so the number is treated as
    ''' in use.
    ''' </summary>
    Public Function CheckMultipleRegNo(ByVal regno As String, ByVal ptno As String) As Integer
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim val As Integer = 0
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            ' Rows belonging to the patient being checked are left out, so re-saving that
            ' patient's own number gives 0. If only patient A holds the number, checking it for A
            ' gives 0 and for any other patient gives 1.
            strSQLQuery = " SELECT count(*) FROM BIRTHREGMAST WHERE brc_regno = ? AND PT_NO <>? "
            objCmd.CommandText = strSQLQuery
            objCmd.Parameters.AddWithValue("?", If(regno, ""))
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            ' The COUNT result comes back as an Object and is converted to Integer implicitly.
            val = objCmd.ExecuteScalar
            Return val
        Catch ex As Exception
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 1
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns admission, bed, room type, ID proof, doctor and patient details for one IP number.
    ''' Every join is an inner join except IDPROOFS, so an admission with no matching bed, room
    ''' type, patient or doctor returns no row.
    ''' </summary>
    Public Function GetPatientDetail(ByVal ipno As String) As DataTable
        Dim objHelp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            objConn.ConnectionString = objHelp.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn

            ' MAX is an aggregate, so Oracle requires every other selected column to appear in
            ' GROUP BY. A column added to this SELECT list must also be added to the GROUP BY list
            ' below, or the query fails.
            strSQLQuery = "   SELECT MAX (IPADMISS.IP_NO) IP_NO, "
            strSQLQuery += "         BED.BDC_NO, "
            strSQLQuery += "         IPADMISS.PTC_LOADD1, "
            strSQLQuery += "         IPADMISS.PTC_LOADD2, "
            strSQLQuery += "         IPADMISS.PTC_LOADD3, "
            strSQLQuery += "         IPADMISS.PTC_LOADD4, "
            strSQLQuery += "         patient.ptn_yearage, "
            strSQLQuery += "         IPADMISS.IP_NO, "
            strSQLQuery += "         PATIENT.PTC_PTNAME, "
            strSQLQuery += "         PATIENT.RL_CODE, "
            strSQLQuery += "         PATIENT.PT_CODE, "
            strSQLQuery += "         PATIENT.RG_CODE, "
            strSQLQuery += "         PATIENT.PTC_TYPE, "
            strSQLQuery += "         BED.BD_CODE, "
            strSQLQuery += "         PATIENT.PTC_SEX,PATIENT.PTC_MOBILE, "
            strSQLQuery += "         BED.BDC_NO, "
            strSQLQuery += "         BED.RT_CODE, "
            strSQLQuery += "         ROOMTYPE.RTC_ALIAS,ROOMTYPE.RTC_DESC, "
            strSQLQuery += "         IPADMISS.IPC_STATUS, "
            strSQLQuery += "         IPADMISS.ID_CODE, "
            strSQLQuery += "         IDPROOFS.IDC_ALIAS,IDPROOFS.IDC_DESC,ROOMTYPE.RC_CODE, "
            strSQLQuery += "         IPADMISS.IPC_IDNUMBER, "
            strSQLQuery += "         IPADMISS.DO_CODE, "
            strSQLQuery += "        DOCTOR.DOC_NAME,IPADMISS.IPD_DATE "
            strSQLQuery += "    FROM ipadmiss, "
            strSQLQuery += "         bed, "
            strSQLQuery += "         patient, "
            strSQLQuery += "         roomtype, "
            strSQLQuery += "         idproofs, "
            strSQLQuery += "         DOCTOR "
            strSQLQuery += "   WHERE     BED.BD_CODE = IPADMISS.BD_CODE "
            strSQLQuery += "         AND PATIENT.PT_NO = IPADMISS.PT_NO "
            strSQLQuery += "         AND BED.RT_CODE = ROOMTYPE.RT_CODE "
            ' (+) is Oracle's outer-join marker. It keeps the admission row when ID_CODE has no ID
            ' proof, leaving IDC_ALIAS and IDC_DESC as NULL.
            strSQLQuery += "      AND IPADMISS.ID_CODE=IDPROOFS.ID_CODE(+) "
            strSQLQuery += "   AND DOCTOR.DO_CODE = IPADMISS.DO_CODE "
            ' Because IP_NO is both filtered to a single value and grouped, MAX(IP_NO) always
            ' equals that same value.
            strSQLQuery += "         AND IPADMISS.IP_NO = ? "
            strSQLQuery += "GROUP BY BED.BDC_NO, "
            strSQLQuery += "         IPADMISS.PTC_LOADD1, "
            strSQLQuery += "         IPADMISS.PTC_LOADD2, "
            strSQLQuery += "         IPADMISS.PTC_LOADD3, "
            strSQLQuery += "         IPADMISS.PTC_LOADD4, "
            strSQLQuery += "         patient.ptn_yearage, "
            strSQLQuery += "         IPADMISS.IP_NO, "
            strSQLQuery += "         PATIENT.PTC_PTNAME, "
            strSQLQuery += "         PATIENT.RL_CODE, "
            strSQLQuery += "         PATIENT.PT_CODE, "
            strSQLQuery += "         PATIENT.RG_CODE, "
            strSQLQuery += "         PATIENT.PTC_TYPE, "
            strSQLQuery += "         BED.BD_CODE, "
            strSQLQuery += "         PATIENT.PTC_SEX, "
            strSQLQuery += "         BED.BDC_NO, "
            strSQLQuery += "         BED.RT_CODE, "
            strSQLQuery += "         ROOMTYPE.RTC_ALIAS,ROOMTYPE.RTC_DESC, "
            strSQLQuery += "         IPADMISS.IPC_STATUS, "
            strSQLQuery += "         IPADMISS.ID_CODE, "
            strSQLQuery += "         IDPROOFS.IDC_ALIAS,IDPROOFS.IDC_DESC,ROOMTYPE.RC_CODE, "
            strSQLQuery += "         IPADMISS.IPC_IDNUMBER,PATIENT.PTC_MOBILE,IPADMISS.DO_CODE,DOCTOR.DOC_NAME,IPADMISS.IPD_DATE "

            objCmd.CommandText = strSQLQuery
            ' The only marker is the admission number. A null ipno is bound as an empty string.
            objCmd.Parameters.AddWithValue("?", If(ipno, ""))
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            Return dt
        Catch ex As Exception
            ' On failure the method returns Nothing, so callers must check for it before reading
            ' rows.
            objHelp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

End Class
