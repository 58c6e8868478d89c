' Reads operation-note records and their related lookup data from the clinical database over OLE
' DB and returns each result as a DataTable. Every function follows the same pattern: it opens its
' own connection from AppSettings, loads the schema prefix into the shared field sClinicalUser,
' builds the SQL text, loads a reader into a DataTable, and disposes the command and connection in
' Finally. A failure is logged through SaveTextToFile with the method name and request URL, and
' the function returns Nothing instead of rethrowing, so callers must check for Nothing.
' GetOperationDate lists a patient's notes by OTNOTE_CODE. The other functions filter on that same
' key to fetch one note's details, staff, procedures and implants.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.mail
Imports System.Net.Mail
Imports System.Net.Mime
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports Cylaza.Sysatro.CAS.SqlDataLayer.DataConnection
Imports System.Data.SqlTypes
Imports ClosedXML.Excel
Imports System.Resources.ResXResourceReader
Imports System.Resources
Imports System.IO

Partial Public Class OperationNotesDAL
    ''' <summary>
    ''' Schema prefix placed directly in front of table names with no separator added. Each function
    ''' reassigns it from GetClinicalUser before building SQL, so no call depends on the value left
    ''' by an earlier one.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Get the Operation Notes Date
    ''' </summary>
    ''' <param name="PatientNo">Patient Unique Number</param>
    ''' <param name="docode">Doctor code</param>
    ''' <param name="OPIP">Type of Patient</param>
    ''' <param name="IPNo">visit number</param>
    Public Function GetOperationDate(ByVal PatientNo As String, Optional ByVal docode As String = "", Optional ByVal OPIP As String = "", Optional ByVal IPNo As String = "") As DataTable
        Dim ds As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Try
            conn.ConnectionString = appset.GetConnectionString
            conn.Open()

            cmd.Connection = conn
            sClinicalUser = appset.GetClinicalUser
            ' Inner joins to doctor and multiHospital drop any note whose doctor or hospital code
            ' has no match. nvl returns 'NN' for notes with no ONC_ENTRYFROM.
            sSql = "Select pt_no,ot_date,OTSTARTTIME,OTNOTE_CODE,Doc_Name,nvl(ONC_ENTRYFROM,'NN') ONC_ENTRYFROM,MHC_DESC,ONC_MHCODE from " & sClinicalUser & "operationnotes,doctor,multiHospital where operationnotes.do_code=doctor.do_code and PT_NO=? "
            ' OLE DB binds "?" placeholders by position, not by name, so AddWithValue calls must
            ' stay in the same order as the placeholders appear in sSql. A Nothing patient number
            ' is sent as an empty string.
            cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
            ' This join clause adds no placeholder, so appending it after PT_NO keeps the
            ' parameter order intact.
            sSql = sSql & " And operationnotes.ONC_MHCODE=multiHospital.MH_CODE  "

            ' Each optional filter is added only for a non-empty value. VB compares Nothing equal
            ' to "", so passing Nothing also skips the filter.
            If docode <> "" Then
                sSql = sSql & " And operationnotes.do_code=? "
                cmd.Parameters.AddWithValue("DO_CODE", docode)
            End If
            If OPIP <> "" Then
                sSql = sSql & " And opip=? "
                cmd.Parameters.AddWithValue("OPIP", OPIP)
            End If
            If IPNo <> "" Then
                sSql = sSql & " And IP_No=? "
                cmd.Parameters.AddWithValue("IP_NO", IPNo)
            End If
            ' Newest operation start time comes first.
            sSql = sSql & " order by OTSTARTTIME desc"
            cmd.CommandText = sSql
            ' Load reads every row, and Using closes the reader before Finally disposes the
            ' connection.
            Using dtr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dtr)
            End Using
            Return ds
        Catch ex As Exception
            ' The exception is swallowed here and the caller sees only Nothing. The log line needs
            ' a current HttpContext to read the request URL.
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and the error return.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get all the Details for Operation Notes form Details
    ''' </summary>
    ''' <param name="DoCode">combination of Doctor code And nursing code</param>
    Public Function GetOperationNotes(ByVal PatientNo As String, ByVal Ot_code As Long, Optional ByVal DoCode As String = "", Optional ByVal datafrom As String = "", Optional ByVal OPIP As String = "", Optional ByVal TblFrom As String = "", Optional ByVal IpNo As String = "", Optional ByVal optdate As Date = Nothing) As DataTable
        Dim ds As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Try
            conn.ConnectionString = appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appset.GetClinicalUser
            ' With no note code and no datafrom, the function first resolves the patient's highest
            ' OTNOTE_CODE, optionally for one doctor, and treats it as the latest note. Example:
            ' notes 12 and 15 give Ot_code = 15, so only note 15 is returned. With no notes, nvl
            ' yields 0, the later code filter is skipped, and every note for the patient and
            ' hospital comes back.
            If Ot_code = 0 And datafrom = "" Then
                sSql = "select nvl(max(OTNOTE_CODE),0) MaxSlNo from " & sClinicalUser & "OPERATIONNOTES WHERE PT_NO=? "
                cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
                If DoCode <> "" Then
                    sSql = sSql & "and OPERATIONNOTES.DO_CODE=? "
                    cmd.Parameters.AddWithValue("DO_CODE", DoCode)
                End If
                cmd.CommandText = sSql
                ' ExecuteScalar returns the single MaxSlNo value, converted to Long.
                Ot_code = CLng(cmd.ExecuteScalar)
                ' The command is reused for the main query. Without clearing, the old PT_NO and
                ' DO_CODE values would stay bound ahead of the new ones and shift every positional
                ' parameter.
                cmd.Parameters.Clear()
            End If

            sSql = " SELECT  "
            sSql = sSql & "OPERATIONNOTES.OTNOTE_CODE,OPERATIONNOTES.OT_DATE, OPERATIONNOTES.OTSTARTTIME, OPERATIONNOTES.OTENDTIME, OPERATIONNOTES.ESTBLOODLOSS, OPERATIONNOTES.BLOODTRUNITS,"
            sSql = sSql & "OPERATIONNOTES.BG_ALIAS, OPERATIONNOTES.SENTOBIOPSYYESNO,OPERATIONNOTES.STARTTOUNIQUET, OPERATIONNOTES.ENDTOURNIQUET,OPERATIONNOTES.DESC_PROC,"
            sSql = sSql & "OPERATIONNOTES.OPER_FINDINGS,OPERATIONNOTES.DRAIN_NO, OPERATIONNOTES.SUTUREDTOSKINYESNO, OPERATIONNOTES.SPONGECHECKYESNO, OPERATIONNOTES.FROZENSECTIONYESNO,"
            sSql = sSql & "OPERATIONNOTES.CULTUREYESNO, OPERATIONNOTES.OTHERADV, OPERATIONNOTES.REMARKS, OPERATIONNOTES.FATPADDN,OPERATIONNOTES.KLEBISHDN, OPERATIONNOTES.PATELLARDN,"
            sSql = sSql & "OPERATIONNOTES.LATERALRELDN,OPERATIONNOTES.GUTTERSDN, OPERATIONNOTES.ACLDN, OPERATIONNOTES.LATERALMENIDN,OPERATIONNOTES.LOOSEDN,"
            sSql = sSql & "OPERATIONNOTES.TOURNIQUETDURN, OPERATIONNOTES.ADMBED, OPERATIONNOTES.POSTOPER, OPERATIONNOTES.APPROACHINCISION, OPERATIONNOTES.OPRPROCEDURE, "
            sSql = sSql & "OPERATIONNOTES.PREOPER, OPERATIONNOTES.TOURNIQUET, OPERATIONNOTES.COURSESURG, "
            ' TblFrom "Y" reads the unprefixed OTTABLES and returns its description as OTC_DESC.
            ' Otherwise the prefixed OTTABLE is used and the column is OT_DESC, so callers must
            ' expect either name. This branch and the ones in the FROM and WHERE clauses must stay
            ' in step.
            If TblFrom = "Y" Then
                sSql = sSql & "OTTABLES.OTC_DESC, "
            Else
                sSql = sSql & "OTTABLE.OT_DESC, "
            End If
            sSql = sSql & "INTRAOPERATIVE.INTRA_DESC, POSITION.POS_DESC, "
            sSql = sSql & "DRESSMAST.DRES_DESC, DRAINTYPEMAST.DRAINTYPE_DESC, SPECIMENMAST.SPECI_DESC,POSTOPRECOVER.RECOVER_DESC,OPERATIONNOTES.INTRA_CODE,OPERATIONNOTES.POS_CODE,"
            sSql = sSql & "OPERATIONNOTES.DRES_CODE,OPERATIONNOTES.DRAINTYPE_CODE,OPERATIONNOTES.RECOVER_CODE,OPERATIONNOTES.RT_CODE,OPERATIONNOTES.SPECI_CODE,OPERATIONNOTES.PREP_BY,"
            sSql = sSql & "OPERATIONNOTES.FATPAD,OPERATIONNOTES.KLEBISH,OPERATIONNOTES.PATELLAR,OPERATIONNOTES.LATERALREL,OPERATIONNOTES.GUTTERS,OPERATIONNOTES.ACL,OPERATIONNOTES.LATERALMENI,OPERATIONNOTES.LOOSE,rtc_desc,Doc_Name,OPERATIONNOTES.ot_code,OPERATIONNOTES.DO_CODE, "
            sSql = sSql & "OPERATIONNOTES.ONN_SpongeCount,OPERATIONNOTES.ONC_SpongeWhome ,OPERATIONNOTES.ONC_POSTOPINSTRUCTIONS "
            sSql = sSql & "FROM "
            sSql = sSql & sClinicalUser & "OPERATIONNOTES, "
            If TblFrom = "Y" Then
                sSql = sSql & "OTTABLES, "
            Else
                sSql = sSql & sClinicalUser & "OTTABLE, "
            End If
            sSql = sSql & "" & sClinicalUser & "INTRAOPERATIVE, "
            sSql = sSql & "" & sClinicalUser & "POSITION, "
            sSql = sSql & "" & sClinicalUser & "DRESSMAST, "
            sSql = sSql & "" & sClinicalUser & "DRAINTYPEMAST, "
            sSql = sSql & "" & sClinicalUser & "SPECIMENMAST, "
            ' roomtype and Doctor are referenced without the schema prefix.
            sSql = sSql & "" & sClinicalUser & "POSTOPRECOVER,roomtype,Doctor "
            sSql = sSql & "WHERE "
            If TblFrom = "Y" Then
                sSql = sSql & "OPERATIONNOTES.OT_CODE = OTTABLES.OT_CODE(+) AND "
            Else
                sSql = sSql & "OPERATIONNOTES.OT_CODE = OTTABLE.OT_CODE(+) AND "
            End If
            ' Oracle (+) marks make these outer joins: a note is kept even when a lookup code has
            ' no match, and the matching description columns come back null.
            sSql = sSql & "OPERATIONNOTES.INTRA_CODE = INTRAOPERATIVE.INTRA_CODE(+) AND "
            sSql = sSql & "OPERATIONNOTES.POS_CODE = POSITION.POS_CODE(+) AND "
            sSql = sSql & "OPERATIONNOTES.DRES_CODE = DRESSMAST.DRES_CODE(+) AND "
            sSql = sSql & "OPERATIONNOTES.DRAINTYPE_CODE = DRAINTYPEMAST.DRAINTYPE_CODE(+) AND "
            sSql = sSql & "OPERATIONNOTES.SPECI_CODE = SPECIMENMAST.SPECI_CODE(+) AND "
            sSql = sSql & "OPERATIONNOTES.RECOVER_CODE = POSTOPRECOVER.RECOVER_CODE(+) And "
            sSql = sSql & "OPERATIONNOTES.RT_CODE = roomtype.RT_CODE(+) And "
            ' Doctor is joined through PREP_BY, so Doc_Name is the preparer's name, not the name
            ' for DO_CODE.
            sSql = sSql & "OPERATIONNOTES.PREP_BY = doctor.do_code(+) And "
            sSql = sSql & "OPERATIONNOTES.PT_NO=? And "
            cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
            sSql = sSql & "OPERATIONNOTES.ONC_MHCODE = ? "
            ' The hospital code comes from the session value "HoCode", and a missing value becomes
            ' an empty string. This needs a live HttpContext with session state.
            cmd.Parameters.AddWithValue("ONC_MHCODE", CStr(HttpContext.Current.Session("HoCode") & ""))

            If Ot_code > 0 Then
                ' The code is written into the SQL as a number, not a placeholder, so the
                ' positions of the later parameters do not change.
                sSql = sSql & "and OPERATIONNOTES.OTNOTE_CODE=" & Ot_code & " "
            End If
            If DoCode <> "" Then
                sSql = sSql & "and OPERATIONNOTES.DO_CODE=? "
                cmd.Parameters.AddWithValue("DO_CODE", DoCode)
            End If
            If OPIP <> "" Then
                sSql = sSql & " And OPERATIONNOTES.opip=? "
                cmd.Parameters.AddWithValue("OPIP", OPIP)
            End If
            If IpNo <> "" Then
                sSql = sSql & " And OPERATIONNOTES.IP_NO=? "
                cmd.Parameters.AddWithValue("IP_NO", IpNo)
            End If

            cmd.CommandText = sSql
            Using dtr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dtr)
            End Using
            Return ds
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get the Operation Notes Subdata
    ''' </summary>
    ''' <param name="OpNoteType">Sub data type</param>
    ''' <param name="Ot_code">The current OtCode</param>
    Public Function GetOperationNotesSubdatas(ByVal OpNoteType As String, ByVal Ot_code As Long, Optional ByVal TblFrom As String = "") As DataTable
        Dim ds As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Try
            conn.ConnectionString = appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appset.GetClinicalUser
            ' The type code picks the source table. SU, AS, AN, CI, SC and AT all alias their
            ' columns to DO_CODE and DOC_NAME so callers can bind them the same way, while IM, WC
            ' and PR return their own columns. Any other code leaves sSql empty, ExecuteReader
            ' then throws, and the function returns Nothing.
            If OpNoteType = "SU" Then
                ' SU and AS read the same table and differ only by SURGASST: 2 here, 3 for AS.
                sSql = "select asst_code DO_CODE,asst_name DOC_NAME from  " & sClinicalUser & "opera_asst where OTNOTE_CODE='" & Ot_code & "' and SURGASST=2 "
            ElseIf OpNoteType = "AS" Then
                sSql = "select asst_code DO_CODE,asst_name DOC_NAME from  " & sClinicalUser & "opera_asst where OTNOTE_CODE='" & Ot_code & "' and SURGASST=3 "
            ElseIf OpNoteType = "AN" Then
                ' The note code is compared as a quoted literal, for example OTNOTE_CODE='15'.
                sSql = "select aneasth_code DO_CODE,aneasth_name DOC_NAME from  " & sClinicalUser & "opera_anesthesia where OTNOTE_CODE='" & Ot_code & "'"
            ElseIf OpNoteType = "CI" Then
                sSql = "select CIRCULATINGCODE DO_CODE,CIRCULATINGENAME DOC_NAME from  " & sClinicalUser & "OPERA_CIRCULATINGNURSE where OTNOTE_CODE='" & Ot_code & "' "
            ElseIf OpNoteType = "SC" Then
                sSql = "select SCRUBNURSECODE DO_CODE ,SCRUBNURSENAME DOC_NAME from  " & sClinicalUser & "OPERA_SCRUBNURSE where OTNOTE_CODE='" & Ot_code & "' "

            ElseIf OpNoteType = "AT" Then
                ' As in GetOperationNotes, TblFrom "Y" switches to the unprefixed ANESTYPE table
                ' keyed by AN_CODE. Otherwise the prefixed ANASTHESIA table keyed by AS_CODE is
                ' used.
                If TblFrom = "Y" Then
                    sSql = "select OPERA_ANAESTHESIATYPE.AN_CODE DO_CODE,ANESTYPE.ANC_DESC DOC_NAME from  " & sClinicalUser & "OPERA_ANAESTHESIATYPE,ANESTYPE where "
                    sSql = sSql & "OPERA_ANAESTHESIATYPE.AN_CODE = ANESTYPE.AN_CODE And OTNOTE_CODE = '" & Ot_code & "' "
                Else
                    sSql = "select OPERA_ANAESTHESIATYPE.AS_CODE DO_CODE,ANASTHESIA.AS_DESC DOC_NAME from  " & sClinicalUser & "OPERA_ANAESTHESIATYPE," & sClinicalUser & "ANASTHESIA where "
                    sSql = sSql & "OPERA_ANAESTHESIATYPE.AS_CODE = ANASTHESIA.AS_CODE And OTNOTE_CODE = '" & Ot_code & "' "
                End If
            ElseIf OpNoteType = "IM" Then
                ' Implants come with their count and sizes. The inner join drops any implant code
                ' missing from IMPLANTMAST.
                sSql = "select OPERA_IMPLANTS.IMPLANT_CODE, OPERA_IMPLANTS.TOTALNO,OPERA_IMPLANTS.SIZES,IMPLANTMAST.IMPLANT_DESC from "
                sSql = sSql & "" & sClinicalUser & "OPERA_IMPLANTS," & sClinicalUser & "IMPLANTMAST where OPERA_IMPLANTS.IMPLANT_CODE = IMPLANTMAST.IMPLANT_CODE And OTNOTE_CODE='" & Ot_code & "' "
            ElseIf OpNoteType = "WC" Then
                ' Each row pairs a wound-closure method with a suture material, and both codes
                ' must exist in their master tables.
                sSql = "select OPERA_WOUNDCLOSURE.WO_CODE ,OPERA_WOUNDCLOSURE.SM_CODE,WOUNDCLOSURE.WO_DESC,SUTURMAT.SM_DESC "
                sSql = sSql & "from  " & sClinicalUser & "OPERA_WOUNDCLOSURE," & sClinicalUser & "WOUNDCLOSURE," & sClinicalUser & "SUTURMAT where "
                sSql = sSql & "OPERA_WOUNDCLOSURE.WO_CODE = WOUNDCLOSURE.WO_CODE And OPERA_WOUNDCLOSURE.SM_CODE = SUTURMAT.SM_CODE And OTNOTE_CODE = '" & Ot_code & "' "
            ElseIf OpNoteType = "PR" Then
                ' Lists the surgeries linked to this note through the SR_SLNO values in
                ' OPERA_PROCEDURE, with patient, booking doctor and theatre times as text.
                sSql = " SELECT SURMAST.SRC_DESC AS SURGDESC,PATSURGERY.SR_CODE,"
                sSql = sSql & "       PATSURGERY.TB_SLNO,PATSURGERY.SR_SLNO,PATIENT.PTC_PTNAME , PATSURGERY.PT_NO,"
                sSql = sSql & "       SALUTATION.SAC_ALIAS || ' ' || DOCTOR.DOC_NAME AS DONAME, "
                sSql = sSql & "       TO_CHAR (THEATBOOK.BKD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS SCHEDULEDATE, "
                sSql = sSql & "       TO_CHAR (PATSURGERY.SRD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS SURGERYDATE, "
                sSql = sSql & "       TO_CHAR (THEATBOOK.TBD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS STARTTIME, "
                sSql = sSql & "       TO_CHAR (THEATBOOK.TBD_ENDDATE, 'dd/MM/yyyy hh:mi:ss AM') AS ENDTIME, "
                ' Duration in hours: the dates are formatted and parsed back to the second,
                ' subtracting two Oracle dates gives days, and multiplying by 24 gives hours.
                ' Example: 10:00 to 11:30 is 0.0625 day, times 24, which is 1.5.
                sSql = sSql & " ROUND( 24 * (TO_DATE (TO_CHAR (THEATBOOK.TBD_ENDDATE, 'dd/MM/yyyy hh:mi:ss AM'), "
                sSql = sSql & "                   'dd/MM/yyyy hh:mi:ss AM') "
                sSql = sSql & "          - TO_DATE (TO_CHAR (THEATBOOK.TBD_DATE, 'dd/MM/yyyy hh:mi:ss AM'), "
                sSql = sSql & "                     'dd/MM/yyyy hh:mi:ss AM')),2) "
                sSql = sSql & "          DURATION "
                sSql = sSql & "  FROM PATSURGERY, "
                sSql = sSql & "       THEATBOOK, "
                sSql = sSql & "       DOCTOR, "
                sSql = sSql & "       SALUTATION, "
                sSql = sSql & "       SURMAST, "
                sSql = sSql & "       PATIENT "
                ' A surgery without a theatre booking is still listed, with empty booking times
                ' and doctor.
                sSql = sSql & " WHERE     PATSURGERY.TB_SLNO = THEATBOOK.TB_SLNO(+) "
                sSql = sSql & "       AND PATSURGERY.SR_CODE = SURMAST.SR_CODE   "
                sSql = sSql & " AND PATSURGERY.SR_SLNO IN (SELECT SR_SLNO FROM " & sClinicalUser & " OPERA_PROCEDURE "
                sSql = sSql & "       WHERE " & sClinicalUser & " OPERA_PROCEDURE.OTNOTE_CODE = '" & Ot_code & "') "
                sSql = sSql & "       AND PATSURGERY.PT_NO=PATIENT.PT_NO   "
                ' The booking must match on both slot number and patient to fill the THEATBOOK
                ' columns.
                sSql = sSql & "       AND PATSURGERY.PT_NO=THEATBOOK.PT_NO(+)  " 'left outer join
                ' The doctor name comes from the theatre booking, prefixed by the salutation alias
                ' joined with a space.
                sSql = sSql & "       AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE(+) "
                sSql = sSql & "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            End If
            cmd.CommandText = sSql
            Using dtr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dtr)
            End Using
            Return ds
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get the Operation Notes Subdata related to Surgeon details
    ''' </summary>
    ''' <param name="Ot_code">OtCode Number</param>
    Public Function GetOperationNotesSurgeon(ByVal Ot_code As Long) As DataTable
        Dim ds As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Try
            conn.ConnectionString = appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appset.GetClinicalUser

            ' Returns every OPERA_ASST row for the note, whatever its SURGASST value, so callers
            ' tell surgeons from assistants by that column. The assistant's name and qualification
            ' come from Doctor a through an inner join, which drops unmatched assistants. The
            ' preparer columns from Doctor b are outer-joined and repeat on every row.
            sSql = "Select SURGASST,a.doc_name,a.Doc_qual,b.doc_name PrepDocname,b.Doc_qual PrepDocQual,ASST_NAME from " & sClinicalUser & "OPERA_ASST,Doctor a," & sClinicalUser & ""
            sSql = sSql & "operationnotes,doctor b where OPERA_ASST.OTNOTE_CODE=" & Ot_code & " and OPERA_ASST.ASST_code=a.do_code"
            sSql = sSql & " and OPERA_ASST.OTNOTE_CODE= operationnotes.OTNOTE_CODE  and operationnotes.prep_by=b.do_code(+)"

            cmd.CommandText = sSql
            Using dtr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dtr)
            End Using
            Return ds
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get the Anesthesiologists Detail of Operation Notes
    ''' </summary>
    ''' <param name="Ot_code">The OtCode number</param>
    Public Function GetAnesthesiologists(ByVal Ot_code As Long) As DataTable
        Dim ds As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Try

            conn.ConnectionString = appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appset.GetClinicalUser
            ' Returns only the anesthetist names for the note, or an empty table when none are
            ' recorded. The code is written into the SQL as a number.
            sSql = "Select ANEASTH_NAME from " & sClinicalUser & "OPERA_ANESTHESIA where OTNOTE_CODE=" & Ot_code & ""
            cmd.CommandText = sSql
            Using dtr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dtr)
            End Using
            Return ds
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
