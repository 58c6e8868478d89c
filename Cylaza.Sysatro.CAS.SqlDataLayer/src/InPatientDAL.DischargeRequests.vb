' Data access for the inpatient discharge workflow against an Oracle database over OleDb: raising,
' cancelling and reading discharge requests in DISREQUESTDETL along with the IPADMISS request
' flag, closing release requests, freeing a bed, and reading bed status and current bed
' allocations. Each method opens its own connection from AppSettings, binds positional ?
' parameters, and disposes the command and connection in Finally. RequestDischarge and
' CancelDischargeRequset work as a pair: a new request is accepted only once every earlier row for
' the inpatient has a cancel date, which the cancel method stamps. Every method logs an exception
' through SaveTextToFile with the current request URL and returns False or Nothing instead of
' rethrowing.
Imports System.Data.OleDb
Imports System.Math
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports Microsoft.VisualBasic

Partial Public Class InPatientDAL
    Inherits Object

    ''' <summary>
    ''' Marks the release request row for one inpatient and serial number as closed, stamping the
    ''' session user, a mark date and remarks. Both codes must be non-blank, otherwise it returns
    ''' False without touching the database. It returns True whenever the update runs, even if no
    ''' row matched.
    ''' </summary>
    Public Function RelieveRequestClose(ByVal IP_Code As String, ByVal HidIpcSlno As String, ByVal Remarks As String, Optional ByVal Actreldate As DateTime = Nothing) As Boolean
        Dim dtltable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim bllRtnValue As Boolean
        Dim userProfile As New UserProfileDto
        Dim str As String = ""

        Try
            If IP_Code.Trim.Length > 0 And HidIpcSlno.Trim.Length > 0 Then
                objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
                objOleDbConnection.Open()
                sqlCommand.Connection = objOleDbConnection

                str = "UPDATE  IPPATIENTRELEASEREQ  SET IRC_MARK='Y', "
                str = str + "IRC_MARKUSCODE=?,"
                ' OleDb binds ? markers by position, not by name, so the values must be added in
                ' the order the markers appear: user, optional mark date, remarks, IP number,
                ' serial number. The user code comes from the ASP.NET session, so this needs a
                ' live request with session state.
                sqlCommand.Parameters.AddWithValue("@UserCode", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                ' An omitted DateTime arrives as its default value, which equals Nothing, so only
                ' a caller-supplied date takes this branch; otherwise the database clock (SYSDATE)
                ' is used.
                If Not IsNothing(Actreldate) And Actreldate <> Nothing Then
                    str = str + " IRC_MARKDATE=to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    ' The invariant culture with HH gives day-first text and a 0–23 hour, for
                    ' example 2:07:09 pm becomes "14:07:09", which is what the hh24 mask in
                    ' to_date expects.
                    sqlCommand.Parameters.AddWithValue("@MarkDate", Actreldate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                Else
                    str = str + " IRC_MARKDATE=SYSDATE,"
                End If
                str = str + " IRC_MARKEDREM=?  where IP_NO=? AND IPC_SLNO=?"
                sqlCommand.Parameters.AddWithValue("@Remarks", Remarks)
                sqlCommand.Parameters.AddWithValue("@IpNo", IP_Code)
                sqlCommand.Parameters.AddWithValue("@IpcSlno", HidIpcSlno)


                sqlCommand.CommandText = str
                sqlCommand.ExecuteNonQuery()
                objOleDbConnection.Close()
                bllRtnValue = True
            Else
                bllRtnValue = False
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bllRtnValue = False
        Finally
            sqlCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
        Return bllRtnValue
    End Function
    ''' <summary>
    ''' Returns the discharge date (as dd/MM/yyyy text) and reason from the latest discharge request
    ''' of an inpatient. If the inpatient has no requests, the subquery yields NULL, no row matches,
    ''' and an empty table comes back.
    ''' </summary>
    Public Function DischargeDetail(ByVal InPatientCode As String) As DataTable
        Dim dtltable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim bllRtnValue As DataTable
        Dim strQueryString As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            sqlCommand.Connection = objOleDbConnection
            strQueryString = "select "
            strQueryString += " to_char(DISREQUESTDETL.DISCHARGE_DATE,'dd/MM/yyyy') DischargeDate,"
            strQueryString += " DISREQUESTDETL.DISCH_REASON DischReason"
            strQueryString += " FROM DISREQUESTDETL where"
            strQueryString += " DISREQUESTDETL.IP_NO=?"
            ' The same IP number is needed twice, once for the outer filter and once for the
            ' max(SLNO) subquery, so it is added as two positional parameters.
            strQueryString += " AND DISREQUESTDETL.SLNO=(select max(SLNO) from DISREQUESTDETL where DISREQUESTDETL.IP_NO=?)"
            sqlCommand.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
            sqlCommand.Parameters.AddWithValue("@IpNoMax", If(InPatientCode, ""))

            sqlCommand.CommandText = strQueryString
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtltable.Load(dr)
            End Using
            bllRtnValue = dtltable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bllRtnValue = Nothing
        Finally
            sqlCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
        Return bllRtnValue
    End Function

    ''' <summary>
    ''' Raises a discharge request inside one transaction: it checks for open requests, sets the
    ''' admission's request flag to 'Y', and inserts a request row with the next serial number.
    ''' ReqDate must be dd/MM/yyyy text because it is parsed with to_date. It returns False without
    ''' writing when an uncancelled request already exists.
    ''' </summary>
    Public Function RequestDischarge(ByVal InPatientCode As String, ByVal requester As String, ByVal ReqDate As String, ByVal DoctorCode As String, Optional ByVal requestReason As String = "") As Boolean
        Dim objOleDbTransaction As OleDbTransaction
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim srtquery As String = ""
        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            objOleDbTransaction = con.BeginTransaction
            cmd.Transaction = objOleDbTransaction
            ' A request counts as open while its cancel_date is NULL; CancelDischargeRequset is
            ' what fills that column, so this check blocks a second request until the first is
            ' cancelled.
            srtquery = "select count(*) from disrequestdetl where ip_no =? and cancel_date IS NULL"
            cmd.CommandText = srtquery
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
            Dim cnt As Integer = cmd.ExecuteScalar
            If cnt = 0 Then
                srtquery = "update ipadmiss set IPC_DICREQSTATUS ='Y' where ip_no =?"
                cmd.CommandText = srtquery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
                cmd.ExecuteNonQuery()
                ' The next serial number is one past the highest used for this inpatient, so
                ' cancelled rows still count: with rows 1 and 2 present the new row gets 3, and
                ' with none it gets 1 through nvl.
                srtquery = "select nvl(max(slno),0)+1  from disrequestdetl where ip_no =?"
                cmd.CommandText = srtquery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
                ' ExecuteScalar returns the number as an object and assigning it to a String
                ' converts it to text; it is bound back as the SLNO value of the insert.
                Dim cnt1 As String = cmd.ExecuteScalar
                ' req_date takes the database clock, while discharge_date is the requested day;
                ' DRC_APPRDOCODE holds the doctor code that GetDischargeDetails later joins to
                ' DOCTOR.
                srtquery = " insert into disrequestdetl ( ip_no , slno , req_user , req_date,discharge_date,DRC_APPRDOCODE,disch_reason ) values ( ? , ? , ? , sysdate,to_date (?,'DD/MM/YYYY'), ?,?) "
                cmd.CommandText = srtquery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
                cmd.Parameters.AddWithValue("@SlNo", If(cnt1, ""))
                cmd.Parameters.AddWithValue("@ReqUser", If(requester, ""))
                cmd.Parameters.AddWithValue("@DischargeDate", If(ReqDate, ""))
                cmd.Parameters.AddWithValue("@DoctorCode", If(DoctorCode, ""))
                cmd.Parameters.AddWithValue("@Reason", If(requestReason, ""))
                cmd.ExecuteNonQuery()
                objOleDbTransaction.Commit()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The flag update and the insert are undone together, so a failure never leaves the
            ' admission flagged without a matching request row.
            If objOleDbTransaction IsNot Nothing Then
                If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            End If
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels all outstanding discharge requests of an inpatient in one transaction by clearing
    ''' the admission's request flag and stamping the cancel user and date. It is declared without a
    ''' return type, so callers receive the Boolean result as Object.
    ''' </summary>
    Public Function CancelDischargeRequset(ByVal InPatientCode As String, ByVal requester As String)
        Dim objOleDbTransaction As OleDbTransaction
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim srtquery As String = ""
        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            objOleDbTransaction = con.BeginTransaction
            cmd.Transaction = objOleDbTransaction
            ' Oracle stores the empty string as NULL, so this clears IPC_DICREQSTATUS, and
            ' GetDischargeDetails, which requires 'Y', stops returning the request.
            srtquery = "update ipadmiss set IPC_DICREQSTATUS ='' where ip_no =?"
            cmd.CommandText = srtquery
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
            cmd.ExecuteNonQuery()
            ' Only rows not already cancelled are stamped, so earlier cancellations keep their
            ' original user and date.
            srtquery = "update disrequestdetl set Cancel_user =?, cancel_date =sysdate where ip_no =? and Cancel_user is null "
            cmd.CommandText = srtquery
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CancelUser", If(requester, ""))
            cmd.Parameters.AddWithValue("@IpNo", If(InPatientCode, ""))
            cmd.ExecuteNonQuery()
            objOleDbTransaction.Commit()
            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objOleDbTransaction IsNot Nothing Then
                If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            End If
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active beds in active nursing stations for the session's head-office code, with room
    ''' type, colour values, room description and a derived occupancy code. An empty OutletCode
    ''' means all outlets; ShowHold "Y" adds the housekeeping hold status.
    ''' </summary>
    Public Function GetBedStatus(Optional ByVal OutletCode As String = "", Optional ByVal Filter As String = "", Optional ByVal ShowHold As String = "") As DataTable
        Dim dtltable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim bllRtnValue As DataTable
        Dim strQueryString As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            sqlCommand.Connection = objOleDbConnection
            strQueryString = " SELECT BED.BD_CODE,BED.BDC_NO,  "
            ' The occupancy code depends on how many open allocations (no release date) the bed
            ' has: exactly one keeps the stored BDC_OCCUP, none turns a stored 'O' into 'A' and
            ' keeps any other value, and two or more give 'M'. For example, a bed stored as 'O'
            ' with no open allocation is reported as 'A'.
            strQueryString += " DECODE((select count(bd_code) from rmall where rmall.bd_code=bed.bd_code and rmall.RMD_RELESEDATE is null),1,BED.BDC_OCCUP,0,decode(BED.BDC_OCCUP,'O','A',BED.BDC_OCCUP),'M') BDC_OCCUP, "
            strQueryString += "  BED.NS_CODE,NURSTATION.OU_CODE,RTC_DESC ,BED.RT_CODE ,(select count(bd_code) from rmall where rmall.bd_code=bed.bd_code and rmall.RMD_RELESEDATE is null) BDN_OCCNO, "
            strQueryString += " rgbcolor.rgn_value1, rgbcolor.rgn_value2, rgbcolor.rgn_value3,roommaster.RMC_DESC,ROOMTYPE.RTC_BEDRELEASEFROM,BED.BDC_VIPBED "
            If ShowHold = "Y" Then
                strQueryString += ",HK_CLEANING.REQ_STATUS "
            Else
                ' A constant empty column keeps REQ_STATUS in the result shape whether or not
                ' holds are requested, so callers can read it either way.
                strQueryString += ",'' REQ_STATUS "
            End If
            strQueryString += "    FROM BED,NURSTATION,roomtype,rgbcolor,roommaster  "
            If ShowHold = "Y" Then
                strQueryString += ",HK_CLEANING "
            End If
            strQueryString += "   WHERE BED.NS_CODE=NURSTATION.NS_CODE "
            If OutletCode.Length > 0 Then

                strQueryString += "      and      nurstation.ou_code = ? "
                ' This parameter, when present, must be added before the head-office parameter
                ' below to match the positional ? order.
                sqlCommand.Parameters.AddWithValue("@OutletCode", OutletCode)

            End If
            strQueryString += "  AND BED.BDC_STATUS = 'Y'AND NURSTATION.NSC_STATUS ='Y' and BED.RT_CODE = roomtype.rt_code AND "
            strQueryString += "  ROOMMASTER.RM_CODE(+) = BED.RM_CODE AND roomtype.rg_code = rgbcolor.rg_code(+) "
            If ShowHold = "Y" Then
                ' The (+) on both HK_CLEANING conditions makes this an outer join limited to hold
                ' rows, so beds without a hold still appear, with a NULL REQ_STATUS.
                strQueryString += "  AND BED.BD_CODE=HK_CLEANING.BD_CODE(+) and HK_CLEANING.REQ_STATUS(+)='H' "
            End If
            If Filter.Trim.Length > 0 Then
                ' The filter text is appended as is after upper-casing, so it must start with its
                ' own AND and any literals in it are upper-cased too.
                strQueryString += Filter.Trim.ToUpper
            End If
            strQueryString += " AND  NURSTATION.NSC_MHCODE = ? "
            sqlCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            strQueryString += "ORDER BY BED.BDC_NO "

            sqlCommand.CommandText = strQueryString
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtltable.Load(dr)
            End Using
            bllRtnValue = dtltable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bllRtnValue = Nothing
        Finally
            sqlCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
        Return bllRtnValue
    End Function
    ''' <summary>
    ''' Sets a bed's occupancy to 'A', matching both the bed code and RT_CODE, which is compared
    ''' with the value passed as RoomCode. It returns True once the update runs, even if no bed
    ''' matched.
    ''' </summary>
    Public Function NS_DischargeBedUpdate(ByVal BedCode As String, ByVal RoomCode As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim bllRtnValue As Boolean
        Dim strQueryString As String = ""

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            sqlCommand.Connection = objOleDbConnection

            strQueryString = "UPDATE BED SET BDC_OCCUP = 'A' WHERE BD_CODE = ? AND RT_CODE = ? "
            sqlCommand.Parameters.AddWithValue("@BedCode", If(BedCode, ""))
            sqlCommand.Parameters.AddWithValue("@RoomCode", If(RoomCode, ""))

            sqlCommand.CommandText = strQueryString
            sqlCommand.ExecuteNonQuery()
            objOleDbConnection.Close()
            bllRtnValue = True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bllRtnValue = False
        Finally
            sqlCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
        Return bllRtnValue
    End Function
    ''' <summary>
    ''' Reads the reason, approving doctor and request flag of an inpatient's latest discharge
    ''' request in two steps: first the highest serial number, then a join on that number.
    ''' </summary>
    Public Function GetDischargeDetails(ByVal IPNumber As String) As DataTable
        Dim dtltable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim bllRtnValue As DataTable
        Dim strQueryString As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            sqlCommand.Connection = objOleDbConnection
            strQueryString = "select max(slno)  from disrequestdetl where ip_no =?"
            sqlCommand.CommandText = strQueryString
            sqlCommand.Parameters.Clear()
            sqlCommand.Parameters.AddWithValue("@IpNo", If(IPNumber, ""))
            ' With no requests, max(slno) is NULL and Convert.ToString turns it into an empty
            ' string; bound to SLNO that never matches, so the method returns an empty table.
            Dim slno As String = Convert.ToString(sqlCommand.ExecuteScalar)
            strQueryString = "SELECT A.DISCH_REASON,A.DRC_APPRDOCODE,B.DOC_NAME,C.IPC_DICREQSTATUS"
            strQueryString += " FROM DISREQUESTDETL A,DOCTOR B,IPADMISS C"
            ' Rows come back only while the admission flag is 'Y' and the approving doctor code
            ' exists in DOCTOR, so a cancelled request or an unknown doctor gives an empty table.
            strQueryString += " WHERE A.DRC_APPRDOCODE = B.DO_CODE AND A.IP_NO = C.IP_NO AND C.IPC_DICREQSTATUS='Y' AND A.IP_NO = ? AND A.SLNO = ?"
            sqlCommand.CommandText = strQueryString
            sqlCommand.Parameters.Clear()
            sqlCommand.Parameters.AddWithValue("@IpNo", If(IPNumber, ""))
            sqlCommand.Parameters.AddWithValue("@SlNo", If(slno, ""))
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtltable.Load(dr)
            End Using
            bllRtnValue = dtltable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bllRtnValue = Nothing
        Finally
            sqlCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
        Return bllRtnValue
    End Function
    ''' <summary>
    ''' Returns bed, room, nursing station, doctor, package and admission details for patients
    ''' currently holding a bed, newest allocation first. An empty Ip_Code drops the IP filter and
    ''' lists every patient allocation that matches the other conditions.
    ''' </summary>
    Public Function GetPatientBedInfoById(ByVal Ip_Code As String, Optional ByVal Callfrom As String = "") As DataTable
        Dim dtBedDetails As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtRtnValue As DataTable
        Dim strQueryString As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            sqlCommand.Connection = objOleDbConnection
            strQueryString = "  SELECT IPADMISS.PT_NO,    "
            strQueryString += "         IPADMISS.IP_NO,    "
            strQueryString += "         IPADMISS.PT_NO pt_no,    "
            strQueryString += "            NVL(  IPADMISS.IPC_TAXREQ,'N')   IPC_TAXREQ,    "
            strQueryString += "             initcap(ROOMTYPE.RTC_DESC) AS Room_Type, "
            strQueryString += "            initcap(NURSTATION.NSC_DESC) AS Nursing_Station,NURSTATION.NS_CODE AS NSCODE,BED.RT_CODE,ROOMTYPE.RTC_ALIAS,"
            strQueryString += "            initcap(DOCTOR.DOC_NAME) AS Doctor_Name,DOCTOR.DO_CODE AS Doctor_Code, IPADMISS.IPD_DATE,"
            strQueryString += "           IPADMISS.IPD_DATE AS Admission_Date,BED.BD_CODE as BdCode, "
            strQueryString += "              initcap(BED.BDC_NO) AS Bed_Number,TO_CHAR(RMALL.RMD_OCCUPDATE,'DD/MM/YYYY HH12:MI AM') AS Occupy_DATE,RMALL.RMC_OCCUPBY AS Occupy_By,"
            strQueryString += "         BED.BD_CODE As BedCode,NVL(ROOMMASTER.RMC_DESC,'') As RMC_DESC,ADMNREASON.RSC_DESC AS AdmissionReason,IPADMISS.PK_CODE AS PK_CODE,"
            strQueryString += "         PACKAGEMASTER.PKC_DESC AS PKC_DESC,SALUTATION.SAC_ALIAS,ROOMCATEGORY.RCC_DESC,IPADMISS.RC_CODE,IPADMISS.SC_CODE,IPADMISS.INS_SLNO "
            strQueryString += "    FROM  RMALL,           "
            strQueryString += "             BED, "
            strQueryString += "            IPADMISS, "
            strQueryString += "             ROOMCATEGORY, roommaster, "
            strQueryString += "             ROOMTYPE, NURSTATION,DOCTOR ,ADMNREASON,packagemaster,SALUTATION           "
            strQueryString += "    where    (RMALL.BD_CODE = BED.BD_CODE)        "
            strQueryString += "               AND (RMALL.IP_NO = IPADMISS.IP_NO) "
            strQueryString += "              AND (IPADMISS.RS_CODE = ADMNREASON.RS_CODE)"
            ' The (+) outer joins to room category, package, room master and salutation keep the
            ' row when those references are missing, while admission reason, room type, nursing
            ' station and doctor are inner joins, so a missing one of those drops the row.
            strQueryString += "            AND (IPADMISS.RC_CODE = ROOMCATEGORY.RC_CODE(+)) "
            strQueryString += "       AND IPADMISS.PK_CODE = PACKAGEMASTER.PK_CODE(+) "
            strQueryString += "            AND (BED.RT_CODE = ROOMTYPE.RT_CODE)"
            If Ip_Code.Length > 0 Then
                strQueryString += "             AND (IPADMISS.IP_NO = ?)"
                sqlCommand.Parameters.AddWithValue("@IpNo", Ip_Code)
            End If
            strQueryString += "              AND (BED.NS_CODE = NURSTATION.NS_CODE)  "
            strQueryString += "            AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE) "
            strQueryString += "            AND (IPADMISS.DO_CODE = DOCTOR.DO_CODE) "
            ' Only allocations where the occupant is 'P' are read, keeping other kinds of
            ' occupancy out of the result.
            strQueryString += "            AND (RMALL.RMC_OCCUPBY='P') "
            ' Any Callfrom other than "DT" keeps only allocations not yet released; with "DT"
            ' released allocations are included, so a patient moved between beds gets one row per
            ' allocation, ordered with the latest occupation first.
            If Callfrom <> "DT" Then
                strQueryString += "AND(RMALL.RMD_RELESEDATE IS NULL) AND (RMALL.RMC_RELESETYPE IS NULL)"
            End If
            strQueryString += " AND (SALUTATION.SA_CODE(+)=DOCTOR.SA_CODE ) "
            strQueryString += " Order By RMD_OCCUPDATE desc "

            sqlCommand.CommandText = strQueryString

            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtBedDetails.Load(dr)
            End Using
            dtRtnValue = dtBedDetails

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtRtnValue = Nothing
        Finally
            sqlCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
        Return dtRtnValue
    End Function

End Class
