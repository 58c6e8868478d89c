' Reads inpatient-admission lookup data from an Oracle database over OLE DB: admission types and
' reasons, inpatient parameters, common procedures, free beds and their open allocations, patient
' payment-type records, patient type, the latest discharged admission and a patient's inpatient
' number. Each method stands alone. It builds a connection from AppSettings.GetConnectionString,
' runs one query and disposes the command and connection in Finally. No connection or state is
' shared between calls, so they can be made in any order. Inputs go through positional "?"
' parameters, except the admission date in ValidPatientCount, which is formatted into the SQL
' text. On an exception the error is logged through SaveTextToFile and the method returns Nothing,
' or 0 for the count methods, instead of rethrowing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports System.Linq
Imports System.Web.HttpContext
Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Returns active admission types (ADC_STATUS 'Y') with code, alias, description and type,
    ''' ordered by description, or Nothing if the query fails.
    ''' </summary>
    Public Function GetAdmissionType() As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtreasonAdmission As New DataTable
        Dim strSQL As String = ""


        Try
            ' A failure to build or open the connection also lands in the Catch, so the caller
            ' gets Nothing rather than an exception.
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            strSQL = " SELECT AD_CODE,ADC_ALIAS,ADC_DESCRIPTION,ADC_TYPE   "
            strSQL = strSQL & "FROM admissiontype    "
            strSQL = strSQL & "WHERE ADC_STATUS ='Y'   "
            strSQL = strSQL & "ORDER BY ADC_DESCRIPTION ASC  "

            oledbCmd1.Connection = OleDbConn1
            oledbCmd1.CommandText = strSQL
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                ' Load drains the reader into the table while the connection is still open, so the
                ' returned DataTable stays usable after the connection is closed and disposed.
                dtreasonAdmission.Load(oledbReader1)
            End Using
            ' Close is reached only on success. The Dispose calls in Finally release the
            ' connection on the error path too, and they also run after the Return below.
            OleDbConn1.Close()
            Return dtreasonAdmission

        Catch ex As Exception
            ' The log text reads Current.Request.RawUrl from the HTTP context, so this handler
            ' expects to run inside a web request; every method below uses the same handler.
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns active admission reasons with their RSN_DAYS value, optionally narrowed to those
    ''' whose description contains filter, ignoring case. A blank or whitespace-only filter returns
    ''' every active reason. A filter of Nothing throws at Trim, which the Catch turns into a
    ''' Nothing result.
    ''' </summary>
    Public Function GetReasonForAdmissionType(ByVal filter As String) As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtreasonAdmission As New DataTable
        Dim strSQL As String = ""

        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            strSQL = strSQL & "SELECT  ADMNREASON.RS_CODE ,           "
            strSQL = strSQL & "ADMNREASON.RSC_DESC, ADMNREASON.RSN_DAYS   "
            strSQL = strSQL & "FROM  ADMNREASON       "
            strSQL = strSQL & "WHERE ( ADMNREASON.RSC_STATUS = 'Y' )   "
            If filter.Trim.Length > 0 Then
                ' Example: filter "fev" binds "FEV", and Oracle's || operator builds '%FEV%', so
                ' upper('Fever') matches. The bound value is not trimmed, so " fev" matches only
                ' descriptions with a space before FEV.
                strSQL = strSQL & " And upper(ADMNREASON.RSC_DESC) like '%' || ? || '%' "
                ' OLE DB binds "?" by position, not by name. This single parameter lines up with
                ' the only placeholder, and the ORDER BY text appended afterwards adds no others.
                oledbCmd1.Parameters.AddWithValue("?", filter.ToUpper())
            End If
            strSQL = strSQL & "ORDER BY ADMNREASON.RSC_DESC   ASC   "

            oledbCmd1.Connection = OleDbConn1
            oledbCmd1.CommandText = strSQL
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtreasonAdmission.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtreasonAdmission

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reads the ipparam configuration for one hospital code. nvl supplies defaults for unset
    ''' columns, for example ipc_bed 'Y', IPC_IPNO 'N', IPN_STKFORW 0 and REREAPPHOURS 24, so
    ''' callers get a value instead of DBNull for those columns.
    ''' </summary>
    Public Function GetIPParamVariable(ByVal mhcode As String) As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtreasonAdmission As New DataTable
        Dim strSQL As String = ""

        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            strSQL = " select nvl ( ipc_bed , 'Y' ) ipc_bed , ipc_recordpr , ipn_recport , "
            strSQL = strSQL & " IPN_RECFORM , ipn_days , nvl( ipc_modidate,'N') ipc_modidate , nvl ( IPN_STKFORW , 0 ) IPN_STKFORW , "
            strSQL = strSQL & "nvl ( IPN_STKBACK , 0 ) IPN_STKBACK , nvl ( IPC_IPNO , 'N' ) IPC_IPNO , nvl ( IPC_CASHTYPE , 'Y' )  IPC_CASHTYPE, "
            strSQL = strSQL & "nvl ( IPC_CREDITTYPE , 'Y' )  IPC_CREDITTYPE, nvl ( IPC_COMPLITYPE , 'Y' ) IPC_COMPLITYPE ,ipc_CHECKOUTPATH, "
            strSQL = strSQL & "nvl(IPD_LASTIPNUMBER,'0')IPD_LASTIPNUMBER, "
            strSQL = strSQL & "nvl ( ipc_iprecord , 'F' ) ipc_iprecord,nvl ( IPC_TELEENABLE , 'N' )  IPC_TELEENABLE,ipd_wdate , ipc_CHECKOUTPATH,ipc_telephone, nvl ( IPC_IDPROOFREQ , 'N' ) IPC_IDPROOFREQ,  "
            strSQL = strSQL & " nvl ( IPC_FULLRENT_FIRSTOCCUPPT , 'N' ) IPC_FULLRENT_FIRSTOCCUPPT, IPD_WDATE,ipn_roomrentbasehr,nvl(ipc_wristband,'N')ipc_wristband ,"
            ' Several columns are renamed here (checkvisit, REIPAPPROVAL, REREAPPHOURS). Callers
            ' must read them by these aliases, not by the table's column names.
            strSQL = strSQL & " nvl(IPC_CHECKVISIT_ADMISSION,'0') checkvisit,NVL(IPC_REIPAPPROVAL,'N') REIPAPPROVAL, NVL(IPN_REIPHOURS,24) REREAPPHOURS,Nvl(Ipc_Paymentmode,'N') Ipc_Paymentmode,nvl(IPC_HOUSEKEEPING,'N') IPC_HOUSEKEEPING "
            strSQL = strSQL & "FROM  ipparam  WHERE mh_code= ? "

            oledbCmd1.Connection = OleDbConn1
            oledbCmd1.CommandText = strSQL
            ' A Nothing code is bound as an empty string, so AddWithValue always receives a string
            ' value.
            oledbCmd1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtreasonAdmission.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtreasonAdmission

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns procedure code, quantity and user code for every common inpatient procedure not
    ''' flagged for birth registration only. A null CMC_BIRTHREGONLY counts as 'N', so that row is
    ''' included. The query takes no parameters.
    ''' </summary>
    Public Function GetIPCommonProcedures() As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtreasonAdmission As New DataTable
        Dim strSQL As String = ""

        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()
            strSQL = strSQL & "select pd_code,cmn_qty,us_code from CommonIPProcedures where NVL(CMC_BIRTHREGONLY,'N')='N'  "

            oledbCmd1.Connection = OleDbConn1
            oledbCmd1.CommandText = strSQL
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtreasonAdmission.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtreasonAdmission

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Lists active beds for one hospital code whose BDC_OCCUP is 'A' or null, with nurse-station,
    ''' room-type and room aliases, ordered by bed number. BDC_HOUR defaults to 'N'.
    ''' </summary>
    Public Function GetMultipleBedOccupancyDetails(ByVal mhCode As String) As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtreasonAdmission As New DataTable
        Dim strSQL As String = ""

        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            strSQL = "  SELECT  BED.BD_CODE ,   BED.BDC_NO , NURSTATION.NSC_ALIAS , "
            strSQL = strSQL & " ROOMTYPE.RTC_ALIAS ,BED.BDC_OCCUP ,  nvl(BED.BDC_HOUR,'N')     BDC_HOUR,  "
            strSQL = strSQL & " BED.BDC_MINHOUR  ,ROOMMASTER.RMC_ALIAS  ,ROOMTYPE.RC_CODE, "
            strSQL = strSQL & " ROOMTYPE.RMC_COMMONOCCUPTYPE      "
            strSQL = strSQL & " FROM BED , NURSTATION ,ROOMTYPE ,ROOMMASTER "
            ' Nurse station and room type are inner joins, so a bed lacking either one is dropped.
            ' The (+) on ROOMMASTER is Oracle's outer-join marker, so a bed with no room still
            ' appears, with a null RMC_ALIAS.
            strSQL = strSQL & " WHERE ( NURSTATION.NS_CODE = BED.NS_CODE )  "
            strSQL = strSQL & " and ( ROOMTYPE.RT_CODE = BED.RT_CODE )    "
            strSQL = strSQL & " AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE)     "
            strSQL = strSQL & " and ( ( BED.BDC_STATUS = 'Y' ) )  "
            ' nvl makes a null BDC_OCCUP compare as 'A', so beds with no flag set are listed
            ' together with beds flagged 'A'.
            strSQL = strSQL & " and nvl(bed.bdc_occup,'A') = 'A'   "
            strSQL = strSQL & " AND BED.BDC_MHCODE = ?  "
            strSQL = strSQL & "ORDER BY BED.BDC_NO          ASC  "
            oledbCmd1.Connection = OleDbConn1
            oledbCmd1.CommandText = strSQL
            oledbCmd1.Parameters.AddWithValue("?", If(mhCode, String.Empty))
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtreasonAdmission.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtreasonAdmission

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the RMALL allocation rows for one bed that count as open. A row counts as open when
    ''' its release type is null or its RMC_RLNO is a single space, and its RM_SLNO is not a single
    ''' space. bdc_hour defaults to 'N' and BDC_MINHOUR to 0.
    ''' </summary>
    Public Function GetRmallDetails(ByVal bedCode As String) As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtreasonAdmission As New DataTable
        Dim strSQL As String = ""

        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            strSQL = "   SELECT RMALL.RM_SLNO,    "
            strSQL = strSQL & "         RMALL.IP_NO,    "
            strSQL = strSQL & "         RMALL.BD_CODE,    "
            strSQL = strSQL & "         RMALL.RMD_OCCUPDATE,    "
            strSQL = strSQL & "         RMALL.RMC_OCCUPTYPE,    "
            strSQL = strSQL & "         RMALL.RMD_RELESEDATE,    "
            strSQL = strSQL & "         RMALL.RMC_RELESETYPE,    "
            strSQL = strSQL & "         RMALL.RMC_OCCUPBY,    "
            strSQL = strSQL & "         RMALL.RMC_RLNO,    "
            strSQL = strSQL & "         RMALL.US_CODE,    "
            strSQL = strSQL & "            RMALL.RMN_NO , "
            strSQL = strSQL & "            NVL(RMALL.bdc_hour,'N') bdc_hour, "
            strSQL = strSQL & "            NVL(RMALL.BDC_MINHOUR ,0) BDC_MINHOUR ,BDC_TELEACTIVATED,pk_code,RMC_MHCODE,RMC_REMARKS,RMC_RENTSHARETYPE,rmc_rtcode "
            strSQL = strSQL & "    FROM RMALL   "
            strSQL = strSQL & "   WHERE RMALL.BD_CODE = ? AND  "
            ' The parentheses keep the OR inside the bed filter. Without them AND binds first, so
            ' a row from any bed with RMC_RLNO = ' ' would match.
            strSQL = strSQL & "            (RMALL.RMC_RELESETYPE IS NULL or RMALL.RMC_RLNO = ' ' )  "
            strSQL = strSQL & "            and rmall.rm_slno <> ' ' "

            oledbCmd1.Connection = OleDbConn1
            oledbCmd1.CommandText = strSQL
            oledbCmd1.Parameters.AddWithValue("?", If(bedCode, String.Empty))
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtreasonAdmission.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtreasonAdmission

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Counts the patient's payment-type records at the hospital whose PTD_VALIDFROM to PTD_VALIDTO
    ''' window contains the admission date. It returns 0 both when nothing matches and when the
    ''' query fails.
    ''' </summary>
    Public Function ValidPatientCount(ByVal Pt_No As String, ByVal mhcode As String, ByVal admissiondate As DateTime) As Integer
        Dim dbHandle As New AppSettings

        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim userCode As String = ""
        Dim strSQL As String = ""
        Dim countValue As String = "0"
        Dim countint As Integer
        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()
            userCode = dbHandle.GetClinicalUser
            oledbCmd1.Connection = OleDbConn1
            strSQL = "  SELECT Count(*)  From patient_paymentType "
            strSQL = strSQL & " WHERE PT_NO = ? "
            strSQL = strSQL & " AND MH_CODE = ?  "
            ' The date is written as day/month/year text with the invariant culture and read back
            ' by TO_DATE with the matching mask, so server date settings do not affect it. Only
            ' the date survives: an admission at 18:30 is compared as midnight of that day. A
            ' window whose PTD_VALIDFROM has a later time on that same day therefore does not
            ' match.
            strSQL = strSQL & " AND TO_DATE('" + admissiondate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy') >= PTD_VALIDFROM "
            strSQL = strSQL & " AND TO_DATE('" + admissiondate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy')<= PTD_VALIDTO  "
            oledbCmd1.CommandText = strSQL
            ' Parameters are added in placeholder order, patient number first and hospital code
            ' second. Swapping these two lines would swap the bindings.
            oledbCmd1.Parameters.AddWithValue("?", If(Pt_No, String.Empty))
            oledbCmd1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            countValue = oledbCmd1.ExecuteScalar
            ' ExecuteScalar returns the count as a numeric object. It is converted to text when
            ' stored in countValue, then back to Integer by CInt.
            countint = CInt(countValue)
            Return countint
        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            countint = 0
            Return countint
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the patient's active (PTC_STATUS 'Y'), inpatient-applicable payment records at the
    ''' hospital, with no date window. This is the same filter GetPatientPaymentDetails applies. It
    ''' returns 0 on no match and on failure.
    ''' </summary>
    Public Function ValidPatientCountByPatientStatus(ByVal Pt_No As String, ByVal mhcode As String) As Integer
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim userCode As String = ""
        Dim strSQL As String = ""
        Dim countValue As String = "0"
        Dim countint As Integer
        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()
            userCode = dbHandle.GetClinicalUser
            oledbCmd1.Connection = OleDbConn1
            strSQL = " SELECT Count(*)  From patient_paymentType  "
            strSQL = strSQL & "WHERE PT_NO = ?  "
            strSQL = strSQL & "AND MH_CODE = ?  "
            strSQL = strSQL & "AND PTC_STATUS = 'Y'  "
            strSQL = strSQL & "and PTC_IPAPPLICABLE = 'Y' "
            oledbCmd1.CommandText = strSQL
            oledbCmd1.Parameters.AddWithValue("?", If(Pt_No, String.Empty))
            oledbCmd1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            countValue = oledbCmd1.ExecuteScalar
            countint = CInt(countValue)
            Return countint
        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            countint = 0
            Return countint
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the patient's active, inpatient-applicable payment records at one hospital: customer
    ''' code, scheme code and description, and the inpatient pay type, which defaults to 'C' when
    ''' null. Returns Nothing if the query fails.
    ''' </summary>
    Public Function GetPatientPaymentDetails(ByVal Ptn As String, ByVal mhcode As String) As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtPaymentType As New DataTable
        Dim strSQL As String = ""


        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            oledbCmd1.Connection = OleDbConn1
            strSQL = " SELECT CU_CODE,patient_paymentType.SC_CODE,nvl(PTC_IP_PAYTYPE,'C') PTC_IP_PAYTYPE,SCHEMEMAST.SCC_DESC  "
            strSQL = strSQL & "FROM patient_paymentType,SCHEMEMAST  "
            ' The (+) makes SCHEMEMAST an outer join, so a record with no matching scheme is still
            ' returned, with a null SCC_DESC. The patient number binds to this placeholder and the
            ' hospital code to the next.
            strSQL = strSQL & "WHERE PT_NO = ?  AND patient_paymentType.SC_CODE=SCHEMEMAST.SC_CODE(+) "
            strSQL = strSQL & "AND MH_CODE = ?  "
            strSQL = strSQL & "and PTC_STATUS = 'Y'  "
            strSQL = strSQL & "and PTC_IPAPPLICABLE = 'Y'   "

            oledbCmd1.CommandText = strSQL
            oledbCmd1.Parameters.AddWithValue("?", If(Ptn, String.Empty))
            oledbCmd1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtPaymentType.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtPaymentType

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try


    End Function
    ''' <summary>
    ''' Returns ptc_iptr for a patient type code, or 'C' when that column is null. When no pattype
    ''' row matches, ExecuteScalar yields Nothing, and so does this method. It also returns Nothing
    ''' on failure.
    ''' </summary>
    Public Function GetPatientType(ByVal Ptcode As String) As String
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim userCode As String = ""
        Dim strSQL As String = ""
        Dim countstring As String = ""
        Dim countValue As String = "0"

        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()
            userCode = dbHandle.GetClinicalUser
            oledbCmd1.Connection = OleDbConn1
            strSQL = " select nvl(ptc_iptr,'C') ptc_iptr from pattype where pt_code = ?  "
            oledbCmd1.CommandText = strSQL
            oledbCmd1.Parameters.AddWithValue("?", If(Ptcode, String.Empty))
            countValue = oledbCmd1.ExecuteScalar
            countstring = countValue
            Return countstring
        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's discharged admissions (IPD_DISC set) at the latest admission timestamp
    ''' among discharged ones. This is usually one row. It is several rows if two discharged
    ''' admissions share that timestamp, and an empty table if the patient has no discharged
    ''' admission.
    ''' </summary>
    Public Function CheckBilledStausOfLastAdmission(ByVal Ptn As String) As DataTable
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim dtBilledStatus As New DataTable
        Dim strSQL As String = ""


        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()

            oledbCmd1.Connection = OleDbConn1
            ' IPD_DATE is returned twice. Under its own name it is day/month/year text; as
            ' admittedDate it carries a 12-hour time with an AM/PM marker. Callers needing the
            ' time must read admittedDate.
            strSQL = " select ip_no, to_char(IPD_DATE,'dd/mm/yyyy')  AS IPD_DATE  ,IPD_DISC, dmc_slno,TO_CHAR(IPD_DATE,'dd/mm/yyyy hh:mi:ss AM') admittedDate,do_code,BD_CODE   "
            strSQL = strSQL & "from ipadmiss where pt_no = ? "
            ' The subquery finds the greatest IPD_DATE among discharged rows. The outer IPD_DISC
            ' test then keeps only discharged rows at exactly that value.
            strSQL = strSQL & "and IPD_DATE in (select  max(IPD_DATE) from ipadmiss where pt_no = ?  "
            strSQL = strSQL & "and IPD_DISC is not null) and IPD_DISC is not null           "
            oledbCmd1.CommandText = strSQL
            ' The same patient number is added twice because each "?" binds positionally: the
            ' first feeds the outer query and the second the subquery.
            oledbCmd1.Parameters.AddWithValue("?", If(Ptn, String.Empty))
            oledbCmd1.Parameters.AddWithValue("?", If(Ptn, String.Empty))
            Using oledbReader1 As OleDbDataReader = oledbCmd1.ExecuteReader()
                dtBilledStatus.Load(oledbReader1)
            End Using
            OleDbConn1.Close()
            Return dtBilledStatus

        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()

        End Try


    End Function
    ''' <summary>
    ''' Returns the patient's PTC_IPNUMBER as text, or "0" when that column is null. Returns Nothing
    ''' when no patient row matches or the query fails.
    ''' </summary>
    Public Function GetIndividualIPNo(ByVal ptno As String) As String
        Dim dbHandle As New AppSettings
        Dim OleDbConn1 As New OleDbConnection
        Dim oledbCmd1 As New OleDbCommand
        Dim userCode As String = ""
        Dim strSQL As String = ""
        Dim countstring As String = ""
        Dim countValue As String = "0"
        Try
            OleDbConn1.ConnectionString = dbHandle.GetConnectionString()
            OleDbConn1.Open()
            userCode = dbHandle.GetClinicalUser
            oledbCmd1.Connection = OleDbConn1
            strSQL = " select nvl(PTC_IPNUMBER,'0') from patient where pt_no = ?  "
            oledbCmd1.CommandText = strSQL
            oledbCmd1.Parameters.AddWithValue("?", If(ptno, String.Empty))
            countValue = oledbCmd1.ExecuteScalar
            countstring = countValue
            Return countstring
        Catch ex As Exception
            dbHandle.SaveTextToFile("Method : " & [MethodBase].GetCurrentMethod().DeclaringType.Name & " : " & [MethodBase].GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & [MethodBase].GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd1.Dispose()
            OleDbConn1.Dispose()
        End Try

    End Function
End Class
