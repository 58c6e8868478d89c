' Reads a hospital inpatient's room occupancy, surgeries, room-type nursing charges, services,
' advances and insurance co-payment settings from an Oracle database through OLE DB, and returns
' them as DataTables or single strings. Every method follows the same pattern: it builds an
' AppSettings instance, opens a new connection from its connection string, runs one query with
' positional "?" parameters and loads the result. No connection or state is shared between calls,
' so the methods can be called in any order. On any exception the method logs the error through
' AppSettings.SaveTextToFile together with the current request's raw URL and returns Nothing, so
' callers must check for Nothing as well as for an empty table.
#Region "Imports"

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext

Imports Cylaza.Sysatro.CAS.SqlDataLayer.FrameworkProviders

#End Region

Partial Public Class ApproximateDAL

    ''' <summary>
    ''' Returns one row per room allocation (RMALL) of the inpatient, joined to BED for the bed
    ''' number, ordered by allocation serial number; the occupy and release dates are cut to
    ''' dd/mm/yyyy, so their time of day is lost, and a null minimum-hour value becomes 0 and a null
    ''' hourly flag becomes 'N'.
    ''' </summary>
    Public Function GetRmallDetailsByIpNo(ByVal ipno As String) As DataTable

        ' A fresh AppSettings is used for both the connection string and the error log; each
        ' method creates its own.
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = "   SELECT RMALL.RM_SLNO, " & _
                           "         RMALL.IP_NO, " & _
                           "         RMALL.BD_CODE, " & _
                           "         to_char(RMALL.RMD_OCCUPDATE,'dd/mm/yyyy')RMD_OCCUPDATE, " & _
                           "         RMALL.RMC_OCCUPTYPE, " & _
                           "         to_char(RMALL.RMD_RELESEDATE,'dd/mm/yyyy')RMD_RELESEDATE, " & _
                           "         RMALL.RMC_RELESETYPE, " & _
                           "         RMALL.RMC_OCCUPBY, " & _
                           "         RMALL.RMC_RLNO, " & _
                           "         RMALL.US_CODE, " & _
                           "         RMC_RTCODE RT_CODE, " & _
                           "         NVL (RMALL.BDC_MINHOUR, 0) BDC_MINHOUR, " & _
                           "         NVL (RMALL.BDC_HOUR, 'N') BDC_HOUR, " & _
                           "         BDC_NO, " & _
                           "         PK_CODE " & _
                           "    FROM RMALL, BED " & _
                           "   WHERE (BED.BD_CODE = RMALL.BD_CODE) AND ( (RMALL.IP_NO = ? )) " & _
                           "ORDER BY RMALL.RM_SLNO "

            cmdToExecute.CommandText = strsql
            ' OLE DB binds "?" markers by position, not by name, so this single value fills the
            ' one marker in the WHERE clause; a Nothing ipno is replaced by an empty string so the
            ' parameter always carries a value.
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table lets callers tell a failed query from
            ' an inpatient with no allocations.
            Return Nothing
        Finally
            ' Disposing in Finally closes the connection on the success, error and early-return
            ' paths alike.
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the number of surgeries of the inpatient that are not cancelled (src_cancel is
    ''' null), as a string such as "2"; on error it returns Nothing instead of a count.
    ''' </summary>
    Public Function GetSurgeryCount(ByVal ipno As String) As String

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim count As String = ""

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = " select count(*) i from patsurgery where ip_no = ? and src_cancel is null  "
            cmdToExecute.CommandText = strsql
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))

            ' COUNT(*) always yields one row with a number, so this test passes for any inpatient,
            ' including one with no surgeries, which gives "0"; ExecuteScalar runs the query once
            ' for the test and again for the value.
            If Not IsDBNull(cmdToExecute.ExecuteScalar()) Then
                count = CStr(cmdToExecute.ExecuteScalar())
            End If

            Return count

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the room type's nursing-surgery and nursing charges (nulls become 0) plus its code;
    ''' an unknown code gives an empty table, not an error.
    ''' </summary>
    Public Function GetNurSurgeryCharge(ByVal rtcode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = " select nvl(rtn_nursur,0)rtn_nursur  ,nvl(rtn_nur,0)rtn_nur, rt_code  from roomtype where rt_code = ? "

            cmdToExecute.CommandText = strsql
            cmdToExecute.Parameters.AddWithValue("?", If(rtcode, String.Empty))
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the room category code stored on the admission record of the inpatient.
    ''' </summary>
    Public Function GetRoomCategoryCode(ByVal ipno As String) As String

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim rccode As String = ""

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = " select nvl(rc_code,'')rc_code from ipadmiss where ip_no = ? "

            cmdToExecute.CommandText = strsql
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))
            ' ExecuteScalar reads only the first column of the first row; when rc_code is null it
            ' comes back as DBNull, this test fails and the initial empty string is returned.
            If Not IsDBNull(cmdToExecute.ExecuteScalar()) Then
                rccode = CStr(cmdToExecute.ExecuteScalar())
            End If

            Return rccode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                           ex.Message & " Exception Path : " & _
                           HttpContext.Current.Request.RawUrl & " - " & _
                           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the doctor-visit fee setting and doctor-visit service code from ipparam for the
    ''' given mh_code; these columns have no NVL, so null settings reach the caller as DBNull.
    ''' </summary>
    Public Function GetDoctorFee(ByVal mhcode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = " select IPC_DOCVISIT_FEE_IN_BILL,IPC_DOC_VS_CODE  from ipparam where mh_code = ?  "

            cmdToExecute.CommandText = strsql
            cmdToExecute.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the co-payment percentage and what it is based on for one insurance record, keyed
    ''' by ins_slno rather than by the inpatient number; a null percentage becomes 0 and a null
    ''' basis becomes 'N'.
    ''' </summary>
    Public Function GetCpaymentDetailsByIpNo(ByVal insslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = " select nvl(IP_COPAYMENTPER,0)IP_COPAYMENTPER,nvl(IP_COPERBASEDON,'N')IP_COPERBASEDON "
            strsql = strsql & "    from patinsurance where ins_slno = ? "
            cmdToExecute.CommandText = strsql
            cmdToExecute.Parameters.AddWithValue("?", If(insslno, String.Empty))
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct room serial numbers the inpatient has in RMRENTDETL for one mh_code,
    ''' with the occupant type defaulting to 'P' when null.
    ''' </summary>
    Public Function GetRmSlNo(ByVal ipno As String, ByVal mhcode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = "SELECT distinct RMRENTDETL.RM_SLNO , RMRENTDETL.IP_NO ,nvl(RMRENTDETL.RMC_OCCUPBY,'P')RMC_OCCUPBY "
            strsql &= "FROM RMRENTDETL       "
            strsql &= "WHERE  RMRENTDETL.IP_NO = ? and RMC_MHCODE = ? "
            cmdToExecute.CommandText = strsql
            ' Parameters are added in the order the markers appear in the text: first ip_no, then
            ' RMC_MHCODE; swapping these two lines would swap the filters silently.
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))
            cmdToExecute.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the inpatient's room allocations for one mh_code, with optional filters on room
    ''' serial number, occupant type and an occupy-date window; Days, Rent and RDN_DISCOUNTPER come
    ''' back as constant strings ('0', '0.00', '0') and are not computed by the query.
    ''' </summary>
    Public Function GetPatientRommRentDetail(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartdate As Date = Nothing) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            ' The SQL is built piece by piece so that each optional filter can add its "?" marker,
            ' and the matching parameter is added right next to it so the positional order of
            ' markers and parameters always stays the same.
            strsql = "SELECT RM.RMC_MHCODE ,RM.RMC_RTCODE,RM.BD_CODE,nvl(RMC_RELESETYPE,'')RMC_RELESETYPE, "
            strsql &= "  BD.BDC_NO, "
            strsql &= "  RM.RM_SLNO, "
            strsql &= "  RT.rtc_desc, "
            strsql &= "  TO_CHAR(RM.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_OCCUPDATE ,TO_CHAR(RM.RMD_RELESEDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_RELESEDATEDet, "
            ' RMD_RELESEDATEDet keeps the real release date (null while the room is still held),
            ' while RMD_RELESEDATE replaces a null with today at 23:59:59, so an open allocation
            ' is treated as running to the end of the current day; both use a 12-hour clock with
            ' AM/PM.
            strsql &= "  TO_CHAR(NVL(RM.RMD_RELESEDATE,to_date(to_char(trunc(sysdate), 'dd/mm/yyyy') || ' ' ||  '23:59:59'  , 'dd/MM/yyyy hh24:mi:ss')),'dd/MM/yyyy hh:mi:ss AM')RMD_RELESEDATE ,'0' RDN_DISCOUNTPER,RM.RMC_OCCUPBY, "
            ' Occupant code 'P' gives PATIENT and 'B' gives BYSTANDER; any other code gives null
            ' because the CASE has no ELSE.
            strsql &= "  CASE "
            strsql &= "    WHEN RM.RMC_OCCUPBY='P' "
            strsql &= "    THEN 'PATIENT' "
            strsql &= "    WHEN RM.RMC_OCCUPBY='B' "
            strsql &= "    THEN 'BYSTANDER' "
            strsql &= "  END AS PATIENTTYPE, '0' Days,'0.00' Rent,Rm.Pk_Code "
            strsql &= "FROM  "
            strsql &= "  RMALL RM , "
            strsql &= "  BED BD, "
            strsql &= "  ROOMTYPE RT "
            strsql &= " where "
            strsql &= "RM.BD_CODE    = BD.BD_CODE "
            ' The Oracle (+) makes ROOMTYPE an outer join, so an allocation whose room type has no
            ' ROOMTYPE row is still returned with a null rtc_desc; BED is an inner join, so an
            ' allocation without a matching bed is dropped.
            strsql &= "AND RM.RMC_RTCODE    =RT.RT_CODE(+) "
            strsql &= "AND RM.IP_NO      = ? "
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))
            strsql &= "AND RM.RMC_MHCODE = ? "
            cmdToExecute.Parameters.AddWithValue("?", If(mhcode, String.Empty))

            ' In Visual Basic a Nothing string compares equal to "", so both Nothing and an empty
            ' rmslno skip this filter, and the same holds for occcupby below.
            If rmslno <> "" Then
                strsql &= "AND RM.RM_SLNO = ? "
                cmdToExecute.Parameters.AddWithValue("?", rmslno)
            End If

            If occcupby <> "" Then
                strsql &= "AND RM.RMC_OCCUPBY = ? "
                cmdToExecute.Parameters.AddWithValue("?", occcupby)
            End If

            ' An omitted Date defaults to Nothing, which is Date.MinValue, so this lower bound is
            ' added only when the caller passes a real start date.
            If ApproxStartdate <> Nothing Then
                ' The date is written into the SQL as text, not bound as a parameter, so it adds
                ' no "?" and does not shift the parameter order; InvariantCulture keeps the
                ' dd/MM/yyyy text matching the to_date mask whatever the server's culture.
                strsql &= " and RM.RMD_OCCUPDATE>=to_date('" & ApproxStartdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            End If

            If fromdate <> Nothing Then
                ' The 23:59:59 time makes the upper bound include allocations that started at any
                ' time on fromdate itself; a fromdate of Date.MinValue adds no upper bound at all.
                strsql &= " and RM.RMD_OCCUPDATE<=to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            End If


            ' The GROUP BY lists every selected non-constant column and no aggregate is used, so
            ' it only folds identical rows into one, like DISTINCT.
            strsql &= " GROUP BY RM.RMC_MHCODE , "
            strsql &= "  BD.BDC_NO, "
            strsql &= "  RM.RM_SLNO, "
            strsql &= "  RT.rtc_desc, "
            strsql &= "  RM.RMD_OCCUPDATE, "
            strsql &= "  RM.RMD_RELESEDATE, "
            strsql &= "  RM.RMC_OCCUPBY,RM.RMC_RTCODE,RM.BD_CODE,RMC_RELESETYPE,Rm.Pk_Code "
            strsql &= " order by RM.RMD_OCCUPDATE,RT.rtc_desc asc "
            cmdToExecute.CommandText = strsql
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the inpatient's services for one mh_code that are neither cancelled nor linked to a
    ''' dmc_slno, up to and including fromdate and optionally from ApproxStartDate, with amounts
    ''' pre-formatted as text.
    ''' </summary>
    Public Function GetServiceDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = Nothing) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = "SELECT SV_SLNO, "
            strsql &= "  TO_CHAR(SVD_DATE,'dd/MM/yyyy')SVD_DATE, "
            strsql &= "  VW_PRODESCRIPTION.PDC_DESC, "
            strsql &= "  DOCTOR.DOC_NAME DOCTOR, "
            strsql &= "  NVL(SVN_QTY,'0') SVN_QTY, "
            strsql &= " to_char(NVL(SVN_RATE,'0'),'9999999999.99') SVN_RATE, "
            strsql &= "  nvl(SVN_DISPER,'0') ConPerc, "
            strsql &= "  to_char(NVL(SVN_DISAMT,'0'),'9999999999.99') SVN_DISAMT,  "
            ' Amount is quantity times rate less discount amount: quantity 2 at rate 150 with
            ' discount 30 gives Gross 300.00 and AMOUNT 270.00; the '9999999999.99' mask always
            ' prints two decimals and leaves a leading space for the sign.
            strsql &= "  TO_CHAR((NVL (PATSERVICE.SVN_QTY, 0) * NVL (PATSERVICE.SVN_RATE, 0)) - NVL (patservice.svn_disamt, 0),'9999999999.99') AMOUNT, "
            strsql &= "  to_char(NVL(IP_COPAYMENTPER,'0'),'9999999999.99') IP_COPAYMENTPER, "
            strsql &= "  to_char(NVL(IP_COPAYMENT,'0'),'9999999999.99') IP_COPAYMENT, "
            strsql &= "  NVL(RPC_SCHEME,'0') RPC_SCHEME, "
            strsql &= "  NVL(SVC_PACKAGE,'N') SVC_PACKAGE, "
            strsql &= "  (TO_CHAR(NVL(PATSERVICE.SVN_QTY, 0) * NVL (PATSERVICE.SVN_RATE, 0),'9999999999.99')) AS Gross, "
            strsql &= "  (TO_CHAR(NVL(SVN_TOTTAX,0),'9999999999.99')) Tottax,Nvl(Patservice.Pk_Code,'N') Pk_Code "
            strsql &= "  FROM PATSERVICE, "
            strsql &= "  VW_PRODESCRIPTION, "
            strsql &= "  DOCTOR "
            strsql &= "WHERE PATSERVICE.SVC_CANCEL       IS NULL "
            ' NVL to a single space keeps only rows whose dmc_slno is null or a single space,
            ' excluding services already carrying a dmc_slno.
            strsql &= "AND NVL (patservice.dmc_slno, ' ') = ' ' "

            ' The ipno marker is the first "?" in the text, so its parameter is added first; the
            ' ApproxStartDate and fromdate literals that follow are plain text and do not affect
            ' parameter positions.
            strsql &= "AND PATSERVICE.IP_NO               = ? "
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))

            If ApproxStartDate <> Nothing Then
                strsql &= " and patservice.svd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' Unlike the room-rent query, fromdate is always applied here; TRUNC drops the time of
            ' svd_date, so every service on fromdate itself is included.
            strsql &= "AND TRUNC (patservice.svd_date)   <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strsql &= "AND PATSERVICE.PD_CODE = VW_PRODESCRIPTION.PD_CODE "
            ' PATSERVICE is inner-joined to DOCTOR and VW_PRODESCRIPTION, so a service whose
            ' doctor or product code has no match is left out.
            strsql &= "AND PATSERVICE.DO_CODE=DOCTOR.DO_CODE "

            strsql &= "AND SVC_MHCODE                     = ? "
            cmdToExecute.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            ' Matching the view's Mh_Code to the service's mh_code keeps one description per
            ' service when the view holds the same product code for several mh_code values.
            strsql &= "And Svc_Mhcode = Vw_Prodescription.Mh_Code "

            strsql &= " order by SVD_DATE asc "

            cmdToExecute.CommandText = strsql
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the inpatient's advance receipts for one mh_code that are not cancelled, have no
    ''' dmc_slno (or '0') and are dated on or before fromdate, ordered by receipt date.
    ''' </summary>
    Public Function GetAdvanceDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand()
        Dim connection As OleDbConnection = New OleDbConnection()
        Dim strsql As String = ""
        Dim _dt As DataTable = New DataTable()

        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection

            strsql = "SELECT IP_NO, "
            strsql &= "  to_char(ARD_DATE,'dd/MM/yyyy')ARD_DATE, "
            strsql &= "  ARC_DESCRIPTION, "
            ' Codes 'C', 'R' and 'M' become Cash, Credit and Complementary; null and unlisted
            ' codes become 'OP Credit'.
            strsql &= "  ARN_AMOUNT, case "
            strsql &= "   when ARC_TYPE ='C'  then 'Cash' "
            strsql &= "   when ARC_TYPE ='R'  then 'Credit' "
            strsql &= "   when ARC_TYPE ='M'  then 'Complementary'  "
            strsql &= "   else 'OP Credit' "
            strsql &= "   end as ARC_TYPE ,"
            ' The net advance is the amount minus any refund, a null refund counting as 0: 5000
            ' received with 1000 refunded gives " 4000.00".
            strsql &= "  to_char(NVL(sum(IPADVANCE.ARN_AMOUNT - NVL(IPADVANCE.ARN_REFUND,0)),'0'),'9999999999.99') AdvanceAmount, case "
            ' DECODE turns ARC_DISBILLONLY 'Y' into 'N' and anything else, including null, into
            ' 'Y', so Ind reads 'No' for a 'Y' flag and 'Yes' otherwise.
            strsql &= "   when Decode(NVL(IPADVANCE.ARC_DISBILLONLY,'N'),'Y','N','Y') ='Y'  then 'Yes'  "
            strsql &= "   when Decode(NVL(IPADVANCE.ARC_DISBILLONLY,'N'),'Y','N','Y') ='N'  then 'No' "
            strsql &= "   end as Ind "
            strsql &= "FROM IPADVANCE "
            strsql &= "WHERE ( IPADVANCE.ARC_CANCEL   IS NULL ) "
            strsql &= "AND NVL(ipadvance.dmc_slno,'0') = '0' "

            strsql &= "AND( IPADVANCE.IP_NO            = ? ) "
            cmdToExecute.Parameters.AddWithValue("?", If(ipno, String.Empty))

            strsql &= "AND IAC_MHCODE                     = ? "
            cmdToExecute.Parameters.AddWithValue("?", If(mhcode, String.Empty))

            strsql &= "AND TRUNC(ARD_DATE) <=TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            ' Grouping by the full ARD_DATE (with its time) and every row column means only
            ' receipts identical in all of them are merged; two such receipts of 500 give one row
            ' with ARN_AMOUNT 500 and AdvanceAmount 1000.00.
            strsql &= "GROUP BY ARD_DATE,"
            strsql &= "ARC_DESCRIPTION,"
            strsql &= " ARN_AMOUNT,"
            strsql &= "  ARC_TYPE,"
            strsql &= " IPADVANCE.ARC_DISBILLONLY,"
            strsql &= " IPADVANCE.ARN_AMOUNT,"
            strsql &= " IPADVANCE.ARN_REFUND,"
            strsql &= " IP_NO "
            ' Ordering by the raw ARD_DATE keeps receipts of one day in time order, even though
            ' the returned column shows only the date.
            strsql &= " order by ARD_DATE asc "

            cmdToExecute.CommandText = strsql
            Using dataReader As OleDbDataReader = cmdToExecute.ExecuteReader()
                _dt.Load(dataReader)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                       ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & _
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()
        End Try
    End Function


End Class
