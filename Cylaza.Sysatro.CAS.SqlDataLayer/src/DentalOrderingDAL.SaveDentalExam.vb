' Writes dental exam entries to the periodonticsconsult table for one visit, inside a single OLE
' DB transaction. It first reads the existing op consultation and visit through OpConsultDAL and
' VisitDAL, before any connection is opened, and stops if the visit cannot be found. It then opens
' a connection, starts a transaction, and either reuses the existing consultation or saves a new
' one on that same connection and transaction, so its OpnKey can go into the exam rows. It locks
' the table and reads the next serial number. It then builds an INSERT for entries whose GISlno is
' zero and an UPDATE keyed by GISlno for the others, runs the assembled statement and commits. Any
' exception is logged through AppSettings.SaveTextToFile, the transaction is rolled back if one
' was started, and False is returned; the command and connection are disposed on every path.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext

Partial Public Class DentalOrderingDAL

    ''' <summary>
    ''' Returns True only when the statement runs and the commit succeeds, and False on any
    ''' exception; it does not rethrow. _OpConsultDto supplies VisitSlNo, PatientNo and DoctorCode
    ''' to find the visit and consultation. Later the parameter variable is replaced with either the
    ''' existing consultation or the saved one, so every OpnKey written comes from the database and
    ''' not from the caller. If _ExmDtoList is empty the loop builds nothing, and sSql still holds
    ''' the serial-number SELECT text when the command is executed.
    ''' </summary>
    Public Function SaveDentalExam(ByVal _ExmDtoList As List(Of DentalExamDto), ByVal _OpConsultDto As OpConsultDto) As Boolean
        Dim cmd As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim _SettingsDAL As New SettingsDAL
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim _OpconsultDAL As New OpConsultDAL
        ' Receives the consultation already stored for this visit, patient and doctor, if there is
        ' one; its OpnKey decides whether a new consultation must be saved.
        Dim _OpConsultDTO1 As New OpConsultDto
        Dim _VisitDAL As New VisitDAL
        ' Filled by GetVisit and used only as an existence check through VisitSlNo.
        Dim _VisitDto As New VisitDto
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached
        ' before the failure.
        Dim myTrans As OleDbTransaction = Nothing
        ' Stays False unless the commit line runs, which makes False the result for every failure
        ' path.
        Dim lnew As Boolean
        ' Converts any value with CStr and doubles each single quote, so the value can sit inside
        ' a quoted SQL literal without ending it early; for example, a value with one apostrophe
        ' in it comes out with two apostrophes in its place, and the database reads that pair back
        ' as one apostrophe.
        Dim SqlText As Func(Of Object, String) = Function(value) Replace(CStr(value), "'", "''")
        Try
            Dim sSql As String
            ' Long holding the GI_SLNO assigned to new rows; it is set once from the table maximum
            ' before the loop.
            Dim iSNo As Long

            ' Both lookups run before the connection and transaction below exist, so they see only
            ' committed data and are not rolled back with this save.
            _OpConsultDTO1 = _OpconsultDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            ' The empty last argument is passed through as it stands; only the visit key fields
            ' are needed for the existence check below.
            _VisitDto = _VisitDAL.GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")
            ' An empty VisitSlNo is taken to mean the visit was not found. The thrown exception
            ' reaches the Catch block while myTrans is still Nothing, so nothing is rolled back
            ' and the method returns False.
            If _VisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If

            ' The connection string comes from AppSettings on each call. The connection is local
            ' to this method and is disposed in Finally.
            MyConnection.ConnectionString = _AppSettings.GetConnectionString()
            MyConnection.Open()
            cmd.Connection = MyConnection
            ' Every later command on cmd, and the consultation save that receives MyConnection and
            ' myTrans, belongs to this one transaction. A failure anywhere after this point
            ' therefore undoes the new consultation as well as the exam rows.
            myTrans = MyConnection.BeginTransaction()
            cmd.Transaction = myTrans

            ' sClinicalUser is not declared in this method and is reassigned here on every call,
            ' before any SQL uses it. It is joined directly in front of the table name, so the
            ' value must already include any separator the database needs between the prefix and
            ' the table name.
            sClinicalUser = _AppSettings.GetClinicalUser()
            ' An OpnKey of 0 means no consultation exists yet for this visit. It is saved on the
            ' same connection and transaction, and the returned object replaces _OpConsultDto so
            ' that its new key is used below. Otherwise the stored consultation is reused
            ' unchanged.
            If _OpConsultDTO1.OpnKey = 0 Then
                _OpConsultDto = _OpconsultDAL.Save(_OpConsultDto, MyConnection, myTrans, "")
            Else
                _OpConsultDto = _OpConsultDTO1
            End If

            ' Also covers a Save that returned without assigning a key. Throwing here sends
            ' control to Catch, which rolls back the open transaction.
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' Takes an exclusive table lock that lasts until the Commit or Rollback below. Another
            ' session running this method waits here, so it cannot read the same maximum serial
            ' and insert a duplicate GI_SLNO in between.
            sSql = " LOCK TABLE " & sClinicalUser & "periodonticsconsult IN EXCLUSIVE MODE"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            ' nvl turns the maximum of an empty table (NULL) into 0, so the first row gets serial
            ' 1; if the current maximum is 41, the next serial is 42.
            sSql = " SELECT nvl(max(GI_SLNO),0)+1 SLNO"
            sSql = sSql & " FROM  " & sClinicalUser & " periodonticsconsult   "
            cmd.CommandText = sSql
            ' ExecuteScalar returns an Object, which is converted implicitly to Long on
            ' assignment.
            iSNo = cmd.ExecuteScalar()
            For Each _ExmDto As DentalExamDto In _ExmDtoList

                ' A GISlno of 0 marks an entry that has never been stored, which produces an
                ' INSERT using iSNo. Any other value is treated as the serial of an existing row
                ' to update.
                If _ExmDto.GISlno = 0 Then
                    ' The column list and the values list below must stay in the same order, one
                    ' for one. There are 9 key and audit columns, then 20 groups of 8 numbered
                    ' measurement columns, then 4 trailing columns, which makes 173 in all. Adding
                    ' a column means adding its value at the same position.
                    sSql = " insert into  " & sClinicalUser & "periodonticsconsult ("
                    sSql = sSql & " GI_SLNO,OPN_KEY,PT_NO,VSC_SLNO,DO_CODE,VSD_DATE,US_CODE,ENT_DATE,EDIT_DATE,"
                    ' Each group pairs a prefix (UBUC, UPAL, UBUCPAL, LLING, LBUC, LLINGBUC) with
                    ' a suffix (RPOC, LPOC, RREC, LREC, RMOB, LMOB) and is numbered 1 to 8. The
                    ' values lines below follow exactly the same group order.
                    sSql = sSql & " UBUC_RPOC1,UBUC_RPOC2,UBUC_RPOC3,UBUC_RPOC4,UBUC_RPOC5,UBUC_RPOC6,UBUC_RPOC7,UBUC_RPOC8,"
                    sSql = sSql & " UBUC_LPOC1,UBUC_LPOC2,UBUC_LPOC3,UBUC_LPOC4,UBUC_LPOC5,UBUC_LPOC6,UBUC_LPOC7,UBUC_LPOC8,"
                    sSql = sSql & " UBUC_RREC1,UBUC_RREC2,UBUC_RREC3,UBUC_RREC4,UBUC_RREC5,UBUC_RREC6,UBUC_RREC7,UBUC_RREC8,"
                    sSql = sSql & " UBUC_LREC1,UBUC_LREC2,UBUC_LREC3,UBUC_LREC4,UBUC_LREC5,UBUC_LREC6,UBUC_LREC7,UBUC_LREC8,"
                    sSql = sSql & " UPAL_RPOC1,UPAL_RPOC2,UPAL_RPOC3,UPAL_RPOC4,UPAL_RPOC5,UPAL_RPOC6,UPAL_RPOC7,UPAL_RPOC8,"
                    sSql = sSql & " UPAL_LPOC1,UPAL_LPOC2,UPAL_LPOC3,UPAL_LPOC4,UPAL_LPOC5,UPAL_LPOC6,UPAL_LPOC7,UPAL_LPOC8,"
                    sSql = sSql & " UPAL_RREC1,UPAL_RREC2,UPAL_RREC3,UPAL_RREC4,UPAL_RREC5,UPAL_RREC6,UPAL_RREC7,UPAL_RREC8,"
                    sSql = sSql & " UPAL_LREC1,UPAL_LREC2,UPAL_LREC3,UPAL_LREC4,UPAL_LREC5,UPAL_LREC6,UPAL_LREC7,UPAL_LREC8,"
                    sSql = sSql & " UBUCPAL_RMOB1,UBUCPAL_RMOB2,UBUCPAL_RMOB3,UBUCPAL_RMOB4,UBUCPAL_RMOB5,UBUCPAL_RMOB6,UBUCPAL_RMOB7,UBUCPAL_RMOB8,"
                    sSql = sSql & " UBUCPAL_LMOB1,UBUCPAL_LMOB2,UBUCPAL_LMOB3,UBUCPAL_LMOB4,UBUCPAL_LMOB5,UBUCPAL_LMOB6,UBUCPAL_LMOB7,UBUCPAL_LMOB8,"
                    sSql = sSql & " LLING_RPOC1,LLING_RPOC2,LLING_RPOC3,LLING_RPOC4,LLING_RPOC5,LLING_RPOC6,LLING_RPOC7,LLING_RPOC8,"
                    sSql = sSql & " LLING_LPOC1,LLING_LPOC2,LLING_LPOC3,LLING_LPOC4,LLING_LPOC5,LLING_LPOC6,LLING_LPOC7,LLING_LPOC8,"
                    sSql = sSql & " LLING_RREC1,LLING_RREC2,LLING_RREC3,LLING_RREC4,LLING_RREC5,LLING_RREC6,LLING_RREC7,LLING_RREC8,"
                    sSql = sSql & " LLING_LREC1,LLING_LREC2,LLING_LREC3,LLING_LREC4,LLING_LREC5,LLING_LREC6,LLING_LREC7,LLING_LREC8,"
                    sSql = sSql & " LBUC_RPOC1,LBUC_RPOC2,LBUC_RPOC3,LBUC_RPOC4,LBUC_RPOC5,LBUC_RPOC6,LBUC_RPOC7,LBUC_RPOC8,"
                    sSql = sSql & " LBUC_LPOC1,LBUC_LPOC2,LBUC_LPOC3,LBUC_LPOC4,LBUC_LPOC5,LBUC_LPOC6,LBUC_LPOC7,LBUC_LPOC8,"
                    sSql = sSql & " LBUC_RREC1,LBUC_RREC2,LBUC_RREC3,LBUC_RREC4,LBUC_RREC5,LBUC_RREC6,LBUC_RREC7,LBUC_RREC8,"
                    sSql = sSql & " LBUC_LREC1,LBUC_LREC2,LBUC_LREC3,LBUC_LREC4,LBUC_LREC5,LBUC_LREC6,LBUC_LREC7,LBUC_LREC8,"
                    sSql = sSql & " LLINGBUC_RMOB1,LLINGBUC_RMOB2,LLINGBUC_RMOB3,LLINGBUC_RMOB4,LLINGBUC_RMOB5,LLINGBUC_RMOB6,LLINGBUC_RMOB7,LLINGBUC_RMOB8,"
                    sSql = sSql & " LLINGBUC_LMOB1,LLINGBUC_LMOB2,LLINGBUC_LMOB3,LLINGBUC_LMOB4,LLINGBUC_LMOB5,LLINGBUC_LMOB6,LLINGBUC_LMOB7,LLINGBUC_LMOB8,"
                    ' POC_MHCODE is first in this trailing group, matching the session value that
                    ' starts the last values line.
                    sSql = sSql & " POC_MHCODE,PCC_TREATMENTPLAN,PCC_PREVTREATMENTPLAN,PCC_COORDINATEID)"
                    sSql = sSql & "values( "
                    ' iSNo is written unquoted as a number, while OpnKey is written inside quotes
                    ' and left to the database to convert. ENT_DATE and EDIT_DATE both take
                    ' SYSDATE, the database server's clock, and not the web server's clock.
                    sSql = sSql & " " & iSNo & ",'" & _OpConsultDto.OpnKey & "','" & SqlText(_OpConsultDto.PatientNo) & "','" & SqlText(_OpConsultDto.VisitSlNo) & "','" & SqlText(_OpConsultDto.DoctorCode) & "', TO_DATE('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & SqlText(_OpConsultDto.UserCode) & "',SYSDATE,SYSDATE,"
                    ' Each of these 20 lines supplies the 8 values of one column group, in the
                    ' same order as the column list. Every value passes through SqlText and is
                    ' quoted, so all of them reach the database as text literals.
                    sSql = sSql & " '" & SqlText(_ExmDto.UBUC_RPOC1) & "','" & SqlText(_ExmDto.UBUC_RPOC2) & "','" & SqlText(_ExmDto.UBUC_RPOC3) & "','" & SqlText(_ExmDto.UBUC_RPOC4) & "','" & SqlText(_ExmDto.UBUC_RPOC5) & "','" & SqlText(_ExmDto.UBUC_RPOC6) & "','" & SqlText(_ExmDto.UBUC_RPOC7) & "','" & SqlText(_ExmDto.UBUC_RPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UBUC_LPOC1) & "','" & SqlText(_ExmDto.UBUC_LPOC2) & "','" & SqlText(_ExmDto.UBUC_LPOC3) & "','" & SqlText(_ExmDto.UBUC_LPOC4) & "','" & SqlText(_ExmDto.UBUC_LPOC5) & "','" & SqlText(_ExmDto.UBUC_LPOC6) & "','" & SqlText(_ExmDto.UBUC_LPOC7) & "','" & SqlText(_ExmDto.UBUC_LPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UBUC_RREC1) & "','" & SqlText(_ExmDto.UBUC_RREC2) & "','" & SqlText(_ExmDto.UBUC_RREC3) & "','" & SqlText(_ExmDto.UBUC_RREC4) & "','" & SqlText(_ExmDto.UBUC_RREC5) & "','" & SqlText(_ExmDto.UBUC_RREC6) & "','" & SqlText(_ExmDto.UBUC_RREC7) & "','" & SqlText(_ExmDto.UBUC_RREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UBUC_LREC1) & "','" & SqlText(_ExmDto.UBUC_LREC2) & "','" & SqlText(_ExmDto.UBUC_LREC3) & "','" & SqlText(_ExmDto.UBUC_LREC4) & "','" & SqlText(_ExmDto.UBUC_LREC5) & "','" & SqlText(_ExmDto.UBUC_LREC6) & "','" & SqlText(_ExmDto.UBUC_LREC7) & "','" & SqlText(_ExmDto.UBUC_LREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UPAL_RPOC1) & "','" & SqlText(_ExmDto.UPAL_RPOC2) & "','" & SqlText(_ExmDto.UPAL_RPOC3) & "','" & SqlText(_ExmDto.UPAL_RPOC4) & "','" & SqlText(_ExmDto.UPAL_RPOC5) & "','" & SqlText(_ExmDto.UPAL_RPOC6) & "','" & SqlText(_ExmDto.UPAL_RPOC7) & "','" & SqlText(_ExmDto.UPAL_RPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UPAL_LPOC1) & "','" & SqlText(_ExmDto.UPAL_LPOC2) & "','" & SqlText(_ExmDto.UPAL_LPOC3) & "','" & SqlText(_ExmDto.UPAL_LPOC4) & "','" & SqlText(_ExmDto.UPAL_LPOC5) & "','" & SqlText(_ExmDto.UPAL_LPOC6) & "','" & SqlText(_ExmDto.UPAL_LPOC7) & "','" & SqlText(_ExmDto.UPAL_LPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UPAL_RREC1) & "','" & SqlText(_ExmDto.UPAL_RREC2) & "','" & SqlText(_ExmDto.UPAL_RREC3) & "','" & SqlText(_ExmDto.UPAL_RREC4) & "','" & SqlText(_ExmDto.UPAL_RREC5) & "','" & SqlText(_ExmDto.UPAL_RREC6) & "','" & SqlText(_ExmDto.UPAL_RREC7) & "','" & SqlText(_ExmDto.UPAL_RREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UPAL_LREC1) & "','" & SqlText(_ExmDto.UPAL_LREC2) & "','" & SqlText(_ExmDto.UPAL_LREC3) & "','" & SqlText(_ExmDto.UPAL_LREC4) & "','" & SqlText(_ExmDto.UPAL_LREC5) & "','" & SqlText(_ExmDto.UPAL_LREC6) & "','" & SqlText(_ExmDto.UPAL_LREC7) & "','" & SqlText(_ExmDto.UPAL_LREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UBUCPAL_RMOB1) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB2) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB3) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB4) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB5) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB6) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB7) & "','" & SqlText(_ExmDto.UBUCPAL_RMOB8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.UBUCPAL_LMOB1) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB2) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB3) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB4) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB5) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB6) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB7) & "','" & SqlText(_ExmDto.UBUCPAL_LMOB8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LLING_RPOC1) & "','" & SqlText(_ExmDto.LLING_RPOC2) & "','" & SqlText(_ExmDto.LLING_RPOC3) & "','" & SqlText(_ExmDto.LLING_RPOC4) & "','" & SqlText(_ExmDto.LLING_RPOC5) & "','" & SqlText(_ExmDto.LLING_RPOC6) & "','" & SqlText(_ExmDto.LLING_RPOC7) & "','" & SqlText(_ExmDto.LLING_RPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LLING_LPOC1) & "','" & SqlText(_ExmDto.LLING_LPOC2) & "','" & SqlText(_ExmDto.LLING_LPOC3) & "','" & SqlText(_ExmDto.LLING_LPOC4) & "','" & SqlText(_ExmDto.LLING_LPOC5) & "','" & SqlText(_ExmDto.LLING_LPOC6) & "','" & SqlText(_ExmDto.LLING_LPOC7) & "','" & SqlText(_ExmDto.LLING_LPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LLING_RREC1) & "','" & SqlText(_ExmDto.LLING_RREC2) & "','" & SqlText(_ExmDto.LLING_RREC3) & "','" & SqlText(_ExmDto.LLING_RREC4) & "','" & SqlText(_ExmDto.LLING_RREC5) & "','" & SqlText(_ExmDto.LLING_RREC6) & "','" & SqlText(_ExmDto.LLING_RREC7) & "','" & SqlText(_ExmDto.LLING_RREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LLING_LREC1) & "','" & SqlText(_ExmDto.LLING_LREC2) & "','" & SqlText(_ExmDto.LLING_LREC3) & "','" & SqlText(_ExmDto.LLING_LREC4) & "','" & SqlText(_ExmDto.LLING_LREC5) & "','" & SqlText(_ExmDto.LLING_LREC6) & "','" & SqlText(_ExmDto.LLING_LREC7) & "','" & SqlText(_ExmDto.LLING_LREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LBUC_RPOC1) & "','" & SqlText(_ExmDto.LBUC_RPOC2) & "','" & SqlText(_ExmDto.LBUC_RPOC3) & "','" & SqlText(_ExmDto.LBUC_RPOC4) & "','" & SqlText(_ExmDto.LBUC_RPOC5) & "','" & SqlText(_ExmDto.LBUC_RPOC6) & "','" & SqlText(_ExmDto.LBUC_RPOC7) & "','" & SqlText(_ExmDto.LBUC_RPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LBUC_LPOC1) & "','" & SqlText(_ExmDto.LBUC_LPOC2) & "','" & SqlText(_ExmDto.LBUC_LPOC3) & "','" & SqlText(_ExmDto.LBUC_LPOC4) & "','" & SqlText(_ExmDto.LBUC_LPOC5) & "','" & SqlText(_ExmDto.LBUC_LPOC6) & "','" & SqlText(_ExmDto.LBUC_LPOC7) & "','" & SqlText(_ExmDto.LBUC_LPOC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LBUC_RREC1) & "','" & SqlText(_ExmDto.LBUC_RREC2) & "','" & SqlText(_ExmDto.LBUC_RREC3) & "','" & SqlText(_ExmDto.LBUC_RREC4) & "','" & SqlText(_ExmDto.LBUC_RREC5) & "','" & SqlText(_ExmDto.LBUC_RREC6) & "','" & SqlText(_ExmDto.LBUC_RREC7) & "','" & SqlText(_ExmDto.LBUC_RREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LBUC_LREC1) & "','" & SqlText(_ExmDto.LBUC_LREC2) & "','" & SqlText(_ExmDto.LBUC_LREC3) & "','" & SqlText(_ExmDto.LBUC_LREC4) & "','" & SqlText(_ExmDto.LBUC_LREC5) & "','" & SqlText(_ExmDto.LBUC_LREC6) & "','" & SqlText(_ExmDto.LBUC_LREC7) & "','" & SqlText(_ExmDto.LBUC_LREC8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LLINGBUC_RMOB1) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB2) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB3) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB4) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB5) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB6) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB7) & "','" & SqlText(_ExmDto.LLINGBUC_RMOB8) & "',"
                    sSql = sSql & " '" & SqlText(_ExmDto.LLINGBUC_LMOB1) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB2) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB3) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB4) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB5) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB6) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB7) & "','" & SqlText(_ExmDto.LLINGBUC_LMOB8) & "',"
                    ' The POC_MHCODE value is read from the HoCode entry of the current web
                    ' request's session. The method therefore depends on HttpContext.Current
                    ' having a session with that key.
                    sSql = sSql & " '" & SqlText(Current.Session("HoCode")) & "','" & SqlText(_ExmDto.PCC_TREATMENTPLAN) & "','" & SqlText(_ExmDto.PCC_PREVTREATMENTPLAN) & "','" & SqlText(_ExmDto.PCC_COORDINATEID) & "')"

                ElseIf _ExmDto.GISlno <> 0 Then
                    ' The UPDATE sets EDIT_DATE to SYSDATE but leaves GI_SLNO, OPN_KEY, PT_NO,
                    ' VSC_SLNO, DO_CODE, VSD_DATE, US_CODE and ENT_DATE as they were. An existing
                    ' row keeps its original consultation link and entry date.
                    sSql = "UPDATE " & sClinicalUser & "periodonticsconsult "
                    sSql = sSql & "SET EDIT_DATE=SYSDATE, "
                    ' Every measurement column is assigned, including those whose value did not
                    ' change, so a blank field in the entry overwrites whatever the row held
                    ' before.
                    sSql = sSql & "  UBUC_RPOC1='" & SqlText(_ExmDto.UBUC_RPOC1) & "' , "
                    sSql = sSql & "  UBUC_RPOC2='" & SqlText(_ExmDto.UBUC_RPOC2) & "' , "
                    sSql = sSql & "  UBUC_RPOC3='" & SqlText(_ExmDto.UBUC_RPOC3) & "' , "
                    sSql = sSql & "  UBUC_RPOC4='" & SqlText(_ExmDto.UBUC_RPOC4) & "' , "
                    sSql = sSql & "  UBUC_RPOC5='" & SqlText(_ExmDto.UBUC_RPOC5) & "' , "
                    sSql = sSql & "  UBUC_RPOC6='" & SqlText(_ExmDto.UBUC_RPOC6) & "' , "
                    sSql = sSql & "  UBUC_RPOC7='" & SqlText(_ExmDto.UBUC_RPOC7) & "' , "
                    sSql = sSql & "  UBUC_RPOC8='" & SqlText(_ExmDto.UBUC_RPOC8) & "' , "

                    sSql = sSql & "  UBUC_LPOC1='" & SqlText(_ExmDto.UBUC_LPOC1) & "' , "
                    sSql = sSql & "  UBUC_LPOC2='" & SqlText(_ExmDto.UBUC_LPOC2) & "' , "
                    sSql = sSql & "  UBUC_LPOC3='" & SqlText(_ExmDto.UBUC_LPOC3) & "' , "
                    sSql = sSql & "  UBUC_LPOC4='" & SqlText(_ExmDto.UBUC_LPOC4) & "' , "
                    sSql = sSql & "  UBUC_LPOC5='" & SqlText(_ExmDto.UBUC_LPOC5) & "' , "
                    sSql = sSql & "  UBUC_LPOC6='" & SqlText(_ExmDto.UBUC_LPOC6) & "' , "
                    sSql = sSql & "  UBUC_LPOC7='" & SqlText(_ExmDto.UBUC_LPOC7) & "' , "
                    sSql = sSql & "  UBUC_LPOC8='" & SqlText(_ExmDto.UBUC_LPOC8) & "' , "

                    sSql = sSql & "  UBUC_RREC1='" & SqlText(_ExmDto.UBUC_RREC1) & "' , "
                    sSql = sSql & "  UBUC_RREC2='" & SqlText(_ExmDto.UBUC_RREC2) & "' , "
                    sSql = sSql & "  UBUC_RREC3='" & SqlText(_ExmDto.UBUC_RREC3) & "' , "
                    sSql = sSql & "  UBUC_RREC4='" & SqlText(_ExmDto.UBUC_RREC4) & "' , "
                    sSql = sSql & "  UBUC_RREC5='" & SqlText(_ExmDto.UBUC_RREC5) & "' , "
                    sSql = sSql & "  UBUC_RREC6='" & SqlText(_ExmDto.UBUC_RREC6) & "' , "
                    sSql = sSql & "  UBUC_RREC7='" & SqlText(_ExmDto.UBUC_RREC7) & "' , "
                    sSql = sSql & "  UBUC_RREC8='" & SqlText(_ExmDto.UBUC_RREC8) & "' , "

                    sSql = sSql & "  UBUC_LREC1='" & SqlText(_ExmDto.UBUC_LREC1) & "' , "
                    sSql = sSql & "  UBUC_LREC2='" & SqlText(_ExmDto.UBUC_LREC2) & "' , "
                    sSql = sSql & "  UBUC_LREC3='" & SqlText(_ExmDto.UBUC_LREC3) & "' , "
                    sSql = sSql & "  UBUC_LREC4='" & SqlText(_ExmDto.UBUC_LREC4) & "' , "
                    sSql = sSql & "  UBUC_LREC5='" & SqlText(_ExmDto.UBUC_LREC5) & "' , "
                    sSql = sSql & "  UBUC_LREC6='" & SqlText(_ExmDto.UBUC_LREC6) & "' , "
                    sSql = sSql & "  UBUC_LREC7='" & SqlText(_ExmDto.UBUC_LREC7) & "' , "
                    sSql = sSql & "  UBUC_LREC8='" & SqlText(_ExmDto.UBUC_LREC8) & "' , "

                    sSql = sSql & "  UPAL_RPOC1='" & SqlText(_ExmDto.UPAL_RPOC1) & "' , "
                    sSql = sSql & "  UPAL_RPOC2='" & SqlText(_ExmDto.UPAL_RPOC2) & "' , "
                    sSql = sSql & "  UPAL_RPOC3='" & SqlText(_ExmDto.UPAL_RPOC3) & "' , "
                    sSql = sSql & "  UPAL_RPOC4='" & SqlText(_ExmDto.UPAL_RPOC4) & "' , "
                    sSql = sSql & "  UPAL_RPOC5='" & SqlText(_ExmDto.UPAL_RPOC5) & "' , "
                    sSql = sSql & "  UPAL_RPOC6='" & SqlText(_ExmDto.UPAL_RPOC6) & "' , "
                    sSql = sSql & "  UPAL_RPOC7='" & SqlText(_ExmDto.UPAL_RPOC7) & "' , "
                    sSql = sSql & "  UPAL_RPOC8='" & SqlText(_ExmDto.UPAL_RPOC8) & "' , "

                    sSql = sSql & "  UPAL_LPOC1='" & SqlText(_ExmDto.UPAL_LPOC1) & "' , "
                    sSql = sSql & "  UPAL_LPOC2='" & SqlText(_ExmDto.UPAL_LPOC2) & "' , "
                    sSql = sSql & "  UPAL_LPOC3='" & SqlText(_ExmDto.UPAL_LPOC3) & "' , "
                    sSql = sSql & "  UPAL_LPOC4='" & SqlText(_ExmDto.UPAL_LPOC4) & "' , "
                    sSql = sSql & "  UPAL_LPOC5='" & SqlText(_ExmDto.UPAL_LPOC5) & "' , "
                    sSql = sSql & "  UPAL_LPOC6='" & SqlText(_ExmDto.UPAL_LPOC6) & "' , "
                    sSql = sSql & "  UPAL_LPOC7='" & SqlText(_ExmDto.UPAL_LPOC7) & "' , "
                    sSql = sSql & "  UPAL_LPOC8='" & SqlText(_ExmDto.UPAL_LPOC8) & "' , "

                    sSql = sSql & "  UPAL_RREC1='" & SqlText(_ExmDto.UPAL_RREC1) & "' , "
                    sSql = sSql & "  UPAL_RREC2='" & SqlText(_ExmDto.UPAL_RREC2) & "' , "
                    sSql = sSql & "  UPAL_RREC3='" & SqlText(_ExmDto.UPAL_RREC3) & "' , "
                    sSql = sSql & "  UPAL_RREC4='" & SqlText(_ExmDto.UPAL_RREC4) & "' , "
                    sSql = sSql & "  UPAL_RREC5='" & SqlText(_ExmDto.UPAL_RREC5) & "' , "
                    sSql = sSql & "  UPAL_RREC6='" & SqlText(_ExmDto.UPAL_RREC6) & "' , "
                    sSql = sSql & "  UPAL_RREC7='" & SqlText(_ExmDto.UPAL_RREC7) & "' , "
                    sSql = sSql & "  UPAL_RREC8='" & SqlText(_ExmDto.UPAL_RREC8) & "' , "

                    sSql = sSql & "  UPAL_LREC1='" & SqlText(_ExmDto.UPAL_LREC1) & "' , "
                    sSql = sSql & "  UPAL_LREC2='" & SqlText(_ExmDto.UPAL_LREC2) & "' , "
                    sSql = sSql & "  UPAL_LREC3='" & SqlText(_ExmDto.UPAL_LREC3) & "' , "
                    sSql = sSql & "  UPAL_LREC4='" & SqlText(_ExmDto.UPAL_LREC4) & "' , "
                    sSql = sSql & "  UPAL_LREC5='" & SqlText(_ExmDto.UPAL_LREC5) & "' , "
                    sSql = sSql & "  UPAL_LREC6='" & SqlText(_ExmDto.UPAL_LREC6) & "' , "
                    sSql = sSql & "  UPAL_LREC7='" & SqlText(_ExmDto.UPAL_LREC7) & "' , "
                    sSql = sSql & "  UPAL_LREC8='" & SqlText(_ExmDto.UPAL_LREC8) & "' , "

                    ' The two mobility groups use the same quoting through SqlText as the other
                    ' groups; only their spacing around the equals sign differs.
                    sSql = sSql & "  UBUCPAL_RMOB1= '" & SqlText(_ExmDto.UBUCPAL_RMOB1) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB2= '" & SqlText(_ExmDto.UBUCPAL_RMOB2) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB3= '" & SqlText(_ExmDto.UBUCPAL_RMOB3) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB4= '" & SqlText(_ExmDto.UBUCPAL_RMOB4) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB5= '" & SqlText(_ExmDto.UBUCPAL_RMOB5) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB6= '" & SqlText(_ExmDto.UBUCPAL_RMOB6) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB7= '" & SqlText(_ExmDto.UBUCPAL_RMOB7) & "', "
                    sSql = sSql & "  UBUCPAL_RMOB8= '" & SqlText(_ExmDto.UBUCPAL_RMOB8) & "', "

                    sSql = sSql & "  UBUCPAL_LMOB1= '" & SqlText(_ExmDto.UBUCPAL_LMOB1) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB2= '" & SqlText(_ExmDto.UBUCPAL_LMOB2) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB3= '" & SqlText(_ExmDto.UBUCPAL_LMOB3) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB4= '" & SqlText(_ExmDto.UBUCPAL_LMOB4) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB5= '" & SqlText(_ExmDto.UBUCPAL_LMOB5) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB6= '" & SqlText(_ExmDto.UBUCPAL_LMOB6) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB7= '" & SqlText(_ExmDto.UBUCPAL_LMOB7) & "', "
                    sSql = sSql & "  UBUCPAL_LMOB8= '" & SqlText(_ExmDto.UBUCPAL_LMOB8) & "', "

                    sSql = sSql & "  LLING_RPOC1='" & SqlText(_ExmDto.LLING_RPOC1) & "' , "
                    sSql = sSql & "  LLING_RPOC2='" & SqlText(_ExmDto.LLING_RPOC2) & "' , "
                    sSql = sSql & "  LLING_RPOC3='" & SqlText(_ExmDto.LLING_RPOC3) & "' , "
                    sSql = sSql & "  LLING_RPOC4='" & SqlText(_ExmDto.LLING_RPOC4) & "' , "
                    sSql = sSql & "  LLING_RPOC5='" & SqlText(_ExmDto.LLING_RPOC5) & "' , "
                    sSql = sSql & "  LLING_RPOC6='" & SqlText(_ExmDto.LLING_RPOC6) & "' , "
                    sSql = sSql & "  LLING_RPOC7='" & SqlText(_ExmDto.LLING_RPOC7) & "' , "
                    sSql = sSql & "  LLING_RPOC8='" & SqlText(_ExmDto.LLING_RPOC8) & "' , "

                    sSql = sSql & "  LLING_LPOC1='" & SqlText(_ExmDto.LLING_LPOC1) & "' , "
                    sSql = sSql & "  LLING_LPOC2='" & SqlText(_ExmDto.LLING_LPOC2) & "' , "
                    sSql = sSql & "  LLING_LPOC3='" & SqlText(_ExmDto.LLING_LPOC3) & "' , "
                    sSql = sSql & "  LLING_LPOC4='" & SqlText(_ExmDto.LLING_LPOC4) & "' , "
                    sSql = sSql & "  LLING_LPOC5='" & SqlText(_ExmDto.LLING_LPOC5) & "' , "
                    sSql = sSql & "  LLING_LPOC6='" & SqlText(_ExmDto.LLING_LPOC6) & "' , "
                    sSql = sSql & "  LLING_LPOC7='" & SqlText(_ExmDto.LLING_LPOC7) & "' , "
                    sSql = sSql & "  LLING_LPOC8='" & SqlText(_ExmDto.LLING_LPOC8) & "' , "

                    sSql = sSql & "  LLING_RREC1='" & SqlText(_ExmDto.LLING_RREC1) & "' , "
                    sSql = sSql & "  LLING_RREC2='" & SqlText(_ExmDto.LLING_RREC2) & "' , "
                    sSql = sSql & "  LLING_RREC3='" & SqlText(_ExmDto.LLING_RREC3) & "' , "
                    sSql = sSql & "  LLING_RREC4='" & SqlText(_ExmDto.LLING_RREC4) & "' , "
                    sSql = sSql & "  LLING_RREC5='" & SqlText(_ExmDto.LLING_RREC5) & "' , "
                    sSql = sSql & "  LLING_RREC6='" & SqlText(_ExmDto.LLING_RREC6) & "' , "
                    sSql = sSql & "  LLING_RREC7='" & SqlText(_ExmDto.LLING_RREC7) & "' , "
                    sSql = sSql & "  LLING_RREC8='" & SqlText(_ExmDto.LLING_RREC8) & "' , "

                    sSql = sSql & "  LLING_LREC1='" & SqlText(_ExmDto.LLING_LREC1) & "' , "
                    sSql = sSql & "  LLING_LREC2='" & SqlText(_ExmDto.LLING_LREC2) & "' , "
                    sSql = sSql & "  LLING_LREC3='" & SqlText(_ExmDto.LLING_LREC3) & "' , "
                    sSql = sSql & "  LLING_LREC4='" & SqlText(_ExmDto.LLING_LREC4) & "' , "
                    sSql = sSql & "  LLING_LREC5='" & SqlText(_ExmDto.LLING_LREC5) & "' , "
                    sSql = sSql & "  LLING_LREC6='" & SqlText(_ExmDto.LLING_LREC6) & "' , "
                    sSql = sSql & "  LLING_LREC7='" & SqlText(_ExmDto.LLING_LREC7) & "' , "
                    sSql = sSql & "  LLING_LREC8='" & SqlText(_ExmDto.LLING_LREC8) & "' , "

                    sSql = sSql & "  LBUC_RPOC1='" & SqlText(_ExmDto.LBUC_RPOC1) & "', "
                    sSql = sSql & "  LBUC_RPOC2='" & SqlText(_ExmDto.LBUC_RPOC2) & "', "
                    sSql = sSql & "  LBUC_RPOC3='" & SqlText(_ExmDto.LBUC_RPOC3) & "', "
                    sSql = sSql & "  LBUC_RPOC4='" & SqlText(_ExmDto.LBUC_RPOC4) & "', "
                    sSql = sSql & "  LBUC_RPOC5='" & SqlText(_ExmDto.LBUC_RPOC5) & "', "
                    sSql = sSql & "  LBUC_RPOC6='" & SqlText(_ExmDto.LBUC_RPOC6) & "', "
                    sSql = sSql & "  LBUC_RPOC7='" & SqlText(_ExmDto.LBUC_RPOC7) & "', "
                    sSql = sSql & "  LBUC_RPOC8='" & SqlText(_ExmDto.LBUC_RPOC8) & "', "

                    sSql = sSql & "  LBUC_LPOC1='" & SqlText(_ExmDto.LBUC_LPOC1) & "', "
                    sSql = sSql & "  LBUC_LPOC2='" & SqlText(_ExmDto.LBUC_LPOC2) & "', "
                    sSql = sSql & "  LBUC_LPOC3='" & SqlText(_ExmDto.LBUC_LPOC3) & "', "
                    sSql = sSql & "  LBUC_LPOC4='" & SqlText(_ExmDto.LBUC_LPOC4) & "', "
                    sSql = sSql & "  LBUC_LPOC5='" & SqlText(_ExmDto.LBUC_LPOC5) & "', "
                    sSql = sSql & "  LBUC_LPOC6='" & SqlText(_ExmDto.LBUC_LPOC6) & "', "
                    sSql = sSql & "  LBUC_LPOC7='" & SqlText(_ExmDto.LBUC_LPOC7) & "', "
                    sSql = sSql & "  LBUC_LPOC8='" & SqlText(_ExmDto.LBUC_LPOC8) & "', "

                    sSql = sSql & "  LBUC_RREC1='" & SqlText(_ExmDto.LBUC_RREC1) & "', "
                    sSql = sSql & "  LBUC_RREC2='" & SqlText(_ExmDto.LBUC_RREC2) & "', "
                    sSql = sSql & "  LBUC_RREC3='" & SqlText(_ExmDto.LBUC_RREC3) & "', "
                    sSql = sSql & "  LBUC_RREC4='" & SqlText(_ExmDto.LBUC_RREC4) & "', "
                    sSql = sSql & "  LBUC_RREC5='" & SqlText(_ExmDto.LBUC_RREC5) & "', "
                    sSql = sSql & "  LBUC_RREC6='" & SqlText(_ExmDto.LBUC_RREC6) & "', "
                    sSql = sSql & "  LBUC_RREC7='" & SqlText(_ExmDto.LBUC_RREC7) & "', "
                    sSql = sSql & "  LBUC_RREC8='" & SqlText(_ExmDto.LBUC_RREC8) & "', "

                    sSql = sSql & "  LBUC_LREC1='" & SqlText(_ExmDto.LBUC_LREC1) & "', "
                    sSql = sSql & "  LBUC_LREC2='" & SqlText(_ExmDto.LBUC_LREC2) & "', "
                    sSql = sSql & "  LBUC_LREC3='" & SqlText(_ExmDto.LBUC_LREC3) & "', "
                    sSql = sSql & "  LBUC_LREC4='" & SqlText(_ExmDto.LBUC_LREC4) & "', "
                    sSql = sSql & "  LBUC_LREC5='" & SqlText(_ExmDto.LBUC_LREC5) & "', "
                    sSql = sSql & "  LBUC_LREC6='" & SqlText(_ExmDto.LBUC_LREC6) & "', "
                    sSql = sSql & "  LBUC_LREC7='" & SqlText(_ExmDto.LBUC_LREC7) & "', "
                    sSql = sSql & "  LBUC_LREC8='" & SqlText(_ExmDto.LBUC_LREC8) & "', "

                    sSql = sSql & "  LLINGBUC_RMOB1= '" & SqlText(_ExmDto.LLINGBUC_RMOB1) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB2= '" & SqlText(_ExmDto.LLINGBUC_RMOB2) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB3= '" & SqlText(_ExmDto.LLINGBUC_RMOB3) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB4= '" & SqlText(_ExmDto.LLINGBUC_RMOB4) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB5= '" & SqlText(_ExmDto.LLINGBUC_RMOB5) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB6= '" & SqlText(_ExmDto.LLINGBUC_RMOB6) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB7= '" & SqlText(_ExmDto.LLINGBUC_RMOB7) & "', "
                    sSql = sSql & "  LLINGBUC_RMOB8= '" & SqlText(_ExmDto.LLINGBUC_RMOB8) & "', "

                    sSql = sSql & "  LLINGBUC_LMOB1= '" & SqlText(_ExmDto.LLINGBUC_LMOB1) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB2= '" & SqlText(_ExmDto.LLINGBUC_LMOB2) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB3= '" & SqlText(_ExmDto.LLINGBUC_LMOB3) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB4= '" & SqlText(_ExmDto.LLINGBUC_LMOB4) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB5= '" & SqlText(_ExmDto.LLINGBUC_LMOB5) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB6= '" & SqlText(_ExmDto.LLINGBUC_LMOB6) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB7= '" & SqlText(_ExmDto.LLINGBUC_LMOB7) & "', "
                    sSql = sSql & "  LLINGBUC_LMOB8= '" & SqlText(_ExmDto.LLINGBUC_LMOB8) & "', "

                    ' The treatment plan fields are set alongside the measurements, so an update
                    ' also replaces the previous plan text with what the entry carries.
                    sSql = sSql & "  PCC_TREATMENTPLAN= '" & SqlText(_ExmDto.PCC_TREATMENTPLAN) & "', "

                    sSql = sSql & "  PCC_PREVTREATMENTPLAN= '" & SqlText(_ExmDto.PCC_PREVTREATMENTPLAN) & "', "

                    sSql = sSql & "  PCC_COORDINATEID= '" & SqlText(_ExmDto.PCC_COORDINATEID) & "', "

                    ' This is the last SET item, so it has no trailing comma. A column added after
                    ' it needs a comma placed before its own assignment. The session value is
                    ' written here on every update, just as it is on insert.
                    sSql = sSql & "  POC_MHCODE='" & SqlText(Current.Session("HoCode")) & "'"
                    ' GI_SLNO is compared with a quoted value and converted by the database. If no
                    ' row has that serial, the UPDATE affects zero rows and raises no error, so
                    ' the method still commits and returns True.
                    sSql = sSql & " WHERE GI_SLNO='" & _ExmDto.GISlno & "'"

                End If
            Next

            ' Runs whatever statement sSql holds once the loop has finished, on the same
            ' transaction and under the table lock taken above.
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            ' The commit makes the consultation save and the exam changes permanent together and
            ' releases the exclusive table lock. lnew becomes True only after it succeeds.
            myTrans.Commit()
            lnew = True
        Catch Ex As Exception
            ' The log entry records the declaring type, the method name, the exception message and
            ' the raw URL of the current request. This is the only trace of the failure, because
            ' the caller receives just False.
            _AppSettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & Current.Request.RawUrl) & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Rollback runs only if BeginTransaction was reached. It undoes a consultation saved
            ' during this call along with any exam changes, and releases the table lock. Failures
            ' in the visit lookup happen before this point and leave nothing to undo.
            If myTrans IsNot Nothing Then
                If myTrans IsNot Nothing Then myTrans.Rollback()
            End If
            ' The failure result is set explicitly, so any exception, whether from the visit
            ' check, the consultation save, the lock, or the SQL itself, is returned as False.
            lnew = False
        Finally
            ' Finally runs after both Commit and Rollback. Disposing the connection closes it,
            ' which ends its session with the database.
            cmd.Dispose()
            MyConnection.Dispose()
        End Try
        ' Returns True only for the path that reached the commit; every exception path returns
        ' False.
        Return lnew
    End Function
End Class
