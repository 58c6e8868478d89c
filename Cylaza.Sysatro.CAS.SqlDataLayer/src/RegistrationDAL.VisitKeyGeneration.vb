' Checks whether an outpatient visit can be created for a patient and doctor, and looks up related
' visit, billing and admission data with OleDb queries on the connection string from AppSettings.
' VisitkeyGeneration reads the OP working date for the session's HoCode and finds an unbilled
' visit on that date. It then asks OPBillDAL whether a consolidated bill is in progress or done,
' and asks CheckVisit about duplicates, before returning a status code or a message.
' CheckVisitDoctorChange gives a status letter for one visit doctor, GetPendingVisitDetails lists
' unbilled visits, and GetBirthEntryRegPtno maps an inpatient number to a patient number. Each
' method opens and disposes its own connection and logs exceptions through
' AppSettings.SaveTextToFile, and most read Session("HoCode"), so they need a current HttpContext.
#Region "Namespaces"

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreLayer

#End Region


Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns one of several results: a blocking message when another machine's consolidated bill
    ''' is in progress or done, "Duplicate visit entry,Cannot Save.", "G" when no unbilled visit
    ''' exists on the working date, "MG" or "CG" from the doctor's bill status, "ADV" when the visit
    ''' has no row for the doctor, "success" when VW_OPPARAM has no row for HoCode, or Nothing after
    ''' a logged exception. vscSlno is ByRef and carries back the visit serial that was found.
    ''' </summary>
    Public Function VisitkeyGeneration(ByVal doCode As String, ByVal ptNo As String, ByVal csCode As String, ByRef vscSlno As String, ByVal machine As String) As String
        '***********************************************************************************
        'Purpose        : To Generate Visit key
        Dim appSettings As New AppSettings
        Dim affectedVisit As Integer
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim dataLayer As New ClassDbFunctions
        Dim stateOk As String
        Dim commandText As String
        Dim dtmStartDate As DateTime
        Dim billdetls As OPBillDAL = New OPBillDAL()
        Dim bc_opstartdate As String
        Dim osUserVC As String
        Dim consolidateBillStatus As String

        '***********************************************************************************
        commandText = ""
        ' This value survives unchanged only when VW_OPPARAM returns no row, because every branch
        ' under the row check assigns its own status.
        stateOk = "success"
        Dim dtStart As New DataTable
        Dim dtBilldetl As New DataTable
        Dim dtOpAccount As New DataTable
        Try
            myConnection.ConnectionString = appSettings.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection
            '****************************************************************************************************************
            commandText = "Select Trunc(Opd_Wdate) Opd_Wdate From VW_OPPARAM where MH_CODE=?"

            myCommand.CommandText = commandText
            myCommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))

            Using myReaderLast As OleDbDataReader = myCommand.ExecuteReader()
                dtStart.Load(myReaderLast)
            End Using

            If dtStart.Rows.Count > 0 Then
                ' A null working date leaves dtmStartDate at its default DateTime value, and the
                ' visit search below still runs against that date.
                If IsDBNull(dtStart.Rows(0)("Opd_Wdate")) = True Then
                    bc_opstartdate = ""
                Else
                    bc_opstartdate = dtStart.Rows(0)("Opd_Wdate")
                End If

                If bc_opstartdate <> "" Then
                    dtmStartDate = CDate(dtStart.Rows(0)("Opd_Wdate"))
                End If
                '****************************************************************************************************************
                commandText = "Select Vsc_Slno,Visit_Doctors.Do_Code From Visitkey,Visit_Doctors " _
                & "Where Visitkey.Vsc_Slno = Visit_Doctors.Vsc_Slnouniq " _
                & "And Nvl(Visitkey.Vsd_Billgenerated,'N') ='N' " _
                & "And Visitkey.Pt_No = ? " _
                & "And Visitkey.Vsc_Mhcode = ? " _
                & "And Visitkey.Vsd_Date between To_Date( '" + dataLayer.GetDateString(dtmStartDate, "dd/MM/yyyy") + "','dd/MM/yyyy') " _
                & "And To_Date( '" + dataLayer.GetDateString(dtmStartDate, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                dtOpAccount.Clear()
                ' The query above embeds the working date as dd/MM/yyyy text and spans the whole
                ' day, so a working date D matches visits from D 00:00:00 to D 23:59:59. Only
                ' visits whose Vsd_Billgenerated is null or 'N' are returned.
                myCommand.CommandText = commandText
                ' The command is reused, and OleDb binds '?' placeholders by position. Without
                ' this clear, the earlier MH_CODE parameter would be bound to Pt_No.
                myCommand.Parameters.Clear()
                myCommand.Parameters.AddWithValue("PT_NO", If(ptNo, ""))
                myCommand.Parameters.AddWithValue("VSC_MHCODE", HttpContext.Current.Session("HoCode").ToString)

                Using myReaderOpacct As OleDbDataReader = myCommand.ExecuteReader()
                    dtOpAccount.Load(myReaderOpacct)
                End Using

                ' Reset so that a value passed in by the caller is not returned when no unbilled
                ' visit exists for the day.
                vscSlno = ""
                If dtOpAccount.Rows.Count > 0 Then
                    Dim dt As New DataTable
                    dt = dtOpAccount.Clone

                    ' The row for the requested doctor is preferred, and the first unbilled visit
                    ' of the day is used otherwise. QuoteLiteral doubles apostrophes, so O'N
                    ' becomes O''N and the DataTable filter stays a valid expression.
                    Dim dr() As DataRow = dtOpAccount.Select("[Do_Code]='" + QuoteLiteral(doCode) + "'")
                    If dr.Length > 0 Then
                        If IsDBNull(dr(0).Item("Vsc_Slno")) = True Then
                            vscSlno = ""
                        Else
                            vscSlno = dr(0).Item("Vsc_Slno").ToString
                        End If
                    ElseIf IsDBNull(dtOpAccount.Rows(0)("Vsc_Slno")) = True Then
                        vscSlno = ""
                    Else
                        vscSlno = dtOpAccount.Rows(0)("Vsc_Slno").ToString
                    End If

                End If

                'SQL1-2283
                dtBilldetl.Clear()
                ' doCode is passed already wrapped in quotes. If no unbilled visit was found
                ' above, vscSlno is empty.
                dtBilldetl = billdetls.GetVisitCompletion("'" & QuoteLiteral(doCode) & "'", vscSlno)

                ' The lock fields are read only when the row belongs to a different machine; the
                ' stored value is compared untrimmed against the trimmed argument. When the row
                ' belongs to this machine, both flags stay Nothing and the flow continues to the
                ' duplicate check.
                If dtBilldetl.Rows.Count > 0 Then
                    If dtBilldetl.Rows(0)("OPC_MACHINE").ToString <> machine.Trim Then
                        osUserVC = dtBilldetl.Rows(0)("OPC_VISITCOMPLETION").ToString
                        consolidateBillStatus = dtBilldetl.Rows(0)("VSC_BILLSTATUS").ToString
                    End If
                End If

                ' An unset osUserVC is Nothing, which VB compares as an empty string, so this test
                ' and the next one are simply false when no row was found.
                If osUserVC = "Y" Then
                    stateOk = "User " & dtBilldetl.Rows(0)("USC_NAME").ToString & " started preparation of OP Consolidate bill.Machine : " & dtBilldetl.Rows(0)("OPC_MACHINE").ToString & " OS User : " & dtBilldetl.Rows(0)("OPC_OSUSER").ToString & ""
                    Return stateOk
                ElseIf consolidateBillStatus = "Y" Then
                    ' CLOSED_DATE is cast to Date, so the value must be a non-null date for the
                    ' message to be built.
                    stateOk = "Consolidate Bill already generated by " & dtBilldetl.Rows(0)("USC_NAME").ToString & " on " & dataLayer.GetDateString(CType(dtBilldetl.Rows(0)("CLOSED_DATE"), Date), "dd/MM/yyyy")
                    Return stateOk
                Else
                    '***********************************
                    affectedVisit = CheckVisit(ptNo, doCode, csCode, dtmStartDate, HttpContext.Current.Session("HoCode").ToString)
                    ' A positive count from CheckVisit for this patient, doctor, csCode, working
                    ' date and hospital code stops the save before any visit-doctor checks run.
                    If affectedVisit > 0 Then
                        stateOk = "Duplicate visit entry,Cannot Save."
                        Return stateOk
                    Else
                        If vscSlno = "" Then
                            stateOk = "G"   'If Record Not Found
                        Else
                            'Check Whether Him Is Prepared or Not
                            commandText = "Select Count(*) From Visit_Doctors Where Vsc_Slnouniq = ?"
                            myCommand.CommandText = commandText
                            myCommand.Parameters.Clear()
                            myCommand.Parameters.AddWithValue("VSC_SLNOUNIQ", vscSlno)
                            ' The scalar Count(*) is converted implicitly to Integer, reusing
                            ' affectedVisit.
                            affectedVisit = myCommand.ExecuteScalar
                            ' A count of zero means the visit has no doctor rows at all. That
                            ' case, like a missing row for this specific doctor, ends in "ADV".
                            If affectedVisit > 0 Then
                                commandText = "Select Nvl(Vsc_Billstatus,'N') Vsc_Billstatus From Visit_Doctors Where Vsc_Slnouniq = ? And Do_Code = ?"
                                dtBilldetl.Clear()
                                myCommand.CommandText = commandText
                                myCommand.Parameters.Clear()
                                myCommand.Parameters.AddWithValue("VSC_SLNOUNIQ", vscSlno)
                                myCommand.Parameters.AddWithValue("DO_CODE", If(doCode, ""))
                                Using myReader As OleDbDataReader = myCommand.ExecuteReader()
                                    dtBilldetl.Load(myReader)
                                End Using

                                If dtBilldetl.Rows.Count > 0 Then
                                    Dim billStatus As String
                                    ' The query already applies Nvl to the status, so this null
                                    ' guard mirrors that default of "N".
                                    If IsDBNull(dtBilldetl.Rows(0)("Vsc_Billstatus")) = True Then
                                        billStatus = "N"
                                    Else
                                        billStatus = dtBilldetl.Rows(0)("Vsc_Billstatus").ToString
                                    End If

                                    If billStatus = "Y" Then
                                        stateOk = "MG"
                                        ' For "MG" the serial is cleared again, so the caller does
                                        ' not receive a visit serial with this result.
                                        vscSlno = ""
                                        Return stateOk
                                    Else
                                        stateOk = "CG"
                                        Return stateOk
                                    End If
                                Else
                                    stateOk = "ADV"
                                End If
                            Else
                                stateOk = "ADV"
                            End If
                        End If
                    End If
                End If
            End If

            Return stateOk

        Catch ex As Exception
            ' After logging, control falls through to the final Return Nothing, so callers see
            ' Nothing rather than an exception.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and each apostrophe is doubled so the value can sit inside
    ''' a single-quoted literal.
    ''' </summary>
    Private Shared Function QuoteLiteral(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function


    ''' <summary>
    ''' Returns the Visitdetl status of a non-cancelled doctor row when it is not "P". For a pending
    ''' row it returns "B" when GetOPBills finds bills for the visit and doctor, "R" when a live
    ''' receipt with a positive gross amount exists, and "P" otherwise. It returns Nothing when no
    ''' row matches or after a logged exception.
    ''' </summary>
    Function CheckVisitDoctorChange(ByVal vscSlno As String, ByVal doCode As String) As String
        Dim appSettings As New AppSettings
        Dim cnDatabase As OleDbConnection
        Dim cmDatabase As New OleDbCommand
        Dim commandText As String
        Dim invStatus As String
        Dim pendingAmount As String
        Dim vscSlnoUniq As String
        Dim sc As OPVisitCloseDAL = New OPVisitCloseDAL()
        Dim dt As DataTable = New DataTable
        '************************************************************
        commandText = ""
        invStatus = ""
        cnDatabase = New OleDbConnection
        vscSlnoUniq = ""

        Try
            cnDatabase.ConnectionString = appSettings.GetConnectionString()
            cnDatabase.Open()
            cmDatabase.Connection = cnDatabase

            commandText = "Select Nvl(Vsc_Status,'P') Status From Visitdetl Where Nvl(Vsc_Cancel,'N') = 'N' And Vsc_Slno = ? And Do_Code = ?"
            cmDatabase.CommandText = commandText
            cmDatabase.Parameters.AddWithValue("VSC_SLNO", If(vscSlno, ""))
            cmDatabase.Parameters.AddWithValue("DO_CODE", If(doCode, ""))
            ' With no matching row, ExecuteScalar yields Nothing. Nothing compares unequal to "P"
            ' in this test, so Nothing is returned directly.
            invStatus = cmDatabase.ExecuteScalar
            If invStatus <> "P" Then
                Return invStatus
            Else
                ' Visitmast maps the visit serial to Vsc_Slnouniq, and the bill and receipt checks
                ' below are keyed on that unique serial.
                commandText = "Select Vsc_Slnouniq From Visitmast Where Vsc_Slno = ?"
                cmDatabase.CommandText = commandText
                cmDatabase.Parameters.Clear()
                cmDatabase.Parameters.AddWithValue("VSC_SLNO", If(vscSlno, ""))
                vscSlnoUniq = cmDatabase.ExecuteScalar
                ' An empty unique serial skips both checks, so the method returns the "P" read
                ' above.
                If vscSlnoUniq <> "" Then
                    dt = sc.GetOPBills(vscSlnoUniq, doCode, "")
                    If dt.Rows.Count > 0 Then
                        invStatus = "B"
                        Return invStatus
                    Else
                        ' The VSC_SLNO parameter is bound to the unique serial, not to the vscSlno
                        ' argument. Only non-cancelled receipts with a gross amount above zero
                        ' count.
                        commandText = "Select 'Y' From Receiptmast Where Vsc_Slno= ? And Nvl(Rpn_Groamt,0) > 0 And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'"
                        cmDatabase.CommandText = commandText
                        cmDatabase.Parameters.Clear()
                        cmDatabase.Parameters.AddWithValue("VSC_SLNO", vscSlnoUniq)
                        pendingAmount = cmDatabase.ExecuteScalar

                        If pendingAmount = "Y" Then
                            invStatus = "R"
                            Return invStatus
                        End If
                    End If
                End If
            End If

            ' Reached with "P" when the pending row has neither bills nor a qualifying receipt.
            Return invStatus

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            cmDatabase.Dispose()
            cnDatabase.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the patient's non-cancelled visits whose doctor rows have bill status 'N' for the
    ''' session's hospital, oldest first. Each row has the date, visit number, doctor name and a
    ''' Yes/No fees flag.
    ''' </summary>
    Function GetPendingVisitDetails(ByVal ptNo As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dtVisitDetl As New DataTable
        Dim cnDatabase As OleDbConnection
        Dim cmDatabase As New OleDbCommand
        Dim commandText As String
        '*********************************************************************
        commandText = ""
        cnDatabase = New OleDbConnection

        Try
            cnDatabase.ConnectionString = appSettings.GetConnectionString()
            cnDatabase.Open()
            cmDatabase.Connection = cnDatabase

            ' Vsc_Billstatus is compared to the literal 'N' without Nvl, so doctor rows with a
            ' null status are left out here. VisitkeyGeneration, by contrast, treats a null status
            ' as "N".
            commandText += "SELECT Trunc(Visitmast.Vsd_Date) Vsd_Date, " _
            + "  Visitmast.Vs_No, " _
            + "  Initcap(Doctor.Doc_Name) Doctor , " _
            + "  DECODE(Visitdetl.Vsc_Fees,'Y','Yes','No') Fees " _
            + "FROM Visitmast, " _
            + "  Visitdetl, " _
            + "  Visit_Doctors, " _
            + "  Doctor " _
            + "WHERE Visitmast.Vsc_Slno         = Visitdetl.Vsc_Slno " _
            + "AND Visitmast.Vsc_Slnouniq       = Visit_Doctors.Vsc_Slnouniq " _
            + "AND Visitdetl.Do_Code            = Visit_Doctors.Do_Code " _
            + "AND Visitdetl.Do_Code            = Doctor.Do_Code " _
            + "AND Visitmast.Vsc_Cancel        IS NULL " _
            + "AND Visit_Doctors.Vsc_Billstatus = 'N' " _
            + "AND Visitmast.Pt_No              = ? " _
            + "AND Visitdetl.Mh_Code = ? " _
            + "ORDER BY Vsd_Date ASC"
            cmDatabase.CommandText = commandText
            cmDatabase.Parameters.AddWithValue("PT_NO", If(ptNo, ""))
            cmDatabase.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode").ToString)

            Using myReader As OleDbDataReader = cmDatabase.ExecuteReader()
                dtVisitDetl.Load(myReader)
            End Using

            ' The table is empty when nothing matches. Callers receive Nothing only after a logged
            ' exception.
            Return dtVisitDetl

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            cmDatabase.Dispose()
            cnDatabase.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the PT_NO of the patient admitted under the given IP_NO, or Nothing when no
    ''' admission or patient matches.
    ''' </summary>
    Public Function GetBirthEntryRegPtno(ByVal ipno As String) As String
        Dim strPtNo As String = ""
        Dim appSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim query As String = ""

        Try
            myConnection.ConnectionString = appSettings.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            query = "SELECT PT_NO "
            query += "FROM PATIENT "
            query += "WHERE PT_NO IN "
            query += "  (SELECT PT_NO FROM IPADMISS WHERE IP_NO=? "
            query += "  ) "

            myCommand.CommandText = query
            myCommand.Parameters.AddWithValue("IP_NO", If(ipno, ""))
            ' ExecuteScalar takes the first column of the first row, so only one PT_NO is returned
            ' even if the subquery matches several.
            strPtNo = myCommand.ExecuteScalar()

            Return strPtNo


        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " " & ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the other methods, this one rethrows after logging, wrapping the original
            ' exception, so callers must handle the failure themselves.
            Throw New Exception("Failed to BillingDAL GetDatatableForPackage.", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function
End Class
