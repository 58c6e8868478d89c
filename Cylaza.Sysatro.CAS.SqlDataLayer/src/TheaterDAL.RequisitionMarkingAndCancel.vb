' Reads and updates theatre booking and procedure requisition rows through OleDb, using
' Oracle-style SQL (NVL, DECODE and (+) outer joins). Each method opens its own connection from
' AppSettings.GetConnectionString and fills positional ? placeholders in the order they appear in
' the SQL text. When a call fails inside its Try, the exception is logged through
' AppSettings.SaveTextToFile together with the current web request's URL, and the method returns
' Nothing or False. The two writers run inside a transaction: marking applies every item or none,
' and cancelling commits the flag only together with its APPLOG audit row.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.CoreRules
Imports System.Data.OleDb
Partial Public Class TheaterDAL


#Region " Get Other Booking Info Details on the selected code "

    ''' <summary>
    ''' Returns the room category description and the surgery plan type for one booking serial. The
    ''' (+) makes ROOMCATEGORY the optional side, so a surgery row with no matching category still
    ''' comes back with RCC_DESC null. DECODE maps 'E' to Elective and 'M' to Emergency, and any
    ''' other code to null.
    ''' </summary>
    Public Function GetOtherBookingInfoDetails(ByVal tbslno As String) As DataTable


        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        Dim sSql As String = ""


        cmd = New OleDb.OleDbCommand

        Try


            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSql = " SELECT ROOMCATEGORY.RCC_DESC , "
            sSql += "DECODE (PATSURGERY.SRC_SURGPLANTYPE, "
            sSql += "'E', 'Elective', "
            sSql += "'M', 'Emergency') "
            sSql += "SRC_SURGPLANTYPE "
            sSql += "FROM PATSURGERY, ROOMCATEGORY "
            sSql += "WHERE ROOMCATEGORY.RC_CODE(+)=PATSURGERY.RC_CODE "
            sSql += "AND PATSURGERY.TB_SLNO = ?"

            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            ' OleDb binds parameters by position, so the name is only a label. A Nothing serial is
            ' sent as "" instead of failing.
            cmd.Parameters.AddWithValue("TB_SLNO", If(tbslno, ""))
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            ' The Finally block closes the connection again, and closing a connection that is
            ' already closed does nothing.
            con.Close()

            Return dt

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
            appset = Nothing
        End Try
    End Function

#End Region


#Region " GetSurgeonNames "

    ''' <summary>
    ''' Declared without a return type, so it returns Object: the joined chief-surgeon text for the
    ''' booking ('CHEIFSURG' resource rows), or Nothing on error.
    ''' </summary>
    Public Function GetSurgeonNames(ByVal tbslno As String, ByVal MHCode As String)
        Dim appset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection

        Dim sSql As String = ""
        Dim s As New Object
        Dim SurgonName As String = ""

        cmd = New OleDb.OleDbCommand

        Try

            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            cmd.Parameters.Clear()

            ' A missing salutation, whether from the outer join or a null alias, defaults to 'DR'.
            ' Dots are stripped and ". " is appended, so the alias "Dr." gives "Dr. " followed by
            ' DOC_NAME.
            sSql += "SELECT (REPLACE(NVL(SALUTATION.SAC_ALIAS,'DR'),'.','')||'. ' || DOC_NAME)  SurgonName "
            sSql += "FROM THEATBOOKRESOURCESDETL, doctor , SALUTATION  "
            sSql += "WHERE DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) and DOCTOR.DO_CODE=THEATBOOKRESOURCESDETL.DO_CODE "
            ' MH_CODE must be added before TB_SLNO because its placeholder comes earlier in the
            ' text. Binding is positional, so swapping the two would mismatch them.
            If Len(MHCode) > 0 Then
                sSql += " and THEATBOOKRESOURCESDETL.MH_CODE = ? "
                cmd.Parameters.AddWithValue("MH_CODE", MHCode)
            End If
            sSql += "AND THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE = 'CHEIFSURG' "
            sSql += "AND THEATBOOKRESOURCESDETL.TB_SLNO = ?"
            cmd.Parameters.AddWithValue("TB_SLNO", Trim(tbslno))

            cmd.CommandText = sSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' Two rows A and B build "1. A, 2. B, ". A single row builds "A, " with no number. No
            ' rows leave the text empty.
            If dt.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    If dt.Rows.Count > 1 Then
                        SurgonName = SurgonName & (i + 1).ToString() & ". " & (dt.Rows(i).Item("SurgonName").ToString()) & ", "
                    Else
                        SurgonName = SurgonName & dt.Rows(i).Item("SurgonName").ToString() & ", "
                    End If

                Next
            End If

            con.Close()

            ' Trim removes only the final space, so the trailing comma stays, for example "1. A,
            ' 2. B,".
            s = Trim(SurgonName)
            Return s

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
            appset = Nothing
        End Try
    End Function

#End Region

#Region " GetUnmarkedProcedureRequistion "

    ''' <summary>
    ''' Get all the requistioned proceudre list owned by the Patient
    ''' </summary>
    Public Function GetUnmarkedProcedureRequistion(ByVal Counter As String, ByVal PtNo As String, ByVal Outlet As String) As DataTable

        ' Only detail rows with PAC_MARK 'N' are returned, and only when the master is not
        ' cancelled; a null PRC_CANCEL counts as 'N'. The inner joins also drop requisitions that
        ' have no IPADMISS row or no BILLCOUNTER whose OU_CODE equals the master's LB_CODE. With
        ' all three filters empty, every unmarked requisition is returned.
        Dim appset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection

        Dim sSql As String = ""

        cmd = New OleDb.OleDbCommand

        Try

            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            cmd.Parameters.Clear()

            sSql = "SELECT PATPROCDREQMST.PT_NO, BILLCOUNTER.BCC_DESC , PATPROCDREQMST.LB_CODE, "
            sSql += "(SELECT OUTLET.OUC_DESC FROM OUTLET WHERE OUTLET.OU_CODE=PATPROCDREQMST.OU_CODE) OUTLETNAME, "
            ' These scalar subqueries return null when nothing matches, so a missing outlet, bed
            ' or procedure name leaves that column empty instead of dropping the row.
            sSql += "(select BED.BDC_NO from bed where BED.BD_CODE=IPADMISS.BD_CODE) BedNo, "
            sSql += "(SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=PATPROCDREQDET.PD_CODE) Procedure, "
            sSql += "PATPROCDREQMST.PRD_DATE, "
            sSql += "PATPROCDREQMST.OU_CODE, "
            sSql += "PATPROCDREQMST.PRC_PRIORITY, "
            sSql += "IPADMISS.PTC_PTNAME, "
            sSql += "IPADMISS.BD_CODE, "
            sSql += "PATPROCDREQDET.PR_SLNO,    "
            sSql += "PATPROCDREQDET.PD_CODE,    "
            sSql += "PATPROCDREQDET.PRN_QTY,    "
            sSql += "PATPROCDREQDET.PP_CODE,    "
            sSql += "PATPROCDREQDET.PAC_MARK,    "
            sSql += "PATPROCDREQDET.BMC_SLNO,    "
            sSql += "PATPROCDREQDET.MARK_USCODE   "
            sSql += "FROM PATPROCDREQDET,IPADMISS,PATPROCDREQMST,BILLCOUNTER "
            sSql += "WHERE PATPROCDREQMST.IP_NO=IPADMISS.IP_NO  "
            sSql += "AND PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO  "
            sSql += "AND PATPROCDREQDET.PAC_MARK ='N'  "
            sSql += "AND NVL(PATPROCDREQMST.PRC_CANCEL,'N')='N'  "
            sSql += "AND BILLCOUNTER.OU_CODE=PATPROCDREQMST.LB_CODE "

            'fill paramerttes in optional
            If Len(Counter) > 0 Then
                ' The counter is a substring match on an uppercased value, so "main" becomes
                ' "%MAIN%". BCC_DESC itself is not uppercased, so it is compared exactly as
                ' stored.
                sSql += "AND BILLCOUNTER.BCC_DESC like ? "
                cmd.Parameters.AddWithValue("BCC_DESC", "%" & UCase(Counter) & "%")
            End If
            ' Len(Nothing) is 0 in VB, so a Nothing argument also skips its filter.
            If Len(PtNo) > 0 Then
                sSql += "AND PATPROCDREQMST.PT_NO=? "
                cmd.Parameters.AddWithValue("PT_NO", UCase(PtNo))
            End If
            If Len(Outlet) > 0 Then
                sSql += "AND  PATPROCDREQMST.OU_CODE=? "
                cmd.Parameters.AddWithValue("OU_CODE", UCase(Outlet))
            End If

            cmd.CommandText = sSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            con.Close()

            Return dt


        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
            appset = Nothing
        End Try
    End Function

#End Region

#Region " Update Marking of Procedure Requistion "

    ''' <summary>
    ''' Sets PAC_MARK to 'Y' and records the user on the detail row keyed by PR_SLNO and PD_CODE for
    ''' each DTO, all in one transaction. An empty list commits nothing and returns True. The
    ''' connection is opened before the Try, so a failure to open reaches the caller unlogged.
    ''' </summary>
    Public Function MarkProcedureRequistion(ByVal _DtoItemList As List(Of TheatreProcedureRequsitionMarkingDto)) As Boolean
        Dim appset As New AppSettings
        Dim cmd As New OleDbCommand, sSql As String = ""
        Dim Con As New OleDbConnection
        Dim Transaction As OleDbTransaction
        Dim i As Integer = 0


        Con.ConnectionString = appset.GetConnectionString()
        Con.Open()
        cmd.Connection = Con
        Transaction = Con.BeginTransaction
        ' OleDb requires the command to carry the transaction while the connection has a pending
        ' local transaction. Without this, ExecuteNonQuery throws.
        cmd.Transaction = Transaction

        Try

            For Each _dto As TheatreProcedureRequsitionMarkingDto In _DtoItemList

                With _dto
                    sSql = "UPDATE PATPROCDREQDET SET PAC_MARK = 'Y', MARK_USCODE = ? "
                    sSql = sSql & "WHERE PR_SLNO = ? AND PD_CODE = ? "
                    cmd.CommandText = sSql
                    ' One command is reused for every item, so clearing here keeps the previous
                    ' item's three values from piling up ahead of the new placeholders.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("MARK_USCODE", If(.User, ""))
                    cmd.Parameters.AddWithValue("PR_SLNO", If(.Serial, ""))
                    cmd.Parameters.AddWithValue("PD_CODE", If(.Procedure, ""))
                    ' The returned row count is not checked, so an item that matches no detail row
                    ' is skipped without error.
                    cmd.ExecuteNonQuery()
                End With

            Next

            Transaction.Commit()
            Con.Close()
            Return True
        Catch ex As Exception
            ' Rolls back the updates for earlier items in the list as well, so no partial marking
            ' survives.
            Transaction.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

#End Region

#Region " Cancel Booking Sub Appn "

    ''' <summary>
    ''' Cancel the booking, on the given selected value
    ''' </summary>
    Public Function CancelBooking(ByVal BookSlno As String, ByVal Remark As String, ByVal User As String)

        ' Declared without a return type, it returns Object holding True or False. The booking
        ' matches when nvl(TB_SLNOUQ, TB_SLNO) equals BookSlno, which uses TB_SLNOUQ when set and
        ' TB_SLNO otherwise. Every matching row is cancelled, but the log uses only the first row
        ' read back.
        Dim appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Transaction As OleDbTransaction
        Dim sSql As String = ""
        Dim i As Integer = 0

        con.ConnectionString = appset.GetConnectionString()
        con.Open()
        cmd.Connection = con
        Transaction = con.BeginTransaction
        cmd.Transaction = Transaction

        Try

            sSql = "UPDATE THEATBOOK SET TB_CANCEL='Y',TBC_CANREMARKS=?,TBC_CANUSCODE=? WHERE nvl(TB_SLNOUQ,TB_SLNO)=?"
            cmd.CommandText = sSql
            cmd.Parameters.Clear()

            Dim par1 As New OleDbParameter
            ' A Nothing Remark or User throws on Trim inside the Try. The transaction is then
            ' rolled back and False is returned.
            par1.Value = Remark.Trim
            cmd.Parameters.Add(par1)
            cmd.Parameters.AddWithValue("TBC_CANUSCODE", User.Trim)
            ' Example: a row with TB_SLNOUQ null and TB_SLNO 'X' matches 'X'. Once TB_SLNOUQ is
            ' filled, only that value matches.
            cmd.Parameters.AddWithValue("TB_SLNO", If(BookSlno, ""))
            cmd.ExecuteNonQuery()


            'Get from the Appn table to make the log Entry
            Dim dtAppn As New DataTable
            ' The log details are read with the same match as the update. If no row comes back, Rows(0) below throws
            ' and the cancellation is rolled back with the insert.
            sSql = "SELECT TH_CODE,SR_CODE,OT_CODE,TBD_DATE,PT_NO FROM THEATBOOK WHERE nvl(TB_SLNOUQ,TB_SLNO)=? "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("TB_SLNO", If(BookSlno, ""))
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtAppn.Load(dr)
            End Using

            'Log Entry
            sSql = " INSERT INTO APPLOG (APC_MODULE, "
            sSql += "                    APD_DATE, "
            sSql += "                    APC_DOCNO, "
            sSql += "                    APD_DOCDATE, "
            sSql += "                    APC_TYPE, "
            sSql += "                    APC_BEFORE, "
            sSql += "                    APC_ACTION, "
            sSql += "                    APC_AFTER, "
            sSql += "                    PT_NO, "
            sSql += "                    US_CODE, "
            sSql += "                    APC_REASON, "
            sSql += "                    CREATED_US_CODE) "
            sSql += "     VALUES ('TH', "
            sSql += "             SYSDATE, "
            sSql += "             ?, "
            ' TBD_DATE is turned into text and parsed back by to_date, so the .NET format and the
            ' Oracle mask must describe the same layout; change them together. A null TBD_DATE
            ' makes CDate throw, which rolls back the cancellation.
            sSql += "           to_date('" & New ClassDbFunctions().GetDateString(CDate(dtAppn.Rows(0)("TBD_DATE")), "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            sSql += "             'Cancel booking', "
            sSql += "             ?, "
            sSql += "             'C', "
            sSql += "             ?, "
            sSql += "             ?, "
            sSql += "             ?, "
            sSql += "             ?, "
            sSql += "             ?) "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("APC_DOCNO", If(BookSlno, ""))
            ' With TH_CODE 'T1' and OT_CODE 'O2', the before text is " (TH-T1SR-O2)" and the after
            ' text is " (TH-T1TB-O2)".
            cmd.Parameters.AddWithValue("APC_BEFORE", " (TH-" & dtAppn.Rows(0)("TH_CODE") & "SR-" & dtAppn.Rows(0)("OT_CODE") & ")")
            cmd.Parameters.AddWithValue("APC_AFTER", " (TH-" & dtAppn.Rows(0)("TH_CODE") & "TB-" & dtAppn.Rows(0)("OT_CODE") & ")")
            cmd.Parameters.AddWithValue("PT_NO", "" & dtAppn.Rows(0)("PT_NO"))
            ' US_CODE comes from the web session while CREATED_US_CODE comes from the User
            ' argument. Prefixing "" turns a missing session value into "".
            cmd.Parameters.AddWithValue("US_CODE", "" & System.Web.HttpContext.Current.Session("UserCode"))
            cmd.Parameters.AddWithValue("APC_REASON", Remark)
            cmd.Parameters.AddWithValue("CREATED_US_CODE", User)


            cmd.ExecuteNonQuery()

            ' Committing only after the insert makes the cancel flag and its log row succeed or
            ' fail together.
            Transaction.Commit()

            Return True


        Catch ex As Exception
            ' Undoes the cancel flag too when the read-back or the log insert fails.
            Transaction.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

#End Region

End Class
