' Reverts an operating-theatre booking by one workflow step, writes an audit record of the change,
' and looks up a surgery's price. Each revert function opens its own OleDb connection and
' transaction. It reads the booking joined to its patient under the session's hospital code,
' clears the timestamp and user of the step being undone, then inserts an APPLOG row holding the
' earlier values and the reason. It commits only after both writes succeed. The in-theatre revert
' finds the latest recorded stage and moves the display status back one step, while the reception
' revert clears the arrival itself. Both read HoCode and UserCode from the current HTTP session,
' so they need a live request, and the price lookup sums scheme amounts, falling back to base
' amounts, with optional SC_CODE and RC_CODE filters.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreLayer

Partial Public Class TheaterDAL


''' <summary>
''' Returns the string "success" after committing both writes, or Boolean False after rolling back
''' when any step throws; the Object return type lets callers receive either. TbSlno, PtNo and the
''' session's HoCode must together match a booking, and the update and log then act on that one
''' serial number.
''' </summary>
Public Function SaveRevertReason_InsideTheatre(ByVal PtNo As String, ByVal RevertReason As String, ByVal TbSlno As String, ByVal appName As String, ByVal OsUser As String, ByVal MachineName As String) As Object
        Dim objTheatre As New AppSettings
        Dim ODA As OleDbDataAdapter
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strQuery, strResult, User As String
        Dim tranSactions As OleDbTransaction
        Dim intI As Int32
        Dim fromStatus As String
        Dim ArrivedUser, retrunUser As Object
        Dim ArrivedDt As Object
        strResult = ""
        User = ""
        Dim DTTB As New DataTable

        ' The connection and transaction start before the Try, so a failure to open reaches the
        ' caller without being logged or rolled back; every command below shares this one
        ' transaction.
        oCon.ConnectionString = objTheatre.GetConnectionString()
        oCon.Open()
        oCmd.Connection = oCon
        tranSactions = oCon.BeginTransaction()
        oCmd.Transaction = tranSactions

        Try
            Dim dt As New DataTable

            strQuery = "SELECT TB_SLNO, "
            strQuery += "  P.PTC_PTNAME ptname, "
            strQuery += "  NVL(SUBSTR(P.FIRSTNAME, 1, 1) "
            strQuery += "  ||SUBSTR(P.MIDDLENAME, 1, 1) "
            ' SHORTNAME joins the first letters of the first, middle and last names; if that
            ' yields NULL it falls back to the full name in initial caps with lowercase letters
            ' and spaces removed, so "ab cd" becomes "Ab Cd" and then "AC".
            strQuery += "  ||SUBSTR(P.LASTNAME, 1, 1),REGEXP_REPLACE(INITCAP(P.PTC_PTNAME),'([[:lower:]]| )')) SHORTNAME, "
            strQuery += "  T.PT_NO , "
            strQuery += "  T.TH_CODE, "
            strQuery += "  T.DO_CODE, "
            strQuery += "  T.IP_NO, "
            strQuery += "  tbd_arrivedon, "
            strQuery += "  tbc_arrivedby, "
            strQuery += "  tbc_shtname, "
            strQuery += "  TBD_PREOPENTRY, "
            strQuery += "  TBC_PREOPBY, "
            strQuery += "  TBD_ANAESTARTEDON, "
            strQuery += "  TBC_ANAESTARTEDBY, "
            strQuery += "  TBD_SURGSTARTEDON, "
            strQuery += "  TBC_SURGSTARTEDBY, "
            strQuery += "  TBD_SURGCOMPLETEDON, "
            strQuery += "  TBC_SURGCOMPLETEDBY, "
            strQuery += "  TBD_POSTOPENTRY, "
            strQuery += "  TBC_POSTOPUSBY, "
            strQuery += "  TBD_FULLYANAESON, "
            strQuery += "  TBC_FULLYANAESBY, "
            strQuery += "  TBD_EXITEDON, "
            strQuery += "  TBC_EXITEDBY, "
            strQuery += "  TD_CODE "
            strQuery += "FROM theatbook T, "
            strQuery += "  PATIENT P "
            strQuery += " WHERE TB_SLNO    = ?"
            strQuery += " AND T.Pt_No= ?"
            strQuery += " AND P.PT_NO    =T.Pt_No "
            strQuery += " AND T.Tbc_Mhcode        = ?"


            ' OleDb binds "?" markers by position, so the three values must be added in the order
            ' TB_SLNO, Pt_No, Tbc_Mhcode; null arguments are sent as empty strings.
            oCmd.CommandText = strQuery
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(TbSlno, ""))
            oCmd.Parameters.AddWithValue("?", If(PtNo, ""))
            oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' The reader is fully loaded into DTTB and disposed before the same command object is
            ' reused for the update and the insert.
            Using ODR = oCmd.ExecuteReader()
                DTTB.Load(ODR)
            End Using
            fromStatus = ""
            If DTTB.Rows.Count > 0 Then

                ' The checks run from the last stage backwards, so the furthest stage that has a
                ' timestamp is the one reverted. For example, a row with TBD_SURGSTARTEDON set but
                ' SURGCOMPLETEDON, POSTOPENTRY, FULLYANAESON and EXITEDON all null lands in
                ' SURGSTART. ArrivedUser and ArrivedDt keep that stage's user and time for the
                ' audit row.
                If IsDBNull(DTTB.Rows(0)("TBD_EXITEDON")) = False Then
                    fromStatus = "PATIENTOUT"
                    If IsDBNull(DTTB.Rows(0)("TBC_EXITEDBY")) = False Then
                        ArrivedUser = DTTB.Rows(0)("TBC_EXITEDBY").ToString
                    End If
                    If IsDBNull(DTTB.Rows(0)("TBD_EXITEDON")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_EXITEDON")
                    End If
                ElseIf IsDBNull(DTTB.Rows(0)("TBD_FULLYANAESON")) = False Then
                    fromStatus = "ANESTHESIAEND"
                    If IsDBNull(DTTB.Rows(0)("TBC_FULLYANAESBY")) = False Then
                        ArrivedUser = DTTB.Rows(0)("TBC_FULLYANAESBY").ToString
                    End If
                    If IsDBNull(DTTB.Rows(0)("TBD_FULLYANAESON")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_FULLYANAESON")
                    End If
                ElseIf IsDBNull(DTTB.Rows(0)("tbd_postopentry")) = False Then
                    fromStatus = "POSTOP"
                    If IsDBNull(DTTB.Rows(0)("TBC_POSTOPUSBY")) = False Then
                        ArrivedUser = DTTB.Rows(0)("TBC_POSTOPUSBY").ToString
                    End If
                    If IsDBNull(DTTB.Rows(0)("TBD_POSTOPENTRY")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_POSTOPENTRY")
                    End If
                ElseIf IsDBNull(DTTB.Rows(0)("TBD_SURGCOMPLETEDON")) = False Then
                    fromStatus = "SURGCOMPLETE"
                    If IsDBNull(DTTB.Rows(0)("TBC_SURGCOMPLETEDBY")) = False Then
                        ArrivedUser = DTTB.Rows(0)("TBC_SURGCOMPLETEDBY").ToString
                    End If
                    If IsDBNull(DTTB.Rows(0)("TBD_SURGCOMPLETEDON")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_SURGCOMPLETEDON")
                    End If
                ElseIf IsDBNull(DTTB.Rows(0)("TBD_SURGSTARTEDON")) = False Then
                    fromStatus = "SURGSTART"
                    If IsDBNull(DTTB.Rows(0)("TBC_SURGSTARTEDBY")) = False Then
                        ArrivedUser = DTTB.Rows(0)("TBC_SURGSTARTEDBY").ToString
                    End If
                    If IsDBNull(DTTB.Rows(0)("TBD_SURGSTARTEDON")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_SURGSTARTEDON")
                    End If
                ElseIf IsDBNull(DTTB.Rows(0)("TBD_ANAESTARTEDON")) = False Then
                    fromStatus = "ANAESTART"
                    If IsDBNull(DTTB.Rows(0)("TBC_ANAESTARTEDBY")) = False Then
                        ' In this branch and in PREOP, the user is kept as the raw field value and
                        ' the time as text; both are later concatenated into APC_BEFORE, and the
                        ' time is parsed back with CDate.
                        ArrivedUser = DTTB.Rows(0)("TBC_ANAESTARTEDBY")
                    End If


                    If IsDBNull(DTTB.Rows(0)("TBD_ANAESTARTEDON")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_ANAESTARTEDON").ToString
                    End If
                Else
                    ' PREOP is the fallback when no later stage is stamped, so it is chosen even
                    ' when TBD_PREOPENTRY itself is null, and in that case ArrivedDt stays unset.
                    fromStatus = "PREOP"
                    If IsDBNull(DTTB.Rows(0)("TBC_PREOPBY")) = False Then
                        ArrivedUser = DTTB.Rows(0)("TBC_PREOPBY")
                    End If


                    If IsDBNull(DTTB.Rows(0)("TBD_PREOPENTRY")) = False Then
                        ArrivedDt = DTTB.Rows(0)("TBD_PREOPENTRY").ToString
                    End If

                End If
            End If

            ' Each branch clears the reverted stage's timestamp and user (Oracle stores '' as
            ' NULL) and sets TD_CODE to the status one step earlier. That status is found in
            ' THDISPLAYSTATUS by uppercasing TDC_DESC and stripping spaces, so a description
            ' "Anesthesia Start" matches 'ANESTHESIASTART'. If no description matches, the
            ' subquery gives NULL and TD_CODE is cleared; more than one match makes the update
            ' throw and the whole revert roll back.
            If fromStatus = "PATIENTOUT" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_EXITEDON= '', "
                strQuery += " TBC_EXITEDBY    = '',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'ANESTHESIAEND' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"

            ElseIf fromStatus = "ANESTHESIAEND" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_FULLYANAESON= '', "
                strQuery += " TBC_FULLYANAESBY    = '',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'POSTOP' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"


            ElseIf fromStatus = "POSTOP" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_POSTOPENTRY= '', "
                strQuery += " TBC_POSTOPUSBY    = '',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'SURGERYEND' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"

            ElseIf fromStatus = "SURGCOMPLETE" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_SURGCOMPLETEDON= '', "
                strQuery += " TBC_SURGCOMPLETEDBY    = '',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'SURGERYSTART' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"

            ElseIf fromStatus = "SURGSTART" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_SURGSTARTEDON= '', "
                strQuery += " TBC_SURGSTARTEDBY    = '',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'ANESTHESIASTART' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"

            ElseIf fromStatus = "ANAESTART" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_ANAESTARTEDON= '', "
                strQuery += " TBC_ANAESTARTEDBY    ='',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'PREOP' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"


            ElseIf fromStatus = "PREOP" Then
                strQuery = ""
                strQuery = " update theatbook set TBD_PREOPENTRY= '', "
                strQuery += " TBC_PREOPBY    = '',"
                strQuery += "  TD_CODE  = (SELECT TD_CODE "
                strQuery += "  FROM THDISPLAYSTATUS "
                strQuery += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'IN' "
                strQuery += "  ) "
                strQuery += " where tb_slno    = ?"


            End If
            ' Only TB_SLNO filters the update, since the earlier select already tied that serial
            ' to the patient and the session's hospital code.
            oCmd.CommandText = strQuery
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(TbSlno, ""))
            oCmd.ExecuteNonQuery()

            strQuery = ""
            ' The audit row fixes module 'TH', type 'REVERT STATUS' and action 'C', with SYSDATE
            ' as the log time. The twelve "?" markers are filled in column order by the twelve
            ' parameters that follow.
            strQuery = " INSERT INTO APPLOG (APC_MODULE, "
            strQuery += "                    APD_DATE, "
            strQuery += "                    APC_DOCNO, "
            strQuery += "                    APD_DOCDATE, "
            strQuery += "                    APC_TYPE, "
            strQuery += "                    APC_BEFORE, "
            strQuery += "                    APC_ACTION, "
            strQuery += "                    APC_AFTER, "
            strQuery += "                    PT_NO, "
            strQuery += "                    US_CODE, "
            strQuery += "                    APC_REASON, "
            strQuery += "                    CREATED_US_CODE, "
            strQuery += "                    APC_MHCODE, "
            strQuery += "                    APC_MACHINE, "
            strQuery += "                    APC_OSUSER, "
            strQuery += "                    APC_MODULEFROM) "
            strQuery += "     VALUES ('TH', "
            strQuery += "             SYSDATE, "
            strQuery += "             ?, "
            strQuery += "             TO_DATE (?, 'dd/MM/yyyy HH12:MI:SS AM'), "
            strQuery += "             'REVERT STATUS', "
            strQuery += "             ?, "
            strQuery += "             'C', "
            strQuery += "            ?,"
            strQuery += "             ?, "
            strQuery += "             ?, "
            strQuery += "             ?, "
            strQuery += "             ?, "
            strQuery += "             ?, "
            strQuery += "             ?, "
            strQuery += "             ?, "
            strQuery += "             ?) "
            oCmd.CommandText = strQuery
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(TbSlno, ""))
            ' APD_DOCDATE is the reverted stage's time. ArrivedDt goes through CDate and is passed
            ' to GetDateString with the pattern dd/MM/yyyy hh:mm:ss tt, whose 12-hour clock and
            ' AM/PM marker line up with the TO_DATE mask HH12:MI:SS AM. A time of 14:07:09 is
            ' written as 02:07:09 PM and read back as 14:07:09.
            oCmd.Parameters.AddWithValue("?", New ClassDbFunctions().GetDateString(CDate(ArrivedDt), "dd/MM/yyyy hh:mm:ss tt"))
            ' APC_BEFORE keeps the values being cleared, as "ArrivedDt : <time> ArrivedUser :
            ' <user>", and APC_AFTER names the session user who made the revert.
            oCmd.Parameters.AddWithValue("?", "ArrivedDt : " & ArrivedDt & " ArrivedUser : " & ArrivedUser)
            oCmd.Parameters.AddWithValue("?", "RevertedUser :" & HttpContext.Current.Session("UserCode"))
            ' PT_NO comes from the fetched row rather than the PtNo argument. UserCode fills both
            ' US_CODE and CREATED_US_CODE, and HoCode fills APC_MHCODE.
            oCmd.Parameters.AddWithValue("?", Convert.ToString(DTTB.Rows(0)("PT_NO")))
            oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            oCmd.Parameters.AddWithValue("?", If(RevertReason, ""))
            oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            oCmd.Parameters.AddWithValue("?", If(MachineName, ""))
            oCmd.Parameters.AddWithValue("?", If(OsUser, ""))
            oCmd.Parameters.AddWithValue("?", If(appName, ""))
            intI = oCmd.ExecuteNonQuery()

            ' The commit comes only after the update and the log insert both succeed, so the
            ' booking change and its audit row are saved together or not at all.
            strResult = "success"
            tranSactions.Commit()
            oCon.Close()
            Return strResult
        Catch ex As Exception
            ' Rollback undoes the status update if the insert failed. The error is logged with
            ' class, method, message and request URL, and the caller gets Boolean False instead of
            ' "success".
            tranSactions.Rollback()

            objTheatre.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposal runs on every path, including after the explicit Close on success.
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Undoes a booking's arrival: it clears the arrival time and user and blanks TD_CODE, then
    ''' writes the same kind of APPLOG row. It returns "success" when a matching booking was found
    ''' and updated. When no booking matched, it commits with nothing written and returns an empty
    ''' string. On error it returns Boolean False.
    ''' </summary>
    Public Function SaveRevertReason_ReceptionTheatre(ByVal PtNo As String, ByVal RevertReason As String, ByVal TbSlno As String, ByVal appName As String, ByVal OsUser As String, ByVal MachineName As String) As Object
        Dim objTheatre As New AppSettings
        Dim ODA As OleDbDataAdapter
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strQuery, strResult, User As String
        Dim tranSactions As OleDbTransaction
        Dim intI As Int32
        Dim fromStatus As String
        Dim ArrivedUser, retrunUser As Object
        Dim ArrivedDt As Object
        strResult = ""
        User = ""
        Dim DTTB As New DataTable

        oCon.ConnectionString = objTheatre.GetConnectionString()
        oCon.Open()
        oCmd.Connection = oCon
        tranSactions = oCon.BeginTransaction()
        oCmd.Transaction = tranSactions

        Try
            Dim dt As New DataTable

            ' This select needs only the arrival columns, and it uses the same three positional
            ' parameters as the in-theatre revert to identify the booking.
            strQuery = "SELECT TB_SLNO, "
            strQuery += "  P.PTC_PTNAME ptname, "
            strQuery += "  NVL(SUBSTR(P.FIRSTNAME, 1, 1) "
            strQuery += "  ||SUBSTR(P.MIDDLENAME, 1, 1) "
            strQuery += "  ||SUBSTR(P.LASTNAME, 1, 1),REGEXP_REPLACE(INITCAP(P.PTC_PTNAME),'([[:lower:]]| )')) SHORTNAME, "
            strQuery += "  T.PT_NO , "
            strQuery += "  T.TH_CODE, "
            strQuery += "  T.DO_CODE, "
            strQuery += "  T.IP_NO, "
            strQuery += "  tbd_arrivedon, "
            strQuery += "  tbc_arrivedby, "
            strQuery += "  tbc_shtname, "
            strQuery += "  TD_CODE "
            strQuery += "FROM theatbook T, "
            strQuery += "  PATIENT P "
            strQuery += " WHERE TB_SLNO    = ?"
            strQuery += " AND T.Pt_No= ?"
            strQuery += " AND P.PT_NO    =T.Pt_No "
            strQuery += " AND T.Tbc_Mhcode        = ?"


            oCmd.CommandText = strQuery
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(TbSlno, ""))
            oCmd.Parameters.AddWithValue("?", If(PtNo, ""))
            oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Using ODR = oCmd.ExecuteReader()
                DTTB.Load(ODR)
            End Using
            fromStatus = ""
            If DTTB.Rows.Count > 0 Then

                ' The arrival values are captured only if the booking had arrived, but once a row
                ' exists the update and the log insert below run either way.
                If IsDBNull(DTTB.Rows(0)("tbd_arrivedon")) = False Then
                    If IsDBNull(DTTB.Rows(0)("tbc_arrivedby")) = False Then
                        ArrivedUser = DTTB.Rows(0)("tbc_arrivedby").ToString
                    End If
                    If IsDBNull(DTTB.Rows(0)("tbd_arrivedon")) = False Then
                        ArrivedDt = DTTB.Rows(0)("tbd_arrivedon")
                    End If
                End If
                ' TD_CODE is set to '' here, so the booking is left with no display status at all
                ' rather than an earlier one.
                strQuery = ""
                strQuery = " update theatbook set tbd_arrivedon= '', "
                strQuery += " tbc_arrivedby    = '',"
                strQuery += "  TD_CODE  = ''"
                strQuery += " where tb_slno    = ?"
                oCmd.CommandText = strQuery
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(TbSlno, ""))
                oCmd.ExecuteNonQuery()
                strQuery = ""
                strQuery = " INSERT INTO APPLOG (APC_MODULE, "
                strQuery += "                    APD_DATE, "
                strQuery += "                    APC_DOCNO, "
                strQuery += "                    APD_DOCDATE, "
                strQuery += "                    APC_TYPE, "
                strQuery += "                    APC_BEFORE, "
                strQuery += "                    APC_ACTION, "
                strQuery += "                    APC_AFTER, "
                strQuery += "                    PT_NO, "
                strQuery += "                    US_CODE, "
                strQuery += "                    APC_REASON, "
                strQuery += "                    CREATED_US_CODE, "
                strQuery += "                    APC_MHCODE, "
                strQuery += "                    APC_MACHINE, "
                strQuery += "                    APC_OSUSER, "
                strQuery += "                    APC_MODULEFROM) "
                strQuery += "     VALUES ('TH', "
                strQuery += "             SYSDATE, "
                strQuery += "             ?, "
                strQuery += "             TO_DATE (?, 'dd/MM/yyyy HH12:MI:SS AM'), "
                strQuery += "             'REVERT STATUS', "
                strQuery += "             ?, "
                strQuery += "             'C', "
                strQuery += "            ?,"
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?) "
                oCmd.CommandText = strQuery
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(TbSlno, ""))
                ' The date works as in the in-theatre revert: the arrival time is sent as a
                ' 12-hour string that the TO_DATE mask parses back.
                oCmd.Parameters.AddWithValue("?", New ClassDbFunctions().GetDateString(CDate(ArrivedDt), "dd/MM/yyyy hh:mm:ss tt"))
                oCmd.Parameters.AddWithValue("?", "ArrivedDt : " & ArrivedDt & " ArrivedUser : " & ArrivedUser)
                oCmd.Parameters.AddWithValue("?", "RevertedUser :" & HttpContext.Current.Session("UserCode"))
                oCmd.Parameters.AddWithValue("?", Convert.ToString(DTTB.Rows(0)("PT_NO")))
                oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                oCmd.Parameters.AddWithValue("?", If(RevertReason, ""))
                oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                oCmd.Parameters.AddWithValue("?", If(MachineName, ""))
                oCmd.Parameters.AddWithValue("?", If(OsUser, ""))
                oCmd.Parameters.AddWithValue("?", If(appName, ""))
                intI = oCmd.ExecuteNonQuery()

                strResult = "success"
            End If
            ' When no row matched, this point is reached with strResult still empty, and the
            ' commit has no changes to save.
            tranSactions.Commit()
            oCon.Close()
            Return strResult
        Catch ex As Exception
            tranSactions.Rollback()

            objTheatre.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the total price for a surgery code under a hospital code, preferring scheme amounts
    ''' over base amounts. On any error it logs the exception and returns 0.
    ''' </summary>
    Public Function GetSurgeryRate(ByVal hocode As String, ByVal surcode As String, ByVal sccode As String, ByVal rccode As String) As Decimal
        Dim objTheatre As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strQuery, User As String
        Dim intI As Int32 = 0

        Dim tranSactions As OleDbTransaction
        strQuery = ""
        Try
            oCon.ConnectionString = objTheatre.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            ' A transaction wraps this single read and is committed after the scalar is read.
            ' Because opening happens inside the Try here, the catch rolls back only if the
            ' transaction was started.
            tranSactions = oCon.BeginTransaction()
            oCmd.Transaction = tranSactions

            ' For each SUROPERATION row, the DECODE takes the scheme amount when it is non-zero
            ' and otherwise the base amount, treating NULL as 0. The outer NVL turns an empty sum
            ' into 0. For example, a base of 1500 with no scheme row gives 1500, while a scheme
            ' amount of 1200 over that base gives 1200.
            strQuery = "SELECT NVL ( sum( DECODE (NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0), 0, NVL (SUROPERATION.SRN_AMOUNT, 0), NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0))), 0) SRN_AMOUNT "
            strQuery += "   FROM SUROPERATION, SUROPERATIONSCHEME  "
            ' The (+) marks make SUROPERATIONSCHEME optional, so surgeries with no scheme row
            ' still count at their base amount.
            strQuery += "   WHERE SUROPERATION.SR_CODE        = SUROPERATIONSCHEME.SR_CODE(+) "
            strQuery += "   AND SUROPERATION.RC_CODE          = SUROPERATIONSCHEME.RC_CODE(+) "
            strQuery += "   AND SUROPERATION.SR_CODE          = ? AND SUROPERATION.SRC_MHCODE = ? "
            ' Parameters are added in the same order as their markers appear: surcode, then
            ' hocode, then the optional sccode and rccode clauses.
            oCmd.Parameters.AddWithValue("?", If(surcode, ""))
            oCmd.Parameters.AddWithValue("?", If(hocode, ""))
            ' In Visual Basic a Nothing string compares equal to "", so a null sccode or rccode
            ' skips its filter. The scheme filter also carries (+), so it narrows which scheme
            ' rows join without dropping surgeries that lack that scheme.
            If sccode <> "" Then
                strQuery += " and SUROPERATIONSCHEME.SC_CODE(+) = ?"
                oCmd.Parameters.AddWithValue("?", sccode)
            End If
            If rccode <> "" Then
                strQuery += " and  SUROPERATION.RC_CODE = ?"
                oCmd.Parameters.AddWithValue("?", rccode)
            End If

            oCmd.CommandText = strQuery
            ' ExecuteScalar returns the single SRN_AMOUNT value as Object, and that value is
            ' converted to Decimal on return.
            Dim results As Object = oCmd.ExecuteScalar()

            tranSactions.Commit()
            oCon.Close()
            Return results
        Catch ex As Exception
            If tranSactions IsNot Nothing Then tranSactions.Rollback()
            ' The log line records the class, method, message and request URL, then the function
            ' returns 0D, the same value as a surgery with no amounts.
            objTheatre.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return 0D
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
