' Reads theatre surgery requests, bookings and related master data from an Oracle database for one
' patient, request or booking. Each method builds its own connection from AppSettings, runs one
' query and disposes the connection and command in Finally, so no state is shared between calls
' and they can be made in any order. Most methods use OleDb, where "?" markers bind by position in
' the order parameters are added. The two name-lookup methods use System.Data.OracleClient with a
' named :SrSlno parameter and GetConnectionStringForFunc. Errors are logged through
' SaveTextToFile, and each method then rethrows or returns its own fallback value as described at
' that method.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Data.OracleClient

Partial Public Class TheaterDAL


#Region "Get Patient Booking table"
    ''' <summary>
    ''' Counts the patient's surgery requests dated from today's midnight onward whose status is not
    ''' C or P. It returns 0 when there are none. When the query fails, the error is logged and
    ''' rethrown.
    ''' </summary>
    Public Function GetPatientSurgeryRequest(ByVal ptNo As String) As Integer
        Dim theatreDTO As New AppSettings
        Dim pSearchCnt As Integer
        Dim sqlstr As String
        Dim SqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim pSearchDTO As Integer = 0


        sqlstr = ""
        Try

            SqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            SqlConnection.Open()
            sqlCommand.Connection = SqlConnection
            ' The lower bound is today's date with the time forced to 00:00:00, so requests dated
            ' earlier today still count. Nvl maps a null status to 'N' because a NULL compared
            ' with NOT IN is never true, and those rows would otherwise be silently excluded from
            ' the count.
            sqlstr = "Select Count(*) From Patsurreqmast Where Rq_Surdate >= To_date(to_char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') And Patsurreqmast.Pt_No = ? And Nvl(Rq_Status,'N') Not In ('C','P')"
            sqlCommand.CommandText = sqlstr
            ' OleDb ignores the "?" name and binds by position; If(ptNo, "") makes a Nothing
            ' argument bind a string value instead of an unset parameter.
            sqlCommand.Parameters.AddWithValue("?", If(ptNo, ""))
            ' Count(*) always returns exactly one row, even when nothing matches, so ExecuteScalar
            ' yields a number here and CType narrows it to Integer.
            pSearchCnt = CType(sqlCommand.ExecuteScalar(), Integer)
            SqlConnection.Close()

            Return pSearchCnt
        Catch ex As Exception
            ' The log entry carries the class and method name, the message and the current
            ' request's raw URL; the bare Throw then rethrows with the original stack trace.
            theatreDTO.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " _
            & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            ' Finally runs on both the return and the rethrow path; disposing the connection also
            ' closes it when the exception skipped the Close above.
            sqlCommand.Dispose()
            SqlConnection.Dispose()

        End Try

    End Function

#End Region

#Region "Get Patient Surgery Request Details"
    ''' <summary>
    ''' Returns one row per request of the patient dated today or later with status R, A or S. Each
    ''' row holds the request and surgery dates as 12-hour text, the Surmast description or else the
    ''' free-text PRC_SURGERYNAME, the doctor name, the status, a priority label, and any linked
    ''' booking's date and cancel flag. No match gives an empty table; an error is logged and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetPatientSurgeryRequestDetails(ByVal ptNo As String) As DataTable
        Dim theatreDTO As New AppSettings
        Dim dtlstCount As DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        dtlstCount = New DataTable
        Dim sqlstr As String = ""
        Try

            sqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' Decode turns the priority code into a label, e.g. 'H' gives 'URGENT'; a code not
            ' listed gives a null Priority.
            sqlstr = "Select To_Char(Patsurreqmast.Rq_Date,'dd/MM/yyyy hh:mi:ss AM') Rq_Date,nvl(Surmast.Src_Desc,Patsurreqmast.PRC_SURGERYNAME) Src_Desc, To_Char(Patsurreqmast.Rq_Surdate,'dd/MM/yyyy hh:mi:ss AM') Rq_Surdate,Doctor.Doc_Name, Patsurreqmast.Rq_Status,Decode(Patsurreqmast.Src_Priority,'L','NORMAL','H','URGENT','E','ELECTIVE','R','EMERGECY') Priority,THEATBOOK.TBD_DATE,nvl(THEATBOOK.TB_CANCEL,'N') TB_CANCEL "
            ' The (+) marks are Oracle outer joins, so a request is kept even without a Surmast,
            ' Doctor or THEATBOOK match. An unbooked request gets a null TBD_DATE and TB_CANCEL
            ' 'N' through nvl, and a request with several THEATBOOK rows appears once per booking
            ' row.
            sqlstr = sqlstr + "From Patsurreqmast,THEATBOOK, Surmast, Doctor Where Patsurreqmast.Sr_Code = Surmast.Sr_Code(+) And Patsurreqmast.Rq_Docode = Doctor.Do_Code(+)  AND PATSURREQMAST.SR_SLNO =THEATBOOK.SR_SLNO(+) " + _
            "And Patsurreqmast.Pt_No = ? And (Rq_Status='R' Or Rq_Status='A' Or Rq_Status='S') And Rq_Surdate >= To_Date(To_Char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sqlCommand.CommandText = sqlstr
            sqlCommand.Parameters.AddWithValue("?", If(ptNo, ""))

            ' Load reads every row into the table before the Using block disposes the reader, so
            ' the returned table no longer depends on the connection.
            Using dtResult As OleDbDataReader = sqlCommand.ExecuteReader()
                dtlstCount.Load(dtResult)
            End Using
            sqlConnection.Close()
            Return dtlstCount
        Catch ex As Exception
            theatreDTO.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " _
            & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close also runs on the success path after the earlier Close; closing an already
            ' closed OleDbConnection does nothing.
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            theatreDTO = Nothing
        End Try

    End Function
#End Region

#Region " Get getMajorComplication Template"
    ''' <summary>
    ''' Returns the slno and description of every major complication whose MAJ_STATUS is 'Y', sorted
    ''' by description; an error is logged and returns Nothing.
    ''' </summary>
    Public Function getMajorComplicationTemplate() As DataTable
        Dim theatreDTO As New AppSettings
        Dim dtlstCount As DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        dtlstCount = New DataTable
        Dim sqlstr As String = ""
        Dim struser As String = ""
        Try
            struser = theatreDTO.GetClinicalUser()
            sqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection

            ' struser from GetClinicalUser is pasted straight before the table name, because a
            ' schema in an identifier cannot be bound as a parameter; when it names a schema it
            ' must include the trailing dot, e.g. "CLIN." giving CLIN.MAJORCOMPMAST.
            sqlstr = "Select MAJ_SLNO, MAJ_DESC from " + struser + "MAJORCOMPMAST  where MAJ_STATUS = 'Y'  order by MAJ_DESC"

            sqlCommand.CommandText = sqlstr

            Using dtResult As OleDbDataReader = sqlCommand.ExecuteReader()
                dtlstCount.Load(dtResult)
            End Using
            sqlConnection.Close()
            Return dtlstCount
        Catch ex As Exception
            theatreDTO.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " _
             & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            theatreDTO = Nothing
        End Try

    End Function
#End Region

#Region " Get Default TheatreDr Wise"
    ''' <summary>
    ''' For one doctor code, returns the default theatre and anaesthesia type stored in
    ''' pharmacysettings together with their descriptions; an error is logged and returns Nothing.
    ''' </summary>
    Public Function GetDefaultTheatreDrWise(ByVal DoCode As String) As DataTable
        Dim theatreDTO As New AppSettings
        Dim dtlstCount As DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        dtlstCount = New DataTable
        Dim sqlstr As String = ""
        Dim struser As String = ""
        Try
            struser = theatreDTO.GetClinicalUser()
            sqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' Only pharmacysettings gets the struser prefix; THEATRE and ANESTYPE resolve in the
            ' connection's default schema. The outer joins keep the settings row when its theatre
            ' or anaesthesia code has no match, leaving that description null.
            sqlstr = "select THEATRE.THC_DESC,THEATRE.TH_CODE,ANESTYPE.AN_CODE, ANESTYPE.ANC_DESC from " + struser + "pharmacysettings,THEATRE,ANESTYPE "
            sqlstr = sqlstr + " where pharmacysettings.TH_CODE=THEATRE.TH_CODE(+) and pharmacysettings.AN_CODE=ANESTYPE.AN_CODE(+) and DO_CODE=?"

            sqlCommand.CommandText = sqlstr
            sqlCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            Using dtResult As OleDbDataReader = sqlCommand.ExecuteReader()
                dtlstCount.Load(dtResult)
            End Using
            sqlConnection.Close()
            Return dtlstCount
        Catch ex As Exception
            theatreDTO.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " _
             & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            theatreDTO = Nothing
        End Try
    End Function
#End Region

#Region "Equipment list based Booking ID for Surgery Request"
    ''' <summary>
    ''' Lists the equipment resources ('EQ' type) attached to surgery request ReqNo, with the
    ''' equipment name and SRN_ORDER returned as ItemSlno. The join to EQUIPMENTS is inner, so a
    ''' resource row whose EQ_CODE has no equipment record is left out. The connection is never
    ''' closed explicitly; Dispose in Finally closes it.
    ''' </summary>
    Public Function GetEquipmentAssignmentsBySrNo(ByVal HoCode As String, Optional ByVal ReqNo As String = "") As DataTable
        Dim theatreDTO As New AppSettings
        Dim dtEventList As New DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        Dim sqlstr As String = ""
        Try

            sqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlstr = ""
            sqlstr = " SELECT PATSURREQRESOURCEDETL.EQ_CODE, EQ_NAME,  PATSURREQRESOURCEDETL.SRC_TYPE EQ_TYPE,PATSURREQRESOURCEDETL.SRN_ORDER ItemSlno "
            sqlstr = sqlstr & "  FROM PATSURREQRESOURCEDETL, EQUIPMENTS"
            sqlstr = sqlstr & " WHERE     PATSURREQRESOURCEDETL.EQ_CODE = EQUIPMENTS.EQ_CODE "
            sqlstr = sqlstr & "       AND PATSURREQRESOURCEDETL.SRC_TYPE='EQ' "

            sqlstr = sqlstr & "       AND SR_SLNO = ? "
            sqlCommand.CommandText = sqlstr
            ' ReqNo defaults to "" when omitted; the single marker is SR_SLNO.
            sqlCommand.Parameters.AddWithValue("?", If(ReqNo, ""))

            Using dtResult As OleDbDataReader = sqlCommand.ExecuteReader()
                dtEventList.Load(dtResult)
            End Using
            Return dtEventList
        Catch ex As Exception
            theatreDTO.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " _
              & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function
#End Region

#Region "SurgeryName Wise Booking Id"
    ''' <summary>
    ''' Returns the comma-joined surgery descriptions of every THEATBOOK row sharing one TB_SLNOUQ,
    ''' cut to at most 3900 characters. No matching row makes the aggregate null, which comes back
    ''' as ""; an error also returns "".
    ''' </summary>
    Public Function GetMultipleSurName(ByVal SrSlno As String) As String
        Dim theatreDTO As New AppSettings
        Dim Str As String
        Dim sqlstr As String
        Dim SqlConnection As New OracleConnection
        Dim sqlCommand As New OracleCommand
        Dim appCnt As Integer = 0
        Dim strSugery As String
        Dim strOraclevrsn As String
        sqlstr = ""
        Try
            ' The version string picks the aggregate: exactly "10" uses wm_concat, because listagg
            ' is only available from Oracle 11g Release 2. Any other value uses listagg, which
            ' lists descriptions in ascending TBC_PRIMARY order, so a 'N' row comes before a 'Y'
            ' row.
            strOraclevrsn = theatreDTO.GetOracleVersion()
            SqlConnection.ConnectionString = theatreDTO.GetConnectionStringForFunc()
            SqlConnection.Open()
            sqlCommand.Connection = SqlConnection
            sqlstr = "   SELECT  "
            If strOraclevrsn = "10" Then
                ' DBMS_LOB.SUBSTR(..., 3900, 1) keeps the first 3900 characters, which keeps the
                ' result below the 4000-character VARCHAR2 limit.
                sqlstr = sqlstr + "  DBMS_LOB.SUBSTR(wm_concat (SRC_DESC),3900,1) "
            Else
                sqlstr = sqlstr + "  DBMS_LOB.SUBSTR(listagg(SRC_DESC,',') within group(order by TBC_PRIMARY),3900,1) "
            End If
            sqlstr = sqlstr + " FROM THEATBOOK, SURMAST WHERE THEATBOOK.SR_CODE = SURMAST.SR_CODE "
            sqlstr = sqlstr + " AND THEATBOOK.TB_SLNOUQ = :SrSlno "
            sqlCommand.CommandText = sqlstr
            ' OracleClient binds by name, and the parameter name is written without the colon used
            ' in the SQL text.
            sqlCommand.Parameters.AddWithValue("SrSlno", If(SrSlno, ""))
            ' VB's & treats a DBNull or Nothing result as an empty string, so a null aggregate
            ' becomes "" instead of throwing.
            strSugery = sqlCommand.ExecuteScalar() & ""
            SqlConnection.Close()
            Str = strSugery
            Return Str
        Catch ex As Exception
            ' This log entry appends the SQL text to the message and passes no exception object,
            ' unlike the OleDb methods.
            theatreDTO.SaveTextToFile("TheatreDAL ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source + sqlstr, Nothing, "", "")
            Return ""
        Finally
            sqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
#End Region

#Region "Get Resource detail List"
    ''' <summary>
    ''' Lists every resource row of one surgery request with the doctor's display name, speciality
    ''' and ordering columns. The constant Saved and Removed columns are 0 here, while booking rows
    ''' from GetBookingDetailsWithTbslno_Multiple carry Saved 1. SRN_ORDER is returned twice, as
    ''' Priority and as srn_order.
    ''' </summary>
    Public Function GetResourceAssignDet(Optional ByVal ReqSlno As String = "") As DataTable
        Dim theatreDTO As New AppSettings
        Dim dtEventList As New DataTable
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim sqlstr As String = ""

        Try
            sqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlstr = ""


            ' The CASE prefixes the doctor name with the salutation alias or 'Dr.' when the alias
            ' is null, INITCAP applied to the alias only; a row with no matched doctor gets no
            ' name.
            sqlstr = "  SELECT Patsurreqmast.SR_SLNO,PATSURREQRESOURCEDETL.DO_CODE,(CASE  "
            sqlstr = sqlstr + " WHEN DOCTOR.DOC_NAME IS NOT NULL THEN INITCAP (NVL (SALUTATION.SAC_ALIAS, 'Dr.'))"
            sqlstr = sqlstr + "|| ' '|| DOCTOR.DOC_NAME ELSE '' END)  "
            sqlstr = sqlstr + " DOC_NAME,INITCAP (SPECIALITY.SPC_DESC) SPECIALITY, "
            sqlstr = sqlstr + " PATSURREQRESOURCEDETL.SRN_ORDER Priority,PATSURREQRESOURCEDETL.SRC_TYPE TBC_TYPE  ,0 Saved,0 Removed,PATSURREQRESOURCEDETL.SRC_RESOURCETYPE ResourcePriority,srn_order "
            sqlstr = sqlstr + " FROM PATSURREQRESOURCEDETL,Patsurreqmast, DOCTOR, SPECIALITY, SALUTATION "
            sqlstr = sqlstr + " WHERE PATSURREQRESOURCEDETL.DO_CODE = DOCTOR.DO_CODE(+)  "
            ' The outer join sits on the resource side, so a request with no resources still
            ' returns one row holding SR_SLNO and null resource columns rather than an empty
            ' table.
            sqlstr = sqlstr + "  AND Patsurreqmast.SR_SLNO = PATSURREQRESOURCEDETL.SR_SLNO(+)  "
            sqlstr = sqlstr + " AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+)  "
            sqlstr = sqlstr + " AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+)  "
            sqlstr = sqlstr + " AND Patsurreqmast.sr_SLNO = ?  "

            sqlCommand.CommandText = sqlstr
            sqlCommand.Parameters.AddWithValue("?", If(ReqSlno, ""))

            Using dtResult As OleDbDataReader = sqlCommand.ExecuteReader()
                dtEventList.Load(dtResult)
            End Using

            Return dtEventList
        Catch ex As Exception
            theatreDTO.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " _
             & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function
#End Region

#Region "Get Multiple Procedure From Theatre Table"
    ''' <summary>
    ''' Loads every non-cancelled THEATBOOK row matching a comma-separated list of booking numbers
    ''' within one hospital, with surgery, diagnosis, theatre, table, doctor, hospital and
    ''' booking-user details. The primary procedure comes first. An error is logged and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetBookingDetailsWithTbslno_Multiple(ByVal tbslno As String, ByVal Mh_Code As String) As DataTable
        Dim theatreDTO As New AppSettings
        Dim dtbkInfList As DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        dtbkInfList = New DataTable
        Dim Sqlstr = ""
        Try
            sqlConnection.ConnectionString = theatreDTO.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection

            Sqlstr = "SELECT THEATBOOK.SR_CODE SurgCode, "
            Sqlstr = Sqlstr & "  THEATBOOK.PAT_TYPE, "
            Sqlstr = Sqlstr & "  THEATBOOK.IP_NO, "
            Sqlstr = Sqlstr & "  SRC_DESC SugeryName, "
            Sqlstr = Sqlstr & "  SLNO Priority, "
            Sqlstr = Sqlstr & "  THN_HOURS Duration, "
            Sqlstr = Sqlstr & "  TB_SLNO, "
            Sqlstr = Sqlstr & "  THEATBOOK.IC_CODE ICDCode, "
            Sqlstr = Sqlstr & "  ICDSCODES.ICC_DESC Diagnosis , "
            Sqlstr = Sqlstr & "  ICDSCODES.IC_CODE DiagCode, "


            ' A PAT_TYPE of 'I' takes the booking's IP_NO, and any other value, with null read as
            ' 'O', takes the visit number VSC_SLNOUNIQ.
            Sqlstr = Sqlstr & "  DECODE(NVL(THEATBOOK.PAT_TYPE,'O'),'I',theatbook.IP_NO,VSC_SLNOUNIQ ) IP_NO, "
            Sqlstr = Sqlstr & "  VSC_SLNOUNIQ, "
            Sqlstr = Sqlstr & "  THEATBOOK.SR_SLNO, "
            Sqlstr = Sqlstr & "  SRC_SITE, "
            Sqlstr = Sqlstr & "  SRC_SIDE, "
            Sqlstr = Sqlstr & "  SRC_SIGMEDICALPROB, "
            Sqlstr = Sqlstr & "  SURGERYPOSITION.SSC_DESC, "
            Sqlstr = Sqlstr & "  theatbook.PT_NO, "
            Sqlstr = Sqlstr & "  BKD_DATE, "

            Sqlstr = Sqlstr & "  theatbook.TH_CODE, "
            Sqlstr = Sqlstr & "  THEATRE.THC_DESC, "
            Sqlstr = Sqlstr & "  theatbook.TH_CODE thcode, "
            Sqlstr = Sqlstr & "  THEATRE.THC_DESC TheatreName, "
            Sqlstr = Sqlstr & "  TBC_MHCODE, "

            Sqlstr = Sqlstr & "  TO_CHAR(TBD_DATE,'dd/MM/yyyy HH12:MI AM') ScheStrTime, "
            Sqlstr = Sqlstr & "  TBD_DATE, "
            Sqlstr = Sqlstr & "  TO_CHAR(TBD_ENDDATE,'dd/MM/yyyy HH12:MI AM') ScheEndTime, "
            Sqlstr = Sqlstr & "  TBD_ENDDATE, "
            Sqlstr = Sqlstr & "  theatbook.OT_CODE, "

            Sqlstr = Sqlstr & "  OTTABLES.OTC_DESC, "
            Sqlstr = Sqlstr & "  theatbook.OT_CODE tbcode, "
            Sqlstr = Sqlstr & "  OTTABLES.OTC_DESC TableName, "
            Sqlstr = Sqlstr & "  theatbook.VSC_SLNOUNIQ, "

            Sqlstr = Sqlstr & "  THEATBOOK.DO_CODE, "

            ' Constant Saved 1 and Removed 0 columns are returned with every booking row.
            Sqlstr = Sqlstr & "  1 Saved, "
            Sqlstr = Sqlstr & "  0 Removed, "
            Sqlstr = Sqlstr & "  TH_REMARK Remarks, "
            Sqlstr = Sqlstr & "  NVL(TBC_STATUS,'BKD') TBC_STATUS, "
            Sqlstr = Sqlstr & "  NVL(TBC_EMERGENCY,'N') Emergency, "

            Sqlstr = Sqlstr & "  (SELECT initcap(DOCTOR.DOC_NAME ) DOC_NAME "
            Sqlstr = Sqlstr & "  FROM doctor "
            Sqlstr = Sqlstr & "  WHERE DOCTOR.DO_CODE=THEATBOOK.DO_CODE "
            Sqlstr = Sqlstr & "  ) DOC_NAME, "

            Sqlstr = Sqlstr & "  (SELECT (doctor.doc_email ) doc_email "
            Sqlstr = Sqlstr & "  FROM doctor "
            Sqlstr = Sqlstr & "  WHERE DOCTOR.DO_CODE=THEATBOOK.DO_CODE "
            Sqlstr = Sqlstr & "  ) doc_email, "
            Sqlstr = Sqlstr & "  THEATBOOK.TBC_RESCHEDULE , "

            Sqlstr = Sqlstr & "  NVL(TBC_PACDONE,'N') PacDone, "
            Sqlstr = Sqlstr & "  Multihospital.Mhc_Desc, "
            Sqlstr = Sqlstr & "  Multihospital.Mhc_Add1, "
            Sqlstr = Sqlstr & "  USERS.USC_NAME , "
            Sqlstr = Sqlstr & "  SURMAST.SRC_ECLAIMCODE SurgeryCptCode,SURMAST.SRC_ALIAS SurgeryAliasName ,NVL(THEATBOOK.TBC_PRIMARY,'Y')Primary,THEATBOOK.TB_SLNOUQ TB_SLNOUQ "

            Sqlstr = Sqlstr & " ,theatbook.AN_CODE AnesCode,PATSURREQMAST.PRC_SURGERYNAME,Prc_Anticoagmedication,Prc_Medicines,Prn_Stopmedicinedays, "
            ' entrycnt counts the non-cancelled PATSURGERY rows for the same booking and patient;
            ' 0 means no surgery entry has been recorded for that booking yet.
            Sqlstr = Sqlstr & " (select count(PATSURGERY.tb_slno) from PATSURGERY where PATSURGERY.tb_slno=theatbook.tb_slno and PATSURGERY.pt_no=theatbook.pt_no and nvl(PATSURGERY.src_cancel,'N')='N' )  entrycnt"


            Sqlstr = Sqlstr & "  FROM theatbook, "
            Sqlstr = Sqlstr & "  PATSURREQMAST, "
            Sqlstr = Sqlstr & "  SURGERYPOSITION, "
            Sqlstr = Sqlstr & "  surmast, "
            Sqlstr = Sqlstr & "  THEATRE, "
            Sqlstr = Sqlstr & "  ICDSCODES, "
            Sqlstr = Sqlstr & "  ottables, "
            Sqlstr = Sqlstr & "  multihospital , "
            Sqlstr = Sqlstr & "  users "
            ' Surmast, THEATRE and multihospital are inner joins, so a booking missing any of them
            ' is dropped; the other tables are outer joins that leave null columns.
            Sqlstr = Sqlstr & "WHERE THEATBOOK.SR_CODE     = surmast.sr_code "
            Sqlstr = Sqlstr & "AND THEATBOOK.SR_SLNO       = PATSURREQMAST.SR_SLNO(+) "
            Sqlstr = Sqlstr & "AND PATSURREQMAST.SS_CODE   = SURGERYPOSITION.SS_CODE(+) "
            Sqlstr = Sqlstr & "AND THEATBOOK.IC_CODE       = ICDSCODES.IC_CODE(+) "
            Sqlstr = Sqlstr & "AND THEATBOOK.TH_CODE       = THEATRE.TH_CODE "
            Sqlstr = Sqlstr & "AND THEATBOOK.OT_CODE       = OTTABLES.OT_CODE(+) "
            Sqlstr = Sqlstr & "AND theatbook.TBC_MHCODE    = Multihospital.Mh_Code "
            Sqlstr = Sqlstr & "AND theatbook.Tbc_Bookuscode=Users.Us_Code(+) "

            ' One marker is built per list item. For example "12, 13,,14" splits into "12", " 13"
            ' and "14", since RemoveEmptyEntries drops the empty piece, and produces "?,?,?".
            Dim tbslnoItems As String() = tbslno.Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim tbslnoMarks As String = ""
            For i As Integer = 0 To tbslnoItems.Length - 1
                tbslnoMarks = tbslnoMarks & If(i = 0, "?", ",?")
            Next
            ' NVL matches the booking's unique number when it is set and falls back to TB_SLNO
            ' otherwise, so either kind of number can be passed.
            Sqlstr = Sqlstr & "AND NVL(THEATBOOK.TB_SLNOUQ ,THEATBOOK.TB_SLNO)   in (" & tbslnoMarks & ") "
            Sqlstr = Sqlstr & "AND NVL(TB_CANCEL,'N')     <>'Y' "
            Sqlstr = Sqlstr & "AND theatbook.TBC_MHCODE    =? "
            ' Descending order puts TBC_PRIMARY 'Y' ahead of 'N', and a null flag counts as 'Y'.
            Sqlstr = Sqlstr & " order by nvl(tbc_primary,'Y') desc"


            sqlCommand.CommandText = Sqlstr
            ' Parameters must be added in marker order: the list items first, then Mh_Code for the
            ' last marker. Trim then Trim("'"c) lets a quoted list such as "'12', '13'" bind as 12
            ' and 13.
            For Each tbslnoItem As String In tbslnoItems
                sqlCommand.Parameters.AddWithValue("?", tbslnoItem.Trim().Trim("'"c))
            Next
            sqlCommand.Parameters.AddWithValue("?", Mh_Code.Trim)

            Using dtResult As OleDbDataReader = sqlCommand.ExecuteReader()
                dtbkInfList.Load(dtResult)
            End Using

            sqlConnection.Close()

            Return dtbkInfList
        Catch ex As Exception
            theatreDTO.SaveTextToFile("TheaterDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
            theatreDTO = Nothing
        End Try

    End Function
#End Region

#Region " SurgeryName Wise Request ID"
    ''' <summary>
    ''' Returns the surgery names of every PATSURREQMAST row sharing one SR_SLNOUQ as a single
    ''' comma-separated string, using the Surmast description or else PRC_SURGERYNAME, each in
    ''' INITCAP. No matching row returns "".
    ''' </summary>
    Public Function GetMultipleSurNameRequest(ByVal SrSlno As String) As String
        Dim theatreDTO As New AppSettings
        Dim Str As String
        Dim sqlstr As String
        Dim SqlConnection As New OracleConnection
        Dim sqlCommand As New OracleCommand
        Dim appCnt As Integer = 0
        Dim strSugery As String

        sqlstr = ""
        Try

            SqlConnection.ConnectionString = theatreDTO.GetConnectionStringForFunc()
            SqlConnection.Open()
            sqlCommand.Connection = SqlConnection
            ' XMLAGG joins every name followed by a comma, EXTRACT takes the text and RTRIM strips
            ' trailing commas. For example, names "hernia repair" and "biopsy" give "Hernia
            ' Repair,Biopsy,", which becomes "Hernia Repair,Biopsy".
            sqlstr = "   SELECT  RTRIM(XMLAGG (XMLELEMENT (E, INITCAP(nvl(SRC_DESC,PRC_SURGERYNAME)) ||',')).EXTRACT  ( '//text()' ), ',') "
            sqlstr = sqlstr + " FROM PATSURREQMAST, SURMAST WHERE PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+) "
            sqlstr = sqlstr + " AND PATSURREQMAST.SR_SLNOUQ = :SrSlno "

            sqlCommand.CommandText = sqlstr
            sqlCommand.Parameters.AddWithValue("SrSlno", If(SrSlno, ""))
            ' A null aggregate, when no request row matches, turns into "" through the &
            ' concatenation.
            strSugery = sqlCommand.ExecuteScalar() & ""
            SqlConnection.Close()
            Str = strSugery
            Return Str

        Catch ex As Exception
            'Handle the error
            theatreDTO.SaveTextToFile("TheatreDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source & sqlstr, Nothing, "", "")
            ' On error this returns Nothing, while GetMultipleSurName returns "", so callers of
            ' the two must handle both.
            Return Nothing
        Finally
            sqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
#End Region

End Class
