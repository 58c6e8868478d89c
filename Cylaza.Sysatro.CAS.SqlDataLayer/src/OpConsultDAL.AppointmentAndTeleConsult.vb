' Reads and writes the data behind a consultation's teleconsult meeting, its last inpatient
' admission and a patient's attached images, using OLE DB against an Oracle database. The read
' methods open a connection per call, bind positional "?" parameters in order, load the result
' into a DataTable and log failures rather than throw. A typical flow reads a booking or visit
' row, which carries either a stored meeting ID or a freshly generated one, then passes that ID to
' SaveTeleConsultInvitation and later calls UpdateTeleConsultStart. Each method sets the class
' field sClinicalUser from GetClinicalUser, and the session supplies HoCode and userCode.
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports System.IO
Imports System.Globalization
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Reflection
Imports System.Collections.Generic
Partial Public Class OpConsultDAL

    ''' <summary>
    ''' Returns at most one row for the patient within the hospital held in Session("HoCode"),
    ''' namely the admission ranked first by discharge date. On failure it returns the empty or
    ''' partly loaded table rather than Nothing, so callers should check Rows.Count.
    ''' </summary>
    Public Function GetLastAdmission(ByVal pt_no As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim ipd_slno As Long = 0
        Dim sSql As String = ""
        Dim i As Integer, RowCnt As Integer
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oOleDbCommand.Connection = oConn
            ' Oracle sorts NULLs first under DESC, so an admission with no discharge date yet
            ' outranks all discharged ones and becomes the row kept by rownumber=1.
            sSql = "select * from (select ipd_date,ipd_disc,doc_name,row_number() over  ( order by ipd_disc desc) rownumber from ipadmiss,doctor where ipadmiss.do_code=doctor.do_code "
            sSql = sSql & " and pt_no=? and IPC_MHCODE=?"
            sSql = sSql & " order by ipd_disc desc) where rownumber=1 "
            oOleDbCommand.CommandText = sSql
            ' Appending "" turns a Nothing argument or session value into an empty string, so a
            ' missing session key binds as an empty value instead of failing.
            oOleDbCommand.Parameters.AddWithValue("?", pt_no & "")
            oOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Using objDr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(objDr)
            End Using
            oConn.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return oDataTable
        Finally
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds the advance booking behind a visit by joining on bk_slno and hospital code; a visit
    ''' with no booking yields an empty table, and Nothing is returned on error.
    ''' </summary>
    Public Function GetAppointmentInfoByVisit(ByVal VisitSlno As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oOleDbCommand.Connection = oConn
            ' MeetingId keeps the stored ADC_TELECONSULTID or else joins mh_code, bk_slno and a
            ' random number from 1000 to 9999, for example 'H1', 45 and 4821 give 'H1454821'. The
            ' suffix changes on each call until SaveTeleConsultInvitation stores it, and
            ' InvitationSend is 'Y' only once an ID is stored.
            sSql = " Select a.bk_slno,a.mh_code,b.ptd_date,nvl(b.ADC_TELECONSULT,'N') ADC_TELECONSULT,b.ADC_TELECONSULTID ,nvl(b.ADC_TELECONSULTID,(a.mh_code || ''|| b.bk_slno || '' ||round(dbms_random.value(1000,9999),0))) MeetingId,b.PTD_DATETIME AppTime,"
            ' The meeting time prefers the booked PTD_DATETIME and falls back to
            ' ADD_TELECONSULTTIME, the column SaveTeleConsultInvitation writes.
            sSql = sSql & "nvl(b.PTD_DATETIME,b.ADD_TELECONSULTTIME) ADC_TELECONSULTTIME,decode(b.ADC_TELECONSULTID,null,'N','Y') InvitationSend,b.DO_CODE, "
            sSql = sSql & " b.PTC_NAME,a.PT_NO FROM VISITdetl a,ADVBOOKBLCK b "
            sSql = sSql & "WHERE a.BK_SLNO=B.BK_SLNO AND A.MH_CODE=B.LH_CODE and a.vsc_slno=? "
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("?", VisitSlno)

            Using objDr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(objDr)
            End Using
            oConn.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Builds the same column set as GetAppointmentInfoByVisit for a visit looked up with no
    ''' booking join, so callers can treat both results alike. The times are the database's current
    ''' sysdate, and ADC_TELECONSULT is always 'Y'.
    ''' </summary>
    Public Function GetTeleConsultInfoByVisit(ByVal VisitSlno As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oOleDbCommand.Connection = oConn
            ' Here the meeting ID is seeded from vsc_slno plus the random suffix and comes from
            ' VISITDETL.VSC_TELECONSULTID, the column that the second update in
            ' SaveTeleConsultInvitation fills.
            sSql = "  Select a.bk_slno,a.mh_code,sysdate ptd_date,'Y' ADC_TELECONSULT,a.VSC_TELECONSULTID ADC_TELECONSULTID,nvl(a.VSC_TELECONSULTID,( a.vsc_slno || '' ||round(dbms_random.value(1000,9999),0))) MeetingId,sysdate AppTime, "
            sSql = sSql & "sysdate ADC_TELECONSULTTIME,decode(a.VSC_TELECONSULTID,null,'N','Y') InvitationSend,a.DO_CODE,  "
            sSql = sSql & " b.PTC_ptNAME PTC_NAME,a.PT_NO FROM VISITdetl a,patient b "
            ' The inner join to patient means a visit whose pt_no has no patient row returns no
            ' rows.
            sSql = sSql & "WHERE  a.vsc_slno=?  and a.pt_no=b.pt_no "
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("?", VisitSlno)

            Using objDr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(objDr)
            End Using
            oConn.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads one booking by serial and hospital code, adding contact fields, a token and the
    ''' salutation alias for sending the invitation.
    ''' </summary>
    Public Function GetAppointmentInfoByBkSlno(ByVal BkSlno As String, ByVal lhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oOleDbCommand.Connection = oConn
            sSql = " Select b.bk_slno,b.lh_code mh_code,b.ptd_date,nvl(b.ADC_TELECONSULT,'N') ADC_TELECONSULT,b.ADC_TELECONSULTID,"
            sSql = sSql & "nvl(b.ADC_TELECONSULTID,(b.lh_code || ''|| b.bk_slno || '' ||round(dbms_random.value(1000,9999),0))) MeetingId,b.PTD_DATETIME AppTime,b.Ptd_Date AppDate,"
            sSql = sSql & "nvl(b.PTD_DATETIME,b.ADD_TELECONSULTTIME) ADC_TELECONSULTTIME,decode(b.ADC_TELECONSULTID,null,'N','Y') InvitationSend,b.DO_CODE,"
            sSql = sSql & " c.SAC_ALIAS, b.PTC_NAME,b.PT_NO,b.PTC_EMAIL,b.PTC_MOBILE,b.DON_TOKEN FROM ADVBOOKBLCK b,Salutation c "
            sSql = sSql & "WHERE  b.bk_slno=? and b.lh_code=? "
            ' The (+) outer join keeps bookings with no matching salutation, and SAC_ALIAS comes
            ' back null for them.
            sSql = sSql & " and  b.sa_code=c.sa_code(+) "
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("?", BkSlno)
            oOleDbCommand.Parameters.AddWithValue("?", lhCode)

            Using objDr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(objDr)
            End Using
            oConn.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Stores one meeting ID on the booking, on the visit, or on both, inside one transaction so
    ''' that both updates commit or neither does. With both BkSlno and VscSlno empty, nothing is
    ''' updated and it still returns True, as it also does when no row matches.
    ''' </summary>
    Public Function SaveTeleConsultInvitation(ByVal BkSlno As String, ByVal lhCode As String, ByVal sMeetingId As String, ByVal MeetingTime As DateTime, Optional VscSlno As String = "", Optional DoCode As String = "") As Boolean
        Dim oOleDbTransaction As OleDbTransaction = Nothing
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim isSaved As Boolean = False
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            objCmd.Connection = oConn
            oOleDbTransaction = oConn.BeginTransaction()
            objCmd.Transaction = oOleDbTransaction
            If Not String.IsNullOrEmpty(BkSlno) Then
                ' The meridian mask in to_date accepts AM or PM, so 14:05:09 is sent as 02:05:09
                ' PM. The .NET string takes its separator and AM/PM marker from the invariant
                ' culture, so it writes the '/' and AM or PM that the mask matches.
                sSql = " Update advbookblck set ADC_TELECONSULTID=?,ADD_TELECONSULTTIME=to_date('" & MeetingTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') "
                sSql = sSql & "where  bk_slno=? and lh_code=? "
                objCmd.CommandText = sSql
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("?", sMeetingId)
                objCmd.Parameters.AddWithValue("?", BkSlno)
                objCmd.Parameters.AddWithValue("?", lhCode)
                objCmd.ExecuteNonQuery()
            End If
            ' The visit row is matched on doctor as well. With the default DoCode of "", a caller
            ' that passes only VscSlno binds an empty doctor code.
            If Not String.IsNullOrEmpty(VscSlno) Then
                sSql = " Update visitdetl set VSC_TELECONSULTID=? "
                sSql = sSql & "where  vsc_slno=? and do_code=? "
                objCmd.CommandText = sSql
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("?", sMeetingId)
                objCmd.Parameters.AddWithValue("?", VscSlno)
                objCmd.Parameters.AddWithValue("?", DoCode)
                objCmd.ExecuteNonQuery()
            End If
            ' Any exception before this point rolls back the booking update together with the
            ' visit update, and the method returns False after logging.
            oOleDbTransaction.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oOleDbTransaction IsNot Nothing Then
                If oOleDbTransaction IsNot Nothing Then oOleDbTransaction.Rollback()
            End If
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return False
        Finally
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Records when a visit's teleconsult began, only the first time. The IS NULL guard makes
    ''' repeat calls update nothing while still returning True. UsCode is accepted but not written.
    ''' </summary>
    Public Function UpdateTeleConsultStart(ByVal VisitSlno As String, ByVal doCode As String, ByVal StartTime As DateTime, ByVal UsCode As String) As Boolean
        Dim oOleDbTransaction As OleDbTransaction = Nothing
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim isOkay As Boolean = False
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            objCmd.Connection = oConn
            oOleDbTransaction = oConn.BeginTransaction()
            objCmd.Transaction = oOleDbTransaction
            ' The time is formatted the same way as ADD_TELECONSULTTIME in
            ' SaveTeleConsultInvitation, so the AM/PM text matches the to_date mask.
            sSql = " Update visitdetl set VSD_TELECONSULTSTART=to_date('" & StartTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') "
            sSql = sSql & "where  vsc_slno=? and do_code=? and VSD_TELECONSULTSTART is null"
            objCmd.CommandText = sSql
            objCmd.Parameters.AddWithValue("?", VisitSlno)
            objCmd.Parameters.AddWithValue("?", doCode)
            objCmd.ExecuteNonQuery()

            oOleDbTransaction.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oOleDbTransaction IsNot Nothing Then
                If oOleDbTransaction IsNot Nothing Then oOleDbTransaction.Rollback()
            End If
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return False
        Finally
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the doctor's display name, salutation and teleconsult application credentials for
    ''' one hospital code, with defaults of 'Dr.' for the alias and 'N' for the internal-teleconsult
    ''' flag.
    ''' </summary>
    Public Function GetTeleConsultSettings(ByVal DoCode As String, ByVal mhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oOleDbCommand.Connection = oConn
            sSql = " Select  A.doc_name,nvl(C.SAC_ALIAS,'Dr.') SAC_ALIAS,DOC_TELECONSULTAPPID,DOC_TELECONSULTAPPKEY,DOC_TELECONSULTAPPSECRET,nvl(B.DOC_INTERNALTELECONSULT,'N') DOC_INTERNALTELECONSULT  "
            sSql = sSql & "from doctor A, doctor_multi B,salutation C where a.do_code=b.do_code(+) "
            sSql = sSql & "and A.SA_CODE=c.sa_code(+) "
            ' nvl(B.MH_CODE,?)=? keeps a doctor who has no doctor_multi row, because the null code
            ' becomes mhCode and equals itself. A doctor whose doctor_multi rows all carry other
            ' codes gives no row. mhCode is bound twice because positional parameters cannot be
            ' reused.
            sSql = sSql & "and A.do_code=? and nvl(B.MH_CODE,?)=? "
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("?", DoCode)
            oOleDbCommand.Parameters.AddWithValue("?", mhCode)
            oOleDbCommand.Parameters.AddWithValue("?", mhCode)
            Using objDr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(objDr)
            End Using
            oConn.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces a patient's 'G' type image records for one visit, or for one IP number when VisitNo
    ''' is empty, with the rows in _OPImageList. It returns the string "True" on success and "" on
    ''' any failure after rollback. An empty list therefore only deletes the existing records.
    ''' </summary>
    Public Function SavePatientImages(_OPImageList As List(Of OPImageDto), ByVal DoCode As String, ByVal Ptno As String, VisitNo As String, IpNo As String, Optional ByVal cmodule As String = "") As String

        Dim dsPatImg As New DataTable
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim i As Integer = 0
        Dim MaxSlNo As Long
        Dim oOleDbTransaction As OleDbTransaction = Nothing
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            objCmd.Connection = oConn
            sClinicalUser = oAppSettings.GetClinicalUser()
            ' For module "WI", IpNo is used as the visit serial to look up today's IP
            ' consultation, and a new one is saved through IPConsultDAL when none exists (OpnKey =
            ' 0).
            If cmodule = "WI" Then
                Dim objOp = New OpConsultDAL
                Dim OpConsultDto = New IPConsultDto
                Dim OpConsultDto_ = New IPConsultDto
                Dim objOpDal As New IPConsultDAL
                OpConsultDto.DoctorCode = DoCode
                OpConsultDto.VisitSlNo = IpNo
                OpConsultDto.PatientNo = Ptno
                OpConsultDto.CVSlno = ""
                OpConsultDto.TRSlno = ""
                OpConsultDto.VisitDate = DateTime.Today
                OpConsultDto_ = objOpDal.GetIPConsultation(OpConsultDto.VisitSlNo, OpConsultDto.PatientNo, OpConsultDto.DoctorCode, OpConsultDto.VisitDate, OpConsultDto.CVSlno, OpConsultDto.TRSlno, OpConsultDto.PrevEntDate)

                If OpConsultDto_.OpnKey = 0 Then
                    OpConsultDto = objOpDal.Save(OpConsultDto, Nothing, Nothing)
                Else
                    OpConsultDto = OpConsultDto_
                End If

            End If
            Dim phy_slno = 0
            sSql = "Select PHY_SLNO FROM " & sClinicalUser & "PHYCATEGORYMAST where upper(PHY_DESC)='PATIENTIMAGES'"
            objCmd.CommandText = sSql
            ' Appending "" turns a DBNull or missing row into "", which Val reads as 0, so a
            ' missing PATIENTIMAGES category falls through to creation.
            phy_slno = Val(objCmd.ExecuteScalar & "")

            If phy_slno = 0 Then
                ' A new category takes the next serial and uses it as its rank too, for example a
                ' current maximum of 7 gives PHY_SLNO and RANK of 8. These statements run before
                ' BeginTransaction, so the category stays even if the image save later rolls back.
                sSql = "Select nvl(max(PHY_SLNO),0) PHY_SLNO FROM " & sClinicalUser & "PHYCATEGORYMAST"
                objCmd.CommandText = sSql
                phy_slno = Val(objCmd.ExecuteScalar & "") + 1
                sSql = "insert into " & sClinicalUser & "PHYCATEGORYMAST(PHY_SLNO, PHY_DESC, PHY_STATUS, US_CODE, RANK) values("
                sSql = sSql & CStr(phy_slno) & ",'PATIENTIMAGES','Y',?," & phy_slno & ")"
                objCmd.CommandText = sSql
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("userCode") & "")
                objCmd.ExecuteNonQuery()
            End If

            oOleDbTransaction = oConn.BeginTransaction()
            objCmd.Transaction = oOleDbTransaction
            objCmd.Parameters.Clear()
            ' An exclusive lock, held until commit or rollback, stops other sessions from
            ' inserting PATIENTFILES rows. Without it, two savers could read the same max(PFID)+1
            ' in the loop below.
            objCmd.CommandText = "lock table PATIENTFILES in exclusive mode"
            objCmd.ExecuteNonQuery()
            ' The delete uses the method's DoCode, Ptno and VisitNo or IpNo, while each insert
            ' below takes its doctor, visit, IP and patient values from its OPImageDto. The new
            ' rows match this delete filter only when the DTOs carry the same values.
            If VisitNo <> "" Then
                sSql = "delete from PATIENTFILES where VSC_SLNO=? AND PFC_TYPE='G' AND PT_NO=? AND DO_CODE=?"
                objCmd.CommandText = sSql
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("?", VisitNo & "")
                objCmd.Parameters.AddWithValue("?", Ptno & "")
                objCmd.Parameters.AddWithValue("?", DoCode & "")
                objCmd.ExecuteNonQuery()
            Else
                sSql = "delete from PATIENTFILES where IP_NO=? AND PFC_TYPE='G' AND PT_NO=? AND DO_CODE=?"
                objCmd.CommandText = sSql
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("?", IpNo & "")
                objCmd.Parameters.AddWithValue("?", Ptno & "")
                objCmd.Parameters.AddWithValue("?", DoCode & "")
                objCmd.ExecuteNonQuery()
            End If

            For Each ImagList As OPImageDto In _OPImageList

                ' PFID is computed again for each image, so the rows receive consecutive numbers,
                ' for example 101, 102 and 103 when the current maximum is 100.
                sSql = " select nvl(max(PFID),0)+1 MaxSlNo from PATIENTFILES "
                objCmd.Parameters.Clear()
                objCmd.CommandText = sSql
                MaxSlNo = CType(objCmd.ExecuteScalar, Long)

                sSql = " Insert Into  PATIENTFILES  "
                sSql = sSql & " ( PFID,"
                sSql = sSql & " FILENAME, "
                sSql = sSql & " DESCRIPTION , "
                sSql = sSql & " DOCDATE , "
                sSql = sSql & " DO_CODE , "
                sSql = sSql & " US_CODE, "
                sSql = sSql & " VSC_SLNO  ,  "
                sSql = sSql & " IP_NO  , "
                sSql = sSql & " ED_DATE, "
                sSql = sSql & "  filesize , "
                sSql = sSql & "  filetype,phy_slno,PT_NO,FTP_FILENAME,PFC_TYPE ) "
                sSql = sSql & "  values(?,?,?"
                ' DOCDATE gets today's date with no time part, while ED_DATE receives the database
                ' sysdate.
                sSql = sSql & ",to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy '),?"
                sSql = sSql & ",?,?"
                sSql = sSql & ",?,sysdate,?"
                sSql = sSql & ",?," & phy_slno & ","
                sSql = sSql & "?,?,'G') "
                objCmd.CommandText = sSql
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("?", CType(MaxSlNo, String))
                objCmd.Parameters.AddWithValue("?", ImagList.imagePath)
                objCmd.Parameters.AddWithValue("?", ImagList.sRemarks & "")
                objCmd.Parameters.AddWithValue("?", ImagList.DoCode & "")
                objCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("userCode") & "")
                objCmd.Parameters.AddWithValue("?", ImagList.VisitNo & "")
                objCmd.Parameters.AddWithValue("?", ImagList.IpNo & "")
                objCmd.Parameters.AddWithValue("?", ImagList.PatientFileSize & "")
                objCmd.Parameters.AddWithValue("?", ImagList.PatientFileType & "")
                objCmd.Parameters.AddWithValue("?", ImagList.PatientNo & "")
                ' imagePath is bound to both FILENAME and FTP_FILENAME.
                objCmd.Parameters.AddWithValue("?", ImagList.imagePath)
                objCmd.ExecuteNonQuery()
            Next
            oOleDbTransaction.Commit()

            Return "True"
        Catch ex As Exception
            oAppSettings.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex)
            If oOleDbTransaction IsNot Nothing Then
                oOleDbTransaction.Rollback()
            End If
            Return ""
        Finally
            objCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
