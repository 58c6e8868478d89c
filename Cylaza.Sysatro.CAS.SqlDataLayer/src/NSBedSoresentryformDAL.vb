' Reads and writes bed-sore assessment rows in the BEDSORES table through OleDb, using
' Oracle-style SQL such as nvl, to_char and sysdate. Each public method opens its own connection
' from AppSettings and builds its query with positional ? placeholders. Values are bound through
' AddParameter in the same order as the placeholders, and the command and connection are disposed
' in Finally. SaveBedSoresDetails either inserts a row under a table-wide serial number or updates
' existing rows, all inside one transaction, while the two load methods return DataTables for
' listing and for printing. On any exception each method logs through AppSettings.SaveTextToFile
' with the current web request's URL, then returns Nothing or False instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Public Class NSBedSoresentryformDAL
    Private _appSetting As New AppSettings
    Private _oleDbTrans As OleDbTransaction

    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            value = ""
        End If
        cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, CStr(value))
    End Sub

    ''' <summary>
    ''' Returns the BEDSORES rows for a patient number, optionally narrowed by IP number and serial,
    ''' newest edit first. It adds an EDITDATE column formatted as day/month/year with a 12-hour
    ''' time and AM/PM marker. Each condition and its parameter are appended together, which keeps
    ''' placeholder and parameter order aligned. The IP and serial conditions start with AND, so
    ''' they rely on the PT_NO condition being present before them.
    ''' </summary>
    Public Function LoadBedSoresDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oleDbCon As OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim qry As String = ""
        Dim ds As New DataTable
        Dim rtnTable As DataTable
        oleDbCon = New OleDbConnection
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            oleDbCmd.Connection = oleDbCon

            qry = "SELECT BEDSORES.*, to_char(BEDSORES.BSD_EDDATE,'dd/mm/yyyy hh:mi:ss AM') AS EDITDATE From BEDSORES Where"
            If PtNo <> "" Then
                qry = qry & " PT_NO=? "
                AddParameter(oleDbCmd, PtNo)
            End If
            If IpNo <> "" Then

                qry = qry & " AND IP_NO=? "
                AddParameter(oleDbCmd, IpNo)
            End If
            If slno <> "" Then

                qry = qry & " AND BSN_SLNO =? "
                AddParameter(oleDbCmd, slno)
            End If
            ' Each appended condition ends with a space, which separates it from ORDER BY; a new
            ' condition added without a trailing space would run into this keyword.
            qry = qry & "ORDER BY BEDSORES.BSD_EDDATE DESC"

            oleDbCmd.CommandText = qry
            ' Load copies every row out of the reader, so the returned table stays usable after
            ' the reader, command and connection are disposed.
            Using dr As OleDbDataReader = oleDbCmd.ExecuteReader
                ds.Load(dr)
            End Using
            rtnTable = ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table lets callers tell a failed load from a
            ' patient with no assessments.
            rtnTable = Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCon.Dispose()
        End Try
        Return rtnTable
    End Function


    ''' <summary>
    ''' Saves one bed-sore assessment: mode "S" inserts a new row and mode "E" updates existing
    ''' rows, both within one transaction. Any other mode, including the default empty string, runs
    ''' no statement, commits the empty transaction and returns True. MH_CODE and US_CODE are taken
    ''' from the web session, so a current HttpContext with a session is required. Returns False
    ''' after logging if anything throws.
    ''' </summary>
    Public Function SaveBedSoresDetails(ByVal _BedSoresDto As NSBedSoresentryformDto, Optional ByVal mode As String = "") As Boolean

        Dim objAppSettings As New AppSettings
        Dim oleDbCon As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        ' This local shadows the class field of the same name, so the transaction exists only for
        ' the duration of this call.
        Dim _oleDbTrans As OleDbTransaction
        Dim qry As String = ""
        Dim maxSlNo As String = ""
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            oleDbCmd.Connection = oleDbCon
            ' The transaction must be attached to the command before any statement runs, because
            ' OleDb refuses to execute a command on a connection with a pending local transaction
            ' unless the command carries that transaction.
            _oleDbTrans = oleDbCon.BeginTransaction()
            oleDbCmd.Transaction = _oleDbTrans

            If mode = "S" Then
                'Save Block
                With _BedSoresDto
                    ' The table lock is held until commit or rollback, so only one save at a
                    ' time reads the highest serial and inserts the next one.
                    oleDbCmd.CommandText = "LOCK TABLE BEDSORES IN EXCLUSIVE MODE"
                    oleDbCmd.ExecuteNonQuery()
                    ' nvl turns the NULL maximum of an empty table into 0, so the very first row
                    ' receives serial 1.
                    qry = "Select nvl(max(BSN_SLNO),0) BSNSLNO from BEDSORES "
                    oleDbCmd.CommandText = qry


                    ' ExecuteScalar returns an Object, and the addition relies on VB late
                    ' conversion before the sum is stored as a string. For example, a highest
                    ' serial of 41 gives maxSlNo "42". The maximum is taken over the whole table,
                    ' not per patient, so serials rise in insertion order across all patients.
                    maxSlNo = oleDbCmd.ExecuteScalar + 1
                    ' The column list and the value list are built in parallel. Each ? must be
                    ' followed by its AddParameter call in the same column order, or values land
                    ' in the wrong columns without any error.
                    qry = " INSERT INTO BEDSORES ( "
                    qry = qry & " BSN_SLNO,BSC_DIAGNOSIS,BSC_HISTORYOFPATIENT,BSN_BRADENSCALESCORE,BSC_DAILYSKININSPECTION,BSC_SACRUMRT,BSC_SACRUMLT, "
                    qry = qry & " BSC_TROCHANTERRT,BSC_TROCHANTERLT,BSC_LATERALMALLEOLUSRT,BSC_LATERALMALLEOLUSLT,BSC_ISCHIUMRT,BSC_ISCHIUMLT, "
                    qry = qry & " BSC_ELBOWRT,BSC_ELBOWLT,BSN_LENGTH,BSN_WIDTH,BSC_STAGE1,BSC_STAGE2,BSC_STAGE3,BSC_STAGE4,BSC_DARK,"
                    qry = qry & " BSC_DISCOLORED,BSC_ERYTHEMATOUS,BSC_INTACT,BSC_SWOLLEN,BSC_CHKSKINOTHER,BSC_SKINOTHER,BSC_BEDRIDDEN,BSC_MOVMENTRESTRICTED,"
                    qry = qry & " BSC_URINARYINCONTINENCE,BSC_NUTRITION,BSC_PRONOUNCEBONY,BSC_CHKCONTFACTSOTHER,BSC_CONTFACTSOTHER, "
                    qry = qry & " BSC_POSITIONCHANGING,BSC_PRESSUREREDUCTION,BSC_ANYOTHER,BSC_PATIENTOUTCOME,BSD_EDDATE,BSN_PRESSUREULCER,"
                    qry = qry & " PT_NO,IP_NO,DO_CODE,MH_CODE,US_CODE"
                    qry = qry & " ) VALUES ( "
                    qry = qry & " ? ,"
                    AddParameter(oleDbCmd, maxSlNo)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .Diagnosis)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .HistoryofPatient)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .BradenScore)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .DailySkinInspect)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .SacrumRT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .SacrumLT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .TrochanterRT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .TrochanterLT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .LateralMalleolusRT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .LateralMalleolusLT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .IschiumRT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .IschiumLT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .ElbowRT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .ElbowLT)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .Length)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .Width)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Stage1)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Stage2)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Stage3)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Stage4)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Dark)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Discolored)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Erythematous)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Intact)
                    qry = qry & " ?, "
                    AddParameter(oleDbCmd, .Swollen)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .chkskinother)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .skinother)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .Bedridden)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .MovmentRestriced)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .UrinaryIncontinence)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .Nutrition)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .PronounceBony)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .ChkContFactOther)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .ContFactOther)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .PositionChanging)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .PRD)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .anyother)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .PatientOutcome)
                    ' The edit date comes from the database clock rather than a parameter, so no
                    ' AddParameter call accompanies this slot and the next ? binds to
                    ' BSN_PRESSUREULCER.
                    qry = qry & " sysdate,"
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .Pressureulcer)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .PT_NO)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .IP_NO)
                    qry = qry & " ?,"
                    AddParameter(oleDbCmd, .DoCode)
                    qry = qry & " ?, "
                    ' MH_CODE receives the session value hoCode and US_CODE receives UserCode. A
                    ' missing session key yields Nothing, which AddParameter stores as an empty
                    ' string.
                    AddParameter(oleDbCmd, System.Web.HttpContext.Current.Session("hoCode"))
                    qry = qry & " ? "
                    AddParameter(oleDbCmd, System.Web.HttpContext.Current.Session("UserCode"))
                    qry = qry & ")"
                    oleDbCmd.CommandText = qry
                    oleDbCmd.ExecuteNonQuery()
                End With
            ElseIf mode = "E" Then
                'Edit Block
                With _BedSoresDto
                    ' The SET list repeats the insert's columns except BSN_SLNO, so an edit never
                    ' changes a row's serial. Each group of placeholders is followed by its
                    ' parameters in the same order.
                    qry = " UPDATE  BEDSORES SET BSC_DIAGNOSIS=?, BSC_HISTORYOFPATIENT  = ?, BSN_BRADENSCALESCORE = ?,BSC_DAILYSKININSPECTION=? ,BSC_SACRUMRT=?,BSC_SACRUMLT=?,  "
                    AddParameter(oleDbCmd, .Diagnosis)
                    AddParameter(oleDbCmd, .HistoryofPatient)
                    AddParameter(oleDbCmd, .BradenScore)
                    AddParameter(oleDbCmd, .DailySkinInspect)
                    AddParameter(oleDbCmd, .SacrumRT)
                    AddParameter(oleDbCmd, .SacrumLT)
                    qry = qry & " BSC_TROCHANTERRT=?,BSC_TROCHANTERLT=?,BSC_LATERALMALLEOLUSRT=?,BSC_LATERALMALLEOLUSLT=?,BSC_ISCHIUMRT=?,BSC_ISCHIUMLT=?,   "
                    AddParameter(oleDbCmd, .TrochanterRT)
                    AddParameter(oleDbCmd, .TrochanterLT)
                    AddParameter(oleDbCmd, .LateralMalleolusRT)
                    AddParameter(oleDbCmd, .LateralMalleolusLT)
                    AddParameter(oleDbCmd, .IschiumRT)
                    AddParameter(oleDbCmd, .IschiumLT)
                    qry = qry & " BSC_ELBOWRT=?,BSC_ELBOWLT=?,BSN_LENGTH=?,BSN_WIDTH=?,BSC_STAGE1=?,BSC_STAGE2=?,BSC_STAGE3=?,BSC_STAGE4=?,BSC_DARK=?,"
                    AddParameter(oleDbCmd, .ElbowRT)
                    AddParameter(oleDbCmd, .ElbowLT)
                    AddParameter(oleDbCmd, .Length)
                    AddParameter(oleDbCmd, .Width)
                    AddParameter(oleDbCmd, .Stage1)
                    AddParameter(oleDbCmd, .Stage2)
                    AddParameter(oleDbCmd, .Stage3)
                    AddParameter(oleDbCmd, .Stage4)
                    AddParameter(oleDbCmd, .Dark)
                    qry = qry & " BSC_DISCOLORED=?,BSC_ERYTHEMATOUS=?,BSC_INTACT=?,BSC_SWOLLEN=?,BSC_CHKSKINOTHER=?,BSC_SKINOTHER=?,BSC_BEDRIDDEN=?,BSC_MOVMENTRESTRICTED=?,"
                    AddParameter(oleDbCmd, .Discolored)
                    AddParameter(oleDbCmd, .Erythematous)
                    AddParameter(oleDbCmd, .Intact)
                    AddParameter(oleDbCmd, .Swollen)
                    AddParameter(oleDbCmd, .chkskinother)
                    AddParameter(oleDbCmd, .skinother)
                    AddParameter(oleDbCmd, .Bedridden)
                    AddParameter(oleDbCmd, .MovmentRestriced)
                    qry = qry & " BSC_URINARYINCONTINENCE=?,BSC_NUTRITION=?,BSC_PRONOUNCEBONY=?,BSC_CHKCONTFACTSOTHER=?,BSC_CONTFACTSOTHER=?, "
                    AddParameter(oleDbCmd, .UrinaryIncontinence)
                    AddParameter(oleDbCmd, .Nutrition)
                    AddParameter(oleDbCmd, .PronounceBony)
                    AddParameter(oleDbCmd, .ChkContFactOther)
                    AddParameter(oleDbCmd, .ContFactOther)
                    qry = qry & " BSC_POSITIONCHANGING=?,BSC_PRESSUREREDUCTION=?,BSC_ANYOTHER=?,BSC_PATIENTOUTCOME=?,BSD_EDDATE=sysdate,"
                    AddParameter(oleDbCmd, .PositionChanging)
                    AddParameter(oleDbCmd, .PRD)
                    AddParameter(oleDbCmd, .anyother)
                    AddParameter(oleDbCmd, .PatientOutcome)
                    qry = qry & " BSN_PRESSUREULCER=?,PT_NO=?,IP_NO=?,DO_CODE=?,MH_CODE=?,US_CODE=?"
                    AddParameter(oleDbCmd, .Pressureulcer)
                    AddParameter(oleDbCmd, .PT_NO)
                    AddParameter(oleDbCmd, .IP_NO)
                    AddParameter(oleDbCmd, .DoCode)
                    AddParameter(oleDbCmd, System.Web.HttpContext.Current.Session("hoCode"))
                    AddParameter(oleDbCmd, System.Web.HttpContext.Current.Session("UserCode"))
                    ' The WHERE parameters must come after all SET parameters because OleDb binds
                    ' by position. PT_NO and IP_NO are bound again from the same DTO values, so
                    ' the SET clause writes back the very keys it matches on.
                    qry = qry & " WHERE "
                    qry = qry & "  PT_NO=? AND IP_NO=?  "
                    AddParameter(oleDbCmd, .PT_NO)
                    AddParameter(oleDbCmd, .IP_NO)
                    ' With slno empty, every row matching the patient, the IP number and, if
                    ' given, the doctor code is overwritten. For example, three stored assessments
                    ' for that admission would all receive these values.
                    If Not .DoCode = "" Then
                        qry = qry & "AND  DO_CODE=? "
                        AddParameter(oleDbCmd, .DoCode)
                    End If
                    If Not .slno = "" Then
                        qry = qry & "AND  BSN_SLNO=? "
                        AddParameter(oleDbCmd, .slno)
                    End If
                    oleDbCmd.CommandText = qry
                    oleDbCmd.ExecuteNonQuery()
                End With

            End If
            ' Committing also releases the exclusive table lock taken in the save block, letting
            ' the next save read the highest serial.
            _oleDbTrans.Commit()
            oleDbCon.Close()
            Return True
        Catch ex As Exception
            ' If the failure happened before BeginTransaction, for example while opening the
            ' connection, the variable is still Nothing and there is nothing to roll back.
            If _oleDbTrans IsNot Nothing Then
                If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the data for printing a single assessment. That is the row with the given serial or,
    ''' when slno is empty, the row carrying the highest serial recorded for the patient and IP
    ''' number. Unlike LoadBedSoresDetails, it adds no formatted edit date and no ordering, and it
    ''' always binds both PtNo and IpNo.
    ''' </summary>
    Public Function LoadBedSoresDetailsforPrint(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oleDbCon As OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim qry As String = ""
        Dim ds As New DataTable
        Dim rtnTable As DataTable
        oleDbCon = New OleDbConnection
        Try
            oleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            oleDbCon.Open()
            oleDbCmd.Connection = oleDbCon


            If Not slno = "" Then
                qry = "SELECT * From BEDSORES Where   "

                qry = qry & " PT_NO=? "
                AddParameter(oleDbCmd, PtNo)

                qry = qry & " AND IP_NO=? "
                AddParameter(oleDbCmd, IpNo)

                qry = qry & " AND BSN_SLNO =? "
                AddParameter(oleDbCmd, slno)
            Else
                ' SaveBedSoresDetails hands out serials as the table-wide maximum plus one, so the
                ' highest serial for this patient and IP number belongs to their latest inserted
                ' assessment. For example, rows with serials 3, 17 and 42 yield only row 42. With
                ' no matching rows the subquery gives NULL, the comparison matches nothing, and an
                ' empty table is returned.
                qry = "SELECT * From BEDSORES Where BSN_SLNO =(SELECT MAX(BSN_SLNO) slno from BEDSORES where  "
                qry = qry & " PT_NO=? "
                AddParameter(oleDbCmd, PtNo)

                qry = qry & " AND IP_NO=?"
                AddParameter(oleDbCmd, IpNo)
                qry = qry & ")"
            End If

            oleDbCmd.CommandText = qry
            Using dr As OleDbDataReader = oleDbCmd.ExecuteReader
                ds.Load(dr)
            End Using
            rtnTable = ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            rtnTable = Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCon.Dispose()
        End Try
        Return rtnTable
    End Function

End Class
