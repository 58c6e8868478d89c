' Saves a list of dental examination entries for one outpatient consultation into the
' periodonticsconsult table, inside a single OleDb transaction. It first reads the stored
' consultation and the visit. When no consultation is stored, it creates one through
' OpConsultDAL.Save on the same connection and transaction, so the consultation row and the exam
' rows are committed or rolled back together. It then takes an exclusive lock on the table and
' reads the next GI_SLNO once. Each entry is then either inserted under a number taken from that
' counter, or used to update the row whose GI_SLNO it carries. On success the transaction is
' committed and True is returned; on any exception the error is logged, a started transaction is
' rolled back, and False is returned.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DentalOrderingDAL

    ''' <summary>
    ''' Returns True only after every entry in the list has been written and the transaction has
    ''' committed. An entry whose GISlno is 0 becomes an INSERT, and any other value becomes an
    ''' UPDATE of that row. An empty list still resolves or creates the consultation, takes the lock
    ''' and reads the counter, then commits without writing any exam rows. _OpConsultDto is
    ''' reassigned inside the method, but because it is passed ByVal, the caller's variable still
    ''' refers to its own object afterwards.
    ''' </summary>
    Public Function SaveExamEntryDentalExam(ByVal _ExmDtoList As List(Of ExmEntryDentalExamDto), ByVal _OpConsultDto As OpConsultDto) As Boolean
        ' One command object runs the lock, the counter query and every INSERT or UPDATE built
        ' here, so all of them share one connection and one transaction.
        Dim myClypy As New OleDb.OleDbCommand
        Dim myConn As New OleDb.OleDbConnection
        ' Stays Nothing until BeginTransaction runs, and the Catch block uses that to tell whether
        ' there is a transaction to roll back.
        Dim myTrans As OleDb.OleDbTransaction

        Dim AppSettings As New AppSettings
        Dim myCls As New ClassDbFunctions
        Dim mySql As String
        Dim mySettingsDal As New SettingsDAL
        Dim myOpConsultDAL As New OpConsultDAL
        Dim myOpConsultDtos As New OpConsultDto
        Dim myVisitDAL As New VisitDAL
        Dim myVisitDto As New VisitDto
        ' Next GI_SLNO to hand out. It is read once while the table is locked and raised after
        ' each insert, so new rows from one call receive consecutive numbers.
        Dim myGiSlNo As Long
        Dim IsSaved As Boolean

        Try
            ' Called before this method opens its own connection, and without its transaction. The
            ' OpnKey of the result decides below whether a new consultation has to be saved. The
            ' "N" argument is passed as it stands.
            myOpConsultDtos = myOpConsultDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            ' The visit is read only to confirm that it exists, and none of its other fields are
            ' used afterwards.
            myVisitDto = myVisitDAL.GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")

            ' An empty VisitSlNo throws before any connection is opened, so the Catch block logs
            ' the error and returns False with nothing to roll back. A VisitSlNo of Nothing also
            ' ends in the Catch block, through the NullReferenceException raised by Length.
            If myVisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If
            ' The connection is opened only after both lookups succeed, so the validation failure
            ' above never opens one.
            myConn.ConnectionString = AppSettings.GetConnectionString
            myConn.Open()
            myClypy.Connection = myConn

            ' Everything from here to Commit runs inside this one transaction, including the
            ' consultation save. OleDb requires a command's Transaction to be set while its
            ' connection has a pending local transaction; without the next line, ExecuteNonQuery
            ' would throw.
            myTrans = myConn.BeginTransaction
            myClypy.Transaction = myTrans
            ' sClinicalUser is not declared in this method, so it is state of the class shared
            ' with its other members, and it is overwritten on every call. The value is pasted
            ' directly in front of the table name in each statement with no separator added, so it
            ' must already end with whatever the qualified name needs.
            sClinicalUser = AppSettings.GetClinicalUser
            ' An OpnKey of 0 means no stored consultation was found, so one is created from the
            ' caller's DTO on this connection and transaction. Otherwise the stored consultation
            ' replaces the caller's DTO, and its OpnKey, PatientNo, VisitSlNo, DoctorCode,
            ' VisitDate and UserCode are the values written into the inserted rows.
            If myOpConsultDtos.OpnKey = 0 Then
                _OpConsultDto = myOpConsultDAL.Save(_OpConsultDto, myConn, myTrans, "")

            Else
                _OpConsultDto = myOpConsultDtos
            End If
            ' Checks both paths. A Save that comes back with OpnKey 0 aborts the whole call, and
            ' the rollback in Catch then undoes whatever Save wrote inside this transaction.
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' The exclusive table lock lasts until Commit or Rollback ends the transaction. While
            ' it is held, another session running this method blocks at this statement, so two
            ' concurrent saves cannot both read the same maximum below and insert the same
            ' GI_SLNO.
            mySql = " LOCK TABLE " & sClinicalUser & "periodonticsconsult IN EXCLUSIVE MODE"
            myClypy.CommandText = mySql
            myClypy.ExecuteNonQuery()

            ' NVL turns the NULL returned for an empty table into 0, so the first row ever gets 1.
            ' With a current maximum of 41, the counter starts at 42.
            mySql = " SELECT nvl(max(GI_SLNO),0)+1 SLNO"
            mySql = mySql & " FROM  " & sClinicalUser & " periodonticsconsult   "

            myClypy.CommandText = mySql
            ' ExecuteScalar returns an Object, and assigning it straight to a Long depends on
            ' implicit narrowing conversion being allowed in this project.
            myGiSlNo = myClypy.ExecuteScalar
            ' Entries are written in list order, one statement each. A failure on any entry rolls
            ' back all earlier entries from this call, together with any consultation created
            ' above.
            For Each _ExmDTo As ExmEntryDentalExamDto In _ExmDtoList
                ' A GISlno of 0 marks an entry that has not been stored yet.
                If _ExmDTo.GISlno = 0 Then
                    ' The column list and the value list below must match position by position: 9
                    ' header columns, then 20 groups of 8 numbered exam columns (160), then 2
                    ' trailing columns, for 171 in total. Adding a column means adding it to both
                    ' lists here and to the SET list in the UPDATE branch.
                    mySql = " insert into  " & sClinicalUser & "periodonticsconsult ("
                    mySql = mySql & " GI_SLNO,OPN_KEY,PT_NO,VSC_SLNO,DO_CODE,VSD_DATE,US_CODE,ENT_DATE,EDIT_DATE,"
                    mySql = mySql & " PCN_UBUCEXAM_RPOC1,PCN_UBUCEXAM_RPOC2,PCN_UBUCEXAM_RPOC3,PCN_UBUCEXAM_RPOC4,PCN_UBUCEXAM_RPOC5,PCN_UBUCEXAM_RPOC6,PCN_UBUCEXAM_RPOC7,PCN_UBUCEXAM_RPOC8,"
                    mySql = mySql & " PCN_UBUCEXAM_LPOC1,PCN_UBUCEXAM_LPOC2,PCN_UBUCEXAM_LPOC3,PCN_UBUCEXAM_LPOC4,PCN_UBUCEXAM_LPOC5,PCN_UBUCEXAM_LPOC6,PCN_UBUCEXAM_LPOC7,PCN_UBUCEXAM_LPOC8,"
                    mySql = mySql & " PCN_UBUCEXAM_RREC1,PCN_UBUCEXAM_RREC2,PCN_UBUCEXAM_RREC3,PCN_UBUCEXAM_RREC4,PCN_UBUCEXAM_RREC5,PCN_UBUCEXAM_RREC6,PCN_UBUCEXAM_RREC7,PCN_UBUCEXAM_RREC8,"
                    mySql = mySql & " PCN_UBUCEXAM_LREC1,PCN_UBUCEXAM_LREC2,PCN_UBUCEXAM_LREC3,PCN_UBUCEXAM_LREC4,PCN_UBUCEXAM_LREC5,PCN_UBUCEXAM_LREC6,PCN_UBUCEXAM_LREC7,PCN_UBUCEXAM_LREC8,"
                    mySql = mySql & " PCN_UPALEXAM_RPOC1,PCN_UPALEXAM_RPOC2,PCN_UPALEXAM_RPOC3,PCN_UPALEXAM_RPOC4,PCN_UPALEXAM_RPOC5,PCN_UPALEXAM_RPOC6,PCN_UPALEXAM_RPOC7,PCN_UPALEXAM_RPOC8,"
                    mySql = mySql & " PCN_UPALEXAM_LPOC1,PCN_UPALEXAM_LPOC2,PCN_UPALEXAM_LPOC3,PCN_UPALEXAM_LPOC4,PCN_UPALEXAM_LPOC5,PCN_UPALEXAM_LPOC6,PCN_UPALEXAM_LPOC7,PCN_UPALEXAM_LPOC8,"
                    mySql = mySql & " PCN_UPALEXAM_RREC1,PCN_UPALEXAM_RREC2,PCN_UPALEXAM_RREC3,PCN_UPALEXAM_RREC4,PCN_UPALEXAM_RREC5,PCN_UPALEXAM_RREC6,PCN_UPALEXAM_RREC7,PCN_UPALEXAM_RREC8,"
                    mySql = mySql & " PCN_UPALEXAM_LREC1,PCN_UPALEXAM_LREC2,PCN_UPALEXAM_LREC3,PCN_UPALEXAM_LREC4,PCN_UPALEXAM_LREC5,PCN_UPALEXAM_LREC6,PCN_UPALEXAM_LREC7,PCN_UPALEXAM_LREC8,"
                    mySql = mySql & " PCN_UBUCPALEXAM_RMOB1,PCN_UBUCPALEXAM_RMOB2,PCN_UBUCPALEXAM_RMOB3,PCN_UBUCPALEXAM_RMOB4,PCN_UBUCPALEXAM_RMOB5,PCN_UBUCPALEXAM_RMOB6,PCN_UBUCPALEXAM_RMOB7,PCN_UBUCPALEXAM_RMOB8,"
                    mySql = mySql & " PCN_UBUCPALEXAM_LMOB1,PCN_UBUCPALEXAM_LMOB2,PCN_UBUCPALEXAM_LMOB3,PCN_UBUCPALEXAM_LMOB4,PCN_UBUCPALEXAM_LMOB5,PCN_UBUCPALEXAM_LMOB6,PCN_UBUCPALEXAM_LMOB7,PCN_UBUCPALEXAM_LMOB8,"
                    mySql = mySql & " PCN_LLINGEXAM_RPOC1,PCN_LLINGEXAM_RPOC2,PCN_LLINGEXAM_RPOC3,PCN_LLINGEXAM_RPOC4,PCN_LLINGEXAM_RPOC5,PCN_LLINGEXAM_RPOC6,PCN_LLINGEXAM_RPOC7,PCN_LLINGEXAM_RPOC8,"
                    mySql = mySql & " PCN_LLINGEXAM_LPOC1,PCN_LLINGEXAM_LPOC2,PCN_LLINGEXAM_LPOC3,PCN_LLINGEXAM_LPOC4,PCN_LLINGEXAM_LPOC5,PCN_LLINGEXAM_LPOC6,PCN_LLINGEXAM_LPOC7,PCN_LLINGEXAM_LPOC8,"
                    mySql = mySql & " PCN_LLINGEXAM_RREC1,PCN_LLINGEXAM_RREC2,PCN_LLINGEXAM_RREC3,PCN_LLINGEXAM_RREC4,PCN_LLINGEXAM_RREC5,PCN_LLINGEXAM_RREC6,PCN_LLINGEXAM_RREC7,PCN_LLINGEXAM_RREC8,"
                    mySql = mySql & " PCN_LLINGEXAM_LREC1,PCN_LLINGEXAM_LREC2,PCN_LLINGEXAM_LREC3,PCN_LLINGEXAM_LREC4,PCN_LLINGEXAM_LREC5,PCN_LLINGEXAM_LREC6,PCN_LLINGEXAM_LREC7,PCN_LLINGEXAM_LREC8,"
                    mySql = mySql & " PCN_LBUCEXAM_RPOC1,PCN_LBUCEXAM_RPOC2,PCN_LBUCEXAM_RPOC3,PCN_LBUCEXAM_RPOC4,PCN_LBUCEXAM_RPOC5,PCN_LBUCEXAM_RPOC6,PCN_LBUCEXAM_RPOC7,PCN_LBUCEXAM_RPOC8,"
                    mySql = mySql & " PCN_LBUCEXAM_LPOC1,PCN_LBUCEXAM_LPOC2,PCN_LBUCEXAM_LPOC3,PCN_LBUCEXAM_LPOC4,PCN_LBUCEXAM_LPOC5,PCN_LBUCEXAM_LPOC6,PCN_LBUCEXAM_LPOC7,PCN_LBUCEXAM_LPOC8,"
                    mySql = mySql & " PCN_LBUCEXAM_RREC1,PCN_LBUCEXAM_RREC2,PCN_LBUCEXAM_RREC3,PCN_LBUCEXAM_RREC4,PCN_LBUCEXAM_RREC5,PCN_LBUCEXAM_RREC6,PCN_LBUCEXAM_RREC7,PCN_LBUCEXAM_RREC8,"
                    mySql = mySql & " PCN_LBUCEXAM_LREC1,PCN_LBUCEXAM_LREC2,PCN_LBUCEXAM_LREC3,PCN_LBUCEXAM_LREC4,PCN_LBUCEXAM_LREC5,PCN_LBUCEXAM_LREC6,PCN_LBUCEXAM_LREC7,PCN_LBUCEXAM_LREC8,"
                    mySql = mySql & " PCN_LLINGBUCEXAM_RMOB1,PCN_LLINGBUCEXAM_RMOB2,PCN_LLINGBUCEXAM_RMOB3,PCN_LLINGBUCEXAM_RMOB4,PCN_LLINGBUCEXAM_RMOB5,PCN_LLINGBUCEXAM_RMOB6,PCN_LLINGBUCEXAM_RMOB7,PCN_LLINGBUCEXAM_RMOB8,"
                    mySql = mySql & " PCN_LLINGBUCEXAM_LMOB1,PCN_LLINGBUCEXAM_LMOB2,PCN_LLINGBUCEXAM_LMOB3,PCN_LLINGBUCEXAM_LMOB4,PCN_LLINGBUCEXAM_LMOB5,PCN_LLINGBUCEXAM_LMOB6,PCN_LLINGBUCEXAM_LMOB7,PCN_LLINGBUCEXAM_LMOB8,"
                    ' POC_MHCODE comes before PCC_COORDINATEID, and the two closing values at the
                    ' end of the value list keep that same order.
                    mySql = mySql & " POC_MHCODE,PCC_COORDINATEID)"
                    mySql = mySql & "values( "
                    ' Single quotes in the text header fields are doubled, so a'b is stored as
                    ' a''b inside the literal. OpnKey is written as a quoted literal. The visit
                    ' date is formatted as dd/MM/yyyy under the invariant culture and parsed back
                    ' by TO_DATE with the same mask, so neither the client culture nor the
                    ' server's date settings change the stored date. ENT_DATE and EDIT_DATE both
                    ' take the server's SYSDATE.
                    mySql = mySql & " " & myGiSlNo & ",'" & _OpConsultDto.OpnKey & "','" & Replace(_OpConsultDto.PatientNo, "'", "''") & "','" & Replace(_OpConsultDto.VisitSlNo, "'", "''") & "','" & Replace(_OpConsultDto.DoctorCode, "'", "''") & "', TO_DATE('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & Replace(_OpConsultDto.UserCode, "'", "''") & "',SYSDATE,SYSDATE,"
                    ' Each exam value is written as a quoted text literal, eight per line, in
                    ' exactly the order of the matching column line above.
                    mySql = mySql & " '" & _ExmDTo.PCN_UBUCEXAM_RPOC1 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC2 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC3 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC4 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC5 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC6 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC7 & "','" & _ExmDTo.PCN_UBUCEXAM_RPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UBUCEXAM_LPOC1 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC2 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC3 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC4 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC5 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC6 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC7 & "','" & _ExmDTo.PCN_UBUCEXAM_LPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UBUCEXAM_RREC1 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC2 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC3 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC4 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC5 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC6 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC7 & "','" & _ExmDTo.PCN_UBUCEXAM_RREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UBUCEXAM_LREC1 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC2 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC3 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC4 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC5 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC6 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC7 & "','" & _ExmDTo.PCN_UBUCEXAM_LREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UPALEXAM_RPOC1 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC2 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC3 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC4 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC5 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC6 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC7 & "','" & _ExmDTo.PCN_UPALEXAM_RPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UPALEXAM_LPOC1 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC2 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC3 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC4 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC5 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC6 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC7 & "','" & _ExmDTo.PCN_UPALEXAM_LPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UPALEXAM_RREC1 & "','" & _ExmDTo.PCN_UPALEXAM_RREC2 & "','" & _ExmDTo.PCN_UPALEXAM_RREC3 & "','" & _ExmDTo.PCN_UPALEXAM_RREC4 & "','" & _ExmDTo.PCN_UPALEXAM_RREC5 & "','" & _ExmDTo.PCN_UPALEXAM_RREC6 & "','" & _ExmDTo.PCN_UPALEXAM_RREC7 & "','" & _ExmDTo.PCN_UPALEXAM_RREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UPALEXAM_LREC1 & "','" & _ExmDTo.PCN_UPALEXAM_LREC2 & "','" & _ExmDTo.PCN_UPALEXAM_LREC3 & "','" & _ExmDTo.PCN_UPALEXAM_LREC4 & "','" & _ExmDTo.PCN_UPALEXAM_LREC5 & "','" & _ExmDTo.PCN_UPALEXAM_LREC6 & "','" & _ExmDTo.PCN_UPALEXAM_LREC7 & "','" & _ExmDTo.PCN_UPALEXAM_LREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB1 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB2 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB3 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB4 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB5 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB6 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB7 & "','" & _ExmDTo.PCN_UBUCPALEXAM_RMOB8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB1 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB2 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB3 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB4 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB5 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB6 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB7 & "','" & _ExmDTo.PCN_UBUCPALEXAM_LMOB8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LLINGEXAM_RPOC1 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC2 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC3 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC4 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC5 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC6 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC7 & "','" & _ExmDTo.PCN_LLINGEXAM_RPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LLINGEXAM_LPOC1 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC2 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC3 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC4 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC5 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC6 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC7 & "','" & _ExmDTo.PCN_LLINGEXAM_LPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LLINGEXAM_RREC1 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC2 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC3 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC4 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC5 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC6 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC7 & "','" & _ExmDTo.PCN_LLINGEXAM_RREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LLINGEXAM_LREC1 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC2 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC3 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC4 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC5 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC6 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC7 & "','" & _ExmDTo.PCN_LLINGEXAM_LREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LBUCEXAM_RPOC1 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC2 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC3 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC4 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC5 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC6 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC7 & "','" & _ExmDTo.PCN_LBUCEXAM_RPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LBUCEXAM_LPOC1 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC2 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC3 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC4 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC5 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC6 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC7 & "','" & _ExmDTo.PCN_LBUCEXAM_LPOC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LBUCEXAM_RREC1 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC2 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC3 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC4 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC5 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC6 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC7 & "','" & _ExmDTo.PCN_LBUCEXAM_RREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LBUCEXAM_LREC1 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC2 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC3 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC4 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC5 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC6 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC7 & "','" & _ExmDTo.PCN_LBUCEXAM_LREC8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB1 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB2 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB3 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB4 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB5 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB6 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB7 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB8 & "',"
                    mySql = mySql & " '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB1 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB2 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB3 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB4 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB5 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB6 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB7 & "','" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB8 & "',"

                    ' POC_MHCODE is read from the "HoCode" entry of the current ASP.NET session,
                    ' so this method needs a live HttpContext with a session. Outside a request,
                    ' HttpContext.Current is Nothing and this line throws, which ends in the Catch
                    ' block.
                    mySql = mySql & " '" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "','" & Replace(_ExmDTo.PCC_COORDINATEID, "'", "''") & "')"
                    ' The counter advances only on inserts, so updates consume no numbers.
                    ' Starting at 42 with entries whose GISlno values are 0, 17 and 0, the code
                    ' inserts 42, updates 17 and then inserts 43.
                    myGiSlNo = myGiSlNo + 1

                Else

                    ' The UPDATE rewrites every exam column plus EDIT_DATE, PCC_COORDINATEID and
                    ' POC_MHCODE. OPN_KEY, PT_NO, VSC_SLNO, DO_CODE, VSD_DATE, US_CODE and
                    ' ENT_DATE keep the values from the original insert, so the consultation
                    ' resolved above does not change them.
                    mySql = "UPDATE " & sClinicalUser & "periodonticsconsult "
                    ' Only EDIT_DATE is refreshed, so ENT_DATE keeps recording when the row was
                    ' first inserted.
                    mySql = mySql & "SET EDIT_DATE=SYSDATE, "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC1='" & _ExmDTo.PCN_UBUCEXAM_RPOC1 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC2='" & _ExmDTo.PCN_UBUCEXAM_RPOC2 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC3='" & _ExmDTo.PCN_UBUCEXAM_RPOC3 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC4='" & _ExmDTo.PCN_UBUCEXAM_RPOC4 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC5='" & _ExmDTo.PCN_UBUCEXAM_RPOC5 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC6='" & _ExmDTo.PCN_UBUCEXAM_RPOC6 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC7='" & _ExmDTo.PCN_UBUCEXAM_RPOC7 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RPOC8='" & _ExmDTo.PCN_UBUCEXAM_RPOC8 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC1='" & _ExmDTo.PCN_UBUCEXAM_LPOC1 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC2='" & _ExmDTo.PCN_UBUCEXAM_LPOC2 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC3='" & _ExmDTo.PCN_UBUCEXAM_LPOC3 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC4='" & _ExmDTo.PCN_UBUCEXAM_LPOC4 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC5='" & _ExmDTo.PCN_UBUCEXAM_LPOC5 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC6='" & _ExmDTo.PCN_UBUCEXAM_LPOC6 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC7='" & _ExmDTo.PCN_UBUCEXAM_LPOC7 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LPOC8='" & _ExmDTo.PCN_UBUCEXAM_LPOC8 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC1='" & _ExmDTo.PCN_UBUCEXAM_RREC1 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC2='" & _ExmDTo.PCN_UBUCEXAM_RREC2 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC3='" & _ExmDTo.PCN_UBUCEXAM_RREC3 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC4='" & _ExmDTo.PCN_UBUCEXAM_RREC4 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC5='" & _ExmDTo.PCN_UBUCEXAM_RREC5 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC6='" & _ExmDTo.PCN_UBUCEXAM_RREC6 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC7='" & _ExmDTo.PCN_UBUCEXAM_RREC7 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_RREC8='" & _ExmDTo.PCN_UBUCEXAM_RREC8 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC1='" & _ExmDTo.PCN_UBUCEXAM_LREC1 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC2='" & _ExmDTo.PCN_UBUCEXAM_LREC2 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC3='" & _ExmDTo.PCN_UBUCEXAM_LREC3 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC4='" & _ExmDTo.PCN_UBUCEXAM_LREC4 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC5='" & _ExmDTo.PCN_UBUCEXAM_LREC5 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC6='" & _ExmDTo.PCN_UBUCEXAM_LREC6 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC7='" & _ExmDTo.PCN_UBUCEXAM_LREC7 & "' , "
                    mySql = mySql & "  PCN_UBUCEXAM_LREC8='" & _ExmDTo.PCN_UBUCEXAM_LREC8 & "' , "
                    ' The UPALEXAM groups follow the same four eight-column patterns as the
                    ' UBUCEXAM groups above, and each SET item pairs a column with the DTO
                    ' property of the same name.
                    mySql = mySql & "  PCN_UPALEXAM_RPOC1='" & _ExmDTo.PCN_UPALEXAM_RPOC1 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC2='" & _ExmDTo.PCN_UPALEXAM_RPOC2 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC3='" & _ExmDTo.PCN_UPALEXAM_RPOC3 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC4='" & _ExmDTo.PCN_UPALEXAM_RPOC4 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC5='" & _ExmDTo.PCN_UPALEXAM_RPOC5 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC6='" & _ExmDTo.PCN_UPALEXAM_RPOC6 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC7='" & _ExmDTo.PCN_UPALEXAM_RPOC7 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RPOC8='" & _ExmDTo.PCN_UPALEXAM_RPOC8 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC1='" & _ExmDTo.PCN_UPALEXAM_LPOC1 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC2='" & _ExmDTo.PCN_UPALEXAM_LPOC2 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC3='" & _ExmDTo.PCN_UPALEXAM_LPOC3 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC4='" & _ExmDTo.PCN_UPALEXAM_LPOC4 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC5='" & _ExmDTo.PCN_UPALEXAM_LPOC5 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC6='" & _ExmDTo.PCN_UPALEXAM_LPOC6 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC7='" & _ExmDTo.PCN_UPALEXAM_LPOC7 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LPOC8='" & _ExmDTo.PCN_UPALEXAM_LPOC8 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC1='" & _ExmDTo.PCN_UPALEXAM_RREC1 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC2='" & _ExmDTo.PCN_UPALEXAM_RREC2 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC3='" & _ExmDTo.PCN_UPALEXAM_RREC3 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC4='" & _ExmDTo.PCN_UPALEXAM_RREC4 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC5='" & _ExmDTo.PCN_UPALEXAM_RREC5 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC6='" & _ExmDTo.PCN_UPALEXAM_RREC6 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC7='" & _ExmDTo.PCN_UPALEXAM_RREC7 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_RREC8='" & _ExmDTo.PCN_UPALEXAM_RREC8 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC1='" & _ExmDTo.PCN_UPALEXAM_LREC1 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC2='" & _ExmDTo.PCN_UPALEXAM_LREC2 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC3='" & _ExmDTo.PCN_UPALEXAM_LREC3 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC4='" & _ExmDTo.PCN_UPALEXAM_LREC4 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC5='" & _ExmDTo.PCN_UPALEXAM_LREC5 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC6='" & _ExmDTo.PCN_UPALEXAM_LREC6 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC7='" & _ExmDTo.PCN_UPALEXAM_LREC7 & "' , "
                    mySql = mySql & "  PCN_UPALEXAM_LREC8='" & _ExmDTo.PCN_UPALEXAM_LREC8 & "' , "
                    ' The UBUCPALEXAM RMOB and LMOB groups sit between UPALEXAM and LLINGEXAM
                    ' here, matching their place in the INSERT list. In a SET clause the order
                    ' does not affect the result, but keeping the order makes the two branches
                    ' easy to compare.
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB1= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB1 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB2= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB2 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB3= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB3 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB4= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB4 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB5= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB5 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB6= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB6 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB7= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB7 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_RMOB8= '" & _ExmDTo.PCN_UBUCPALEXAM_RMOB8 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB1= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB1 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB2= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB2 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB3= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB3 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB4= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB4 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB5= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB5 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB6= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB6 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB7= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB7 & "', "
                    mySql = mySql & "  PCN_UBUCPALEXAM_LMOB8= '" & _ExmDTo.PCN_UBUCPALEXAM_LMOB8 & "', "
                    ' The lower-jaw groups from here on (LLINGEXAM, LBUCEXAM and the LLINGBUCEXAM
                    ' mobility columns) mirror the upper-jaw groups column for column.
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC1='" & _ExmDTo.PCN_LLINGEXAM_RPOC1 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC2='" & _ExmDTo.PCN_LLINGEXAM_RPOC2 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC3='" & _ExmDTo.PCN_LLINGEXAM_RPOC3 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC4='" & _ExmDTo.PCN_LLINGEXAM_RPOC4 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC5='" & _ExmDTo.PCN_LLINGEXAM_RPOC5 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC6='" & _ExmDTo.PCN_LLINGEXAM_RPOC6 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC7='" & _ExmDTo.PCN_LLINGEXAM_RPOC7 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RPOC8='" & _ExmDTo.PCN_LLINGEXAM_RPOC8 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC1='" & _ExmDTo.PCN_LLINGEXAM_LPOC1 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC2='" & _ExmDTo.PCN_LLINGEXAM_LPOC2 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC3='" & _ExmDTo.PCN_LLINGEXAM_LPOC3 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC4='" & _ExmDTo.PCN_LLINGEXAM_LPOC4 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC5='" & _ExmDTo.PCN_LLINGEXAM_LPOC5 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC6='" & _ExmDTo.PCN_LLINGEXAM_LPOC6 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC7='" & _ExmDTo.PCN_LLINGEXAM_LPOC7 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LPOC8='" & _ExmDTo.PCN_LLINGEXAM_LPOC8 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC1='" & _ExmDTo.PCN_LLINGEXAM_RREC1 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC2='" & _ExmDTo.PCN_LLINGEXAM_RREC2 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC3='" & _ExmDTo.PCN_LLINGEXAM_RREC3 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC4='" & _ExmDTo.PCN_LLINGEXAM_RREC4 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC5='" & _ExmDTo.PCN_LLINGEXAM_RREC5 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC6='" & _ExmDTo.PCN_LLINGEXAM_RREC6 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC7='" & _ExmDTo.PCN_LLINGEXAM_RREC7 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_RREC8='" & _ExmDTo.PCN_LLINGEXAM_RREC8 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC1='" & _ExmDTo.PCN_LLINGEXAM_LREC1 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC2='" & _ExmDTo.PCN_LLINGEXAM_LREC2 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC3='" & _ExmDTo.PCN_LLINGEXAM_LREC3 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC4='" & _ExmDTo.PCN_LLINGEXAM_LREC4 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC5='" & _ExmDTo.PCN_LLINGEXAM_LREC5 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC6='" & _ExmDTo.PCN_LLINGEXAM_LREC6 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC7='" & _ExmDTo.PCN_LLINGEXAM_LREC7 & "' , "
                    mySql = mySql & "  PCN_LLINGEXAM_LREC8='" & _ExmDTo.PCN_LLINGEXAM_LREC8 & "' , "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC1='" & _ExmDTo.PCN_LBUCEXAM_RPOC1 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC2='" & _ExmDTo.PCN_LBUCEXAM_RPOC2 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC3='" & _ExmDTo.PCN_LBUCEXAM_RPOC3 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC4='" & _ExmDTo.PCN_LBUCEXAM_RPOC4 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC5='" & _ExmDTo.PCN_LBUCEXAM_RPOC5 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC6='" & _ExmDTo.PCN_LBUCEXAM_RPOC6 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC7='" & _ExmDTo.PCN_LBUCEXAM_RPOC7 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RPOC8='" & _ExmDTo.PCN_LBUCEXAM_RPOC8 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC1='" & _ExmDTo.PCN_LBUCEXAM_LPOC1 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC2='" & _ExmDTo.PCN_LBUCEXAM_LPOC2 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC3='" & _ExmDTo.PCN_LBUCEXAM_LPOC3 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC4='" & _ExmDTo.PCN_LBUCEXAM_LPOC4 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC5='" & _ExmDTo.PCN_LBUCEXAM_LPOC5 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC6='" & _ExmDTo.PCN_LBUCEXAM_LPOC6 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC7='" & _ExmDTo.PCN_LBUCEXAM_LPOC7 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LPOC8='" & _ExmDTo.PCN_LBUCEXAM_LPOC8 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC1='" & _ExmDTo.PCN_LBUCEXAM_RREC1 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC2='" & _ExmDTo.PCN_LBUCEXAM_RREC2 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC3='" & _ExmDTo.PCN_LBUCEXAM_RREC3 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC4='" & _ExmDTo.PCN_LBUCEXAM_RREC4 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC5='" & _ExmDTo.PCN_LBUCEXAM_RREC5 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC6='" & _ExmDTo.PCN_LBUCEXAM_RREC6 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC7='" & _ExmDTo.PCN_LBUCEXAM_RREC7 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_RREC8='" & _ExmDTo.PCN_LBUCEXAM_RREC8 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC1='" & _ExmDTo.PCN_LBUCEXAM_LREC1 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC2='" & _ExmDTo.PCN_LBUCEXAM_LREC2 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC3='" & _ExmDTo.PCN_LBUCEXAM_LREC3 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC4='" & _ExmDTo.PCN_LBUCEXAM_LREC4 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC5='" & _ExmDTo.PCN_LBUCEXAM_LREC5 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC6='" & _ExmDTo.PCN_LBUCEXAM_LREC6 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC7='" & _ExmDTo.PCN_LBUCEXAM_LREC7 & "', "
                    mySql = mySql & "  PCN_LBUCEXAM_LREC8='" & _ExmDTo.PCN_LBUCEXAM_LREC8 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB1= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB1 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB2= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB2 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB3= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB3 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB4= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB4 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB5= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB5 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB6= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB6 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB7= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB7 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_RMOB8= '" & _ExmDTo.PCN_LLINGBUCEXAM_RMOB8 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB1= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB1 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB2= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB2 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB3= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB3 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB4= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB4 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB5= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB5 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB6= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB6 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB7= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB7 & "', "
                    mySql = mySql & "  PCN_LLINGBUCEXAM_LMOB8= '" & _ExmDTo.PCN_LLINGBUCEXAM_LMOB8 & "', "
                    ' The coordinate id is quoted with its single quotes doubled, the same way as
                    ' in the INSERT branch.
                    mySql = mySql & "  PCC_COORDINATEID= '" & Replace(_ExmDTo.PCC_COORDINATEID, "'", "''") & "', "
                    ' POC_MHCODE is overwritten with the session's current "HoCode" on every
                    ' update. A row therefore carries the value from whichever session edited it
                    ' last, not the one that created it.
                    mySql = mySql & "  POC_MHCODE='" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "'"
                    ' GI_SLNO is compared against a quoted literal of the entry's number. If no
                    ' row has that number, the UPDATE changes zero rows without raising an error.
                    ' The count from ExecuteNonQuery is not checked, so the loop moves on and the
                    ' call can still return True.
                    mySql = mySql & " WHERE GI_SLNO='" & _ExmDTo.GISlno & "'"
                End If
                ' Both branches run through the same command inside the transaction, and a
                ' database error on either one goes straight to the Catch block.
                myClypy.CommandText = mySql
                myClypy.ExecuteNonQuery()
            Next

            ' Commit releases the table lock and makes any newly created consultation and all the
            ' inserted or updated rows visible at the same time.
            myTrans.Commit()
            Return True

        Catch ex As Exception

            ' The log entry is built from the declaring type name and method name obtained by
            ' reflection, the exception message and the raw URL of the current request. The same
            ' exception object is passed along with it.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' myTrans is still Nothing when the failure happened before BeginTransaction, for
            ' example in the visit check or while opening the connection; in that case there is
            ' nothing to roll back. Rolling back also releases the exclusive table lock taken
            ' above.
            If myTrans IsNot Nothing Then
                If myTrans IsNot Nothing Then myTrans.Rollback()
            End If
            ' The caller only learns that the save failed; the details are available only in the
            ' log written above.
            Return False

        Finally
            ' Finally runs after either Return, so the command and connection are released on both
            ' the success path and the failure path. Disposing the connection also closes it.
            myClypy.Dispose()
            myConn.Dispose()
        End Try


    End Function

End Class
