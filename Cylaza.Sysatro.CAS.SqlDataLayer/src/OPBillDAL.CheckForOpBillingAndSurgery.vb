' Decides whether an OP bill (receipt) may be edited or deleted, and loads surgery charge rows for
' a list of surgery serial numbers. CheckForOpBilling runs an ordered chain of database checks on
' the receipt and returns the first blocking message, or "success". The two surgery loaders build
' their IN lists through BuildSlnoParameters, which adds one positional parameter per value to the
' shared command. Each public method opens its own connection from AppSettings and reuses one
' command, clearing parameters before each query. On any exception it logs through SaveTextToFile,
' returns Nothing, and disposes the command and connection in Finally.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns "success" when no rule blocks the change, otherwise a user-facing message. mode "E"
    ''' (edit) or "D" (delete) picks the wording. sFrom "op" skips the FA posting, user-wise cash
    ''' close, counter and generated-consolidate checks. machine is compared with lock and
    ''' visit-completion rows so the caller's own machine is not reported.
    ''' </summary>
    Public Function CheckForOpBilling(ByVal rpcSlno As String, ByVal mode As String, ByVal machine As String, ByVal sFrom As String) As String
        Dim oAppSett As New AppSettings
        Dim sRes As String = "success"
        Dim iTemp As Integer
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim dtRc As New DataTable
        Dim dtRd As New DataTable
        Dim dtRcc As New DataTable
        Dim oFun As New ClassDbFunctions
        Dim dAmount As Double
        Dim sEditmode As String = ""
        Dim sUserwise As String = ""
        Dim sSql As String = ""

        Dim sConslBill As String = ""
        Try
            cn.ConnectionString = oAppSett.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            ' Loads the bill header; the first row supplies user, counter, hospital, visit and
            ' doctor codes to every later check.
            sSql = "Select Us_Code,Rpd_Date,Trunc(Rpd_Date) Tdate,Cn_Code,Mh_Code,Rpc_Slno,Rpc_Cancel,Rpc_Cacr,Vsc_Slno,Do_Code From Receiptmast Where Rpc_Slno = ?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", rpcSlno)
            Using dr As OleDbDataReader = cm.ExecuteReader
                dtRc.Load(dr)
            End Using

            ' Loads the bill's detail rows; the first row's Opc_Slno is later used as the
            ' consolidate-bill key.
            sSql = "Select Opc_Slno From Receiptdetl Where Rpc_Slno = ?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", rpcSlno)
            Using dr As OleDbDataReader = cm.ExecuteReader
                dtRd.Load(dr)
            End Using
            ' A header with no detail rows is treated the same as a missing bill.
            If dtRc.Rows.Count = 0 Then
                Return "No bill found"
            End If
            If dtRd.Rows.Count = 0 Then
                Return "No bill found"
            End If

            ' A cancel flag of "C" stops all further checks.
            If dtRc.Rows(0)("Rpc_Cancel").ToString = "C" Then
                sRes = "Cancelled bill"
                Return sRes
            End If

            ' Nvl treats a null cancel flag as active, so only refunds not cancelled block the
            ' bill.
            sSql = "Select Count(*) From Refundreceiptmast Where Rpc_Slno = ? And Nvl(Rfc_Cancel,'N') = 'N' "
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", rpcSlno)
            ' ExecuteScalar returns the count as an object, and it is converted to Integer on
            ' assignment.
            iTemp = cm.ExecuteScalar

            If iTemp > 0 Then
                If mode = "E" Then
                    sRes = "Cannot edit, refund is already done"
                ElseIf mode = "D" Then
                    sRes = "Cannot delete, refund is already done"
                End If
                Return sRes
            End If

            Dim dtr As Date

            If sFrom <> "op" Then
                ' Pod_Date is the date up to which OP bills of this hospital have been posted to
                ' FA.
                sSql = "Select Pod_Date From Post Where Poc_Flag = 'OPP' And Mh_Code = ?"
                cm.CommandText = sSql
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("?", dtRc.Rows(0)("Mh_Code").ToString)
                dtr = cm.ExecuteScalar


                sSql = "Select Nvl(Pac_Blkposteddata,'N') Pac_Blkposteddata From Faparam"
                cm.CommandText = sSql
                cm.Parameters.Clear()
                Dim sTemp As String = cm.ExecuteScalar
                ' Tdate is Rpd_Date without its time part, so the comparison is on the bill's
                ' day only.
                Dim dtTemp As Date = CDate(dtRc.Rows(0)("Tdate"))

                ' A bill dated the 10th is blocked once posting reaches the 10th or later; a bill
                ' dated the 13th passes when posting stands at the 12th.
                If dtTemp <= dtr Then
                    If mode = "E" Then
                        sRes = "Cannot edit,Bill Already Posted into FA"
                    ElseIf mode = "D" Then
                        sRes = "Cannot delete,Bill Already Posted into FA"
                    End If
                    Return sRes
                End If
            End If

            ' The hospital code comes from the session; appending "" turns a missing session value
            ' into an empty string.
            sSql = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
            sUserwise = cm.ExecuteScalar

            ' "Y" means cash is closed per user and "N" means per counter by day close; any other
            ' value runs neither check.
            If sUserwise = "Y" Then
                If sFrom <> "op" Then
                    ' Counts OP Billing cash closes by the billing user on or after the bill's day
                    ' whose serial range covers this receipt number.
                    sSql = "Select Count(*) From Cashclosemast, Cashclosedetl Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno And Cashclosemast.Us_Code = ?  And Cashclosemast.Cmd_Date >= To_Date(?,'dd/MM/yyyy hh:mi:ss AM') And Cashclosedetl.Cdc_Transtype = 'OP Billing' And Cmc_Mhcode = ? And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl)"
                    cm.CommandText = sSql
                    cm.Parameters.Clear()
                    cm.Parameters.AddWithValue("?", dtRc.Rows(0)("Us_Code").ToString)
                    cm.Parameters.AddWithValue("?", oFun.GetDateString(dtRc.Rows(0)("Tdate"), "dd/MM/yyyy"))
                    cm.Parameters.AddWithValue("?", dtRc.Rows(0)("Mh_Code").ToString)
                    cm.Parameters.AddWithValue("?", rpcSlno)
                    iTemp = cm.ExecuteScalar
                    If iTemp > 0 Then
                        If mode = "E" Then
                            sRes = "Cannot edit, User wise cash close had done"
                        ElseIf mode = "D" Then
                            sRes = "Cannot delete, User wise cash close had done"
                        End If
                        Return sRes
                    End If
                End If
            ElseIf sUserwise = "N" Then
                ' Unlike the user-wise branch, the day-close check runs even when sFrom is "op".
                sSql = "Select Count(*) From Opdayclose Where ? Between Dac_From_Rp And Dac_To_Rp And Cn_Code = ? And Dac_Mhcode = ? "
                cm.CommandText = sSql
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("?", rpcSlno)
                cm.Parameters.AddWithValue("?", dtRc.Rows(0)("Cn_Code").ToString)
                cm.Parameters.AddWithValue("?", dtRc.Rows(0)("Mh_Code").ToString)
                iTemp = cm.ExecuteScalar
                If iTemp > 0 Then
                    If mode = "E" Then
                        sRes = "Cannot edit, Day close had done"
                    ElseIf mode = "D" Then
                        sRes = "Cannot delete, Day close had done"
                    End If
                    Return sRes
                End If
            End If

            ' "R" marks a credit bill, which can also be locked by collections or an insurance
            ' claim.
            If dtRc.Rows(0)("Rpc_Cacr").ToString = "R" Then
                'check collection had done for the bill

                sSql = "Select Nvl(Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0)),0) Amount From Recpcollectionmast, Recpcollectiondetl Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno And Modules = 'OPR' And Moduleslno = ? And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N'"
                cm.CommandText = sSql
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("?", rpcSlno)
                ' The inner Nvl treats null amounts as zero and the outer one gives 0 when no rows
                ' match, so any positive non-cancelled collection blocks the bill.
                dAmount = cm.ExecuteScalar
                If dAmount > 0 Then
                    If mode = "E" Then
                        sRes = "Cannot edit, Credit collection had done"
                    ElseIf mode = "D" Then
                        sRes = "Cannot delete, Credit collection had done"
                    End If
                    Return sRes
                End If

                'check insurance submission started
                sSql = "Select Count(*) From Receiptmast Where Rpc_Claim Is Not Null And Rpc_Slno = ?"
                cm.CommandText = sSql
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("?", rpcSlno)
                ' A non-null Rpc_Claim on this receipt means an insurance claim has been started.
                iTemp = cm.ExecuteScalar
                If iTemp > 0 Then
                    If mode = "E" Then
                        sRes = "Cannot edit, Insurance submission started"
                    ElseIf mode = "D" Then
                        sRes = "Cannot delete, Insurance submission started"
                    End If
                    Return sRes
                End If

            End If
            'Check billed counter is same
            If sFrom <> "op" Then
                ' Only the counter that made the bill, held in the session as OpCounter, may
                ' change it.
                If dtRc.Rows(0)("Cn_Code").ToString <> HttpContext.Current.Session("OpCounter").ToString Then
                    If mode = "E" Then
                        sRes = "Cannot edit, Billed counter is different"
                    ElseIf mode = "D" Then
                        sRes = "Cannot delete, Billed counter is different"
                    End If
                    Return sRes
                End If
            End If


            Dim iBackday As Integer
            Dim sBackdaysEditmode As String

            ' Back-days limit for the session hospital; when the columns are null it defaults to 0
            ' in mode "D".
            sSql = "Select Nvl(Opn_Backdays,0) Backday,Nvl(Opc_Backdayseditmode,'D') Opc_Backdayseditmode From VW_OPPARAM where MH_CODE=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
            Using dr As OleDbDataReader = cm.ExecuteReader
                dtRcc.Load(dr)
            End Using
            ' If the hospital has no parameter row, iBackday stays 0 and sBackdaysEditmode stays
            ' Nothing, which is not equal to "D".
            If dtRcc.Rows.Count > 0 Then
                iBackday = CInt(dtRcc.Rows(0)("Backday"))
                sBackdaysEditmode = CStr(dtRcc.Rows(0)("Opc_Backdayseditmode"))
            End If


            ' Mode "D" counts the limit in days, otherwise in hours. The message is stored without
            ' returning, so later checks may replace it; otherwise it is returned at the end.
            If sBackdaysEditmode = "D" Then
                ' Example: at 10:00 on the 15th with 2 back days the cutoff is 10:00 on the 13th,
                ' so a bill saved at 09:00 on the 13th gets "before 2 days".
                If DateTime.Now.AddDays(-iBackday) >= dtRc.Rows(0)("Rpd_Date") Then
                    If iBackday = 1 Then
                        sRes = "Cannot edit bills saved before " & iBackday & " day"
                    Else
                        sRes = "Cannot edit bills saved before " & iBackday & " days"
                    End If
                End If
            Else
                ' Example: with iBackday 1 a bill saved two hours ago is at or before the one-hour
                ' cutoff and gets "before 1 hour".
                If DateTime.Now.AddHours(-iBackday) >= dtRc.Rows(0)("Rpd_Date") Then
                    If iBackday = 1 Then
                        sRes = "Cannot edit bills saved before " & iBackday & " hour"
                    Else
                        sRes = "Cannot edit bills saved before " & iBackday & " hours"
                    End If
                End If
            End If

            ' Cash bills ("O") are also checked against consolidate-bill locks and visit
            ' completion.
            If dtRc.Rows(0)("Rpc_Cacr").ToString = "O" Then

                ' Counts lock rows on the consolidate bill edit screen for this detail's OP
                ' serial, held from any machine.
                sSql = "Select Count(*) From Transblcklog Where Trc_Module = 'OP' And Trc_Screen = 'CBED' And Trc_Pkslno = ?"
                cm.CommandText = sSql
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("?", dtRd.Rows(0)("Opc_Slno").ToString)
                iTemp = cm.ExecuteScalar
                If iTemp > 0 Then
                    Dim dt1 As New DataTable
                    ' Keeps only locks held from other machines; when several exist, the first row
                    ' names the holder.
                    sSql = "Select Trc_Machine,Trc_Osuser,Trc_Eduscode From Transblcklog Where Trc_Module = 'OP' And Trc_Screen = 'CBED' And Trc_Machine <> ? And Trc_Pkslno = ?"
                    cm.CommandText = sSql
                    cm.Parameters.Clear()
                    cm.Parameters.AddWithValue("?", machine & "")
                    cm.Parameters.AddWithValue("?", dtRd.Rows(0)("Opc_Slno").ToString)
                    Using dr As OleDbDataReader = cm.ExecuteReader
                        dt1.Load(dr)
                    End Using
                    If dt1.Rows.Count > 0 Then
                        Dim sName As String

                        sSql = "Select Usc_Name From Users Where Us_Code = ?"
                        cm.CommandText = sSql
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("?", dt1.Rows(0)("Trc_Eduscode").ToString)
                        sName = cm.ExecuteScalar

                        If mode = "E" Then
                            ' The lock message is stored without an early return, so the
                            ' visit-completion checks below can still replace it.
                            sRes = "Cannot edit, Consolidate Bill is taken for editing by " & sName & " Machine : " & dt1.Rows(0)("Trc_Machine").ToString & " OS User : " & dt1.Rows(0)("Trc_Osuser").ToString
                        ElseIf mode = "D" Then
                            sRes = "Cannot delete, Consolidate Bill is taken for editing by " & sName & " Machine : " & dt1.Rows(0)("Trc_Machine").ToString & " OS User : " & dt1.Rows(0)("Trc_Osuser").ToString
                        End If

                    End If
                End If

                If dtRd.Rows.Count > 0 Then
                    ' The doctor code is wrapped in quotes before it is passed to
                    ' GetVisitCompletion together with the visit serial.
                    dtRcc = GetVisitCompletion("'" & dtRc.Rows(0)("Do_Code") & "'", dtRc.Rows(0)("Vsc_Slno"))
                    If dtRcc.Rows.Count > 0 Then
                        ' When the visit row belongs to the caller's machine, sEditmode and
                        ' sConslBill stay empty and neither visit check below can block.
                        If dtRcc.Rows(0)("OPC_MACHINE").ToString = machine.Trim Then
                            'Not required for same user
                        Else
                            sEditmode = dtRcc.Rows(0)("OPC_VISITCOMPLETION").ToString
                            sConslBill = dtRcc.Rows(0)("VSC_BILLSTATUS").ToString
                        End If

                    End If

                    ' An empty Opc_Slno means the bill is not yet on a consolidate bill, so only
                    ' an ongoing preparation ("Y") by another machine blocks it.
                    If dtRd.Rows(0)("Opc_Slno").ToString = "" Then

                        If sEditmode = "Y" Then
                            If mode = "E" Then
                                sRes = "Cannot edit," & "User " & dtRcc.Rows(0)("USC_NAME").ToString & " started preparation of OP Consolidate bill.Machine : " & dtRcc.Rows(0)("OPC_MACHINE").ToString & " OS User : " & dtRcc.Rows(0)("OPC_OSUSER").ToString & ""
                            ElseIf mode = "D" Then
                                sRes = "Cannot delete," & "User " & dtRcc.Rows(0)("USC_NAME").ToString & " started preparation of OP Consolidate bill.Machine : " & dtRcc.Rows(0)("OPC_MACHINE").ToString & " OS User : " & dtRcc.Rows(0)("OPC_OSUSER").ToString & ""
                            End If
                            Return sRes
                        End If

                    ElseIf sFrom <> "op" Then
                        ' Outside the OP screen, a bill status of "Y" means the consolidate bill
                        ' is already generated, and its closing date is shown.
                        If sConslBill = "Y" Then
                            If mode = "E" Then
                                sRes = "Cannot edit,Consolidate Bill already generated by " & dtRcc.Rows(0)("USC_NAME").ToString & " on " & oFun.GetDateString(dtRcc.Rows(0)("CLOSED_DATE"), "dd/MM/yyyy")
                            ElseIf mode = "D" Then
                                sRes = "Cannot delete,Consolidate Bill already generated by " & dtRcc.Rows(0)("USC_NAME").ToString & " on " & oFun.GetDateString(dtRcc.Rows(0)("CLOSED_DATE"), "dd/MM/yyyy")
                            End If
                            Return sRes
                        End If

                    Else

                        ' From the OP screen the consolidate status is checked with "I"; a
                        ' non-empty result replaces the current message.
                        Dim sConsStatus As String = CheckConsolidateStatus(dtRd.Rows(0)("Opc_Slno").ToString, "I")
                        If sConsStatus <> "" Then
                            sRes = sConsStatus
                        End If
                        ' sRes always holds text here, so this branch returns whatever message or
                        ' "success" it carries.
                        If sRes <> "" Then
                            Return sRes
                        End If

                    End If
                End If


            End If

            ' Reached with "success", a back-days message or a lock message.
            Return sRes

        Catch ex As Exception
            ' Logs the class, method, exception text and request URL. Nothing is returned, so
            ' callers must tell it apart from every text result.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            ' Runs on every return path, including the early returns above.
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one 'Op' row and, when the theater charge is positive, one 'Th' row per
    ''' non-cancelled surgery in the comma-separated srSlno list. Each row carries gross, net,
    ''' discount, copay, scheme and tax figures.
    ''' </summary>
    Public Function GetSurgerymastDetails(ByVal srSlno As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = oAppSett.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            cm.Parameters.Clear()
            ' OLE DB binds "?" by position, and the list appears twice in the UNION. So the same
            ' values are added twice, in the order of the two IN clauses: "'S1','S2'" adds four
            ' parameters, S1, S2, S1, S2.
            Dim sOpList As String = BuildSlnoParameters(cm, srSlno)
            Dim sThList As String = BuildSlnoParameters(cm, srSlno)

            ' The operation and theater rows take their category from Opc_Oper and Opc_Ther of the
            ' hospital's OP parameters. Amount is the charge less its discount, so Srn_Operation
            ' 5000 with Srn_Operdis 500 gives Gross 5000 and Amount 4500. Order By sorts the
            ' combined rows by category description.
            sSql = "Select 'Op' Type,Sr_Slno,Initcap(Procategory.Pcc_Desc) Pcc_Desc,(Nvl(Srn_Operation,0)) Gross," _
                & " Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0) Amount,Nvl(Patsurgery.Srn_Operdis,0) Discount,Nvl(Srn_Operdisper,0) Disper," _
                & " Nvl(Srn_Opercopayper,0) Copayper,Nvl(Srn_Opercopayamt,0) Copayment,Nvl(Srn_Operscheme,'N') Scheme," _
                & " Nvl(Srn_Opertaxper,0) Taxper,Nvl(Srn_Opertottaxch,0) Taxch,Nvl(Srn_Opertottaxcr,0) Taxcr," _
                & " Nvl(Patsurgery.Srn_Opertaxsplit1,0) Taxsplit1,Nvl(Patsurgery.Srn_Opertaxsplit2,0) Taxsplit2," _
                & " Nvl(Patsurgery.Srn_Opertaxsplit1ch,0) Taxsplit1ch,Nvl(Patsurgery.Srn_Opertaxsplit2ch,0) Taxsplit2ch," _
                & " Nvl(Patsurgery.Srn_Opertaxsplit1cr,0) Taxsplit1cr,Nvl(Patsurgery.Srn_Opertaxsplit2cr,0) Taxsplit2cr" _
                & " From Patsurgery,vw_Opparam,Procategory" _
                & " Where vw_Opparam.Opc_Oper = Procategory.Pc_Code" _
                & " And Patsurgery.PTC_MHCODE=vw_opparam.mh_code" _
                & " And Nvl(Patsurgery.Src_Cancel,'N') = 'N'" _
                & " And Sr_Slno In (" & sOpList & ")" _
                & " Union All" _
                & " Select 'Th' Type,Sr_Slno,Initcap(Procategory.Pcc_Desc) Pcc_Desc,(Nvl(Srn_Theater,0)) Gross," _
                & " Nvl(Srn_Theater,0)-Nvl(Srn_Theardis,0) Amount,Nvl(Srn_Theardis,0) Discount,Nvl(Srn_Theardisper,0) Disper," _
                & " Nvl(Srn_Thercopayper,0) Copayper,Nvl(Srn_Thercopayamt,0) Copayment,Nvl(Srn_Therscheme,'N') Scheme," _
                & " Nvl(Srn_Theattaxper,0) Taxper,Nvl(Srn_Theattottaxch,0) Taxch,Nvl(Srn_Theattottaxcr,0) Taxcr," _
                & " Nvl(Patsurgery.Srn_Theattaxsplit1,0) Taxsplit1,Nvl(Patsurgery.Srn_Theattaxsplit2,0) Taxsplit2," _
                & " Nvl(Patsurgery.Srn_Theattaxsplit1ch,0) Taxsplit1ch,Nvl(Patsurgery.Srn_Theattaxsplit2ch,0) Taxsplit2ch," _
                & " Nvl(Patsurgery.Srn_Theattaxsplit1cr,0) Taxsplit1cr,Nvl(Patsurgery.Srn_Theattaxsplit2cr,0) Taxsplit2cr" _
                & " From Patsurgery,vw_Opparam,Procategory" _
                & " Where vw_Opparam.Opc_Ther = Procategory.Pc_Code" _
                & " And Patsurgery.PTC_MHCODE=vw_opparam.mh_code" _
                & " And Nvl(Patsurgery.Src_Cancel,'N') = 'N'" _
                & " And Sr_Slno In (" & sThList & ")" _
                & " And Nvl(Srn_Theater,0) > 0 Order BY Pcc_Desc"
            cm.CommandText = sSql
            Using dr As OleDbDataReader = cm.ExecuteReader
                dt.Load(dr)
            End Using

            ' An empty table means no matching non-cancelled surgeries.
            Return dt

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are logged and turned into Nothing rather than an empty table.
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the extra item lines for the listed surgeries, with product descriptions and tax
    ''' splits; cancelled lines and lines with no positive amount are left out.
    ''' </summary>
    Public Function GetSurgeryOtherDetails(ByVal srSlno As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = oAppSett.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            cm.Parameters.Clear()
            ' A single IN list needs the values only once.
            Dim sSlList As String = BuildSlnoParameters(cm, srSlno)
            ' Qty defaults to 1 and money columns to 0 when null, so callers can total them
            ' without null checks.
            sSql = "Select Sr_Slno,Patsurother.Pd_Code,Initcap(Prodescription.Pdc_Desc) Pdc_Desc,Nvl(Srn_Qty,1) Qty,Nvl(Srn_Rate,0) Rate," _
             & " Nvl(Patsurother.Pdn_Amount,0) Amount,Nvl(Srn_Discount,0) Discount," _
             & " Nvl(Rpn_Copaymentper,0) Copayper,Nvl(Rpn_Copayment,0) Copayment,Nvl(Rpc_Scheme,'N') Scheme, Nvl(Psn_Taxper,0) Taxper," _
             & "Nvl(Psn_Tottaxch,0) Taxch,Nvl(Psn_Tottaxcr,0) Taxcr," _
             & " Nvl(Patsurother.Psn_Taxsplit1,0) Taxsplit1,Nvl(Patsurother.Psn_Taxsplit2,0) Taxsplit2," _
             & " Nvl(Patsurother.Psn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Patsurother.Psn_Taxsplit2ch,0) Taxsplit2ch," _
             & " Nvl(Patsurother.Psn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Patsurother.Psn_Taxsplit2cr,0) Taxsplit2cr" _
             & " From Patsurother,Prodescription" _
             & " Where Patsurother.Pd_Code = Prodescription.Pd_Code" _
             & " And Nvl(Patsurother.Src_Cancel,'N') = 'N'" _
             & " And Nvl(Patsurother.Pdn_Amount,0) > 0" _
             & " And Sr_Slno In (" & sSlList & ")"
            cm.CommandText = sSql
            Using dr As OleDbDataReader = cm.ExecuteReader
                dt.Load(dr)
            End Using

            ' An empty table means no matching item lines.
            Return dt

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other loaders, a failure yields Nothing after logging.
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits values on commas, trims each piece and adds it as a parameter to cm without clearing
    ''' existing ones, then returns matching "?" marks joined by commas. Example: "'A1', 'B''2',C3"
    ''' adds A1, B'2 and C3 and returns "?,?,?". An empty string adds one empty value and returns
    ''' "?".
    ''' </summary>
    Private Shared Function BuildSlnoParameters(ByVal cm As OleDbCommand, ByVal values As String) As String
        Dim sMarks As New List(Of String)
        For Each sPart As String In values.Split(","c)
            Dim sVal As String = sPart.Trim()
            ' The length check stops a lone quote from being stripped. Only a value quoted at both
            ' ends is unwrapped, and doubled quotes inside it become single quotes.
            If sVal.Length >= 2 AndAlso sVal.StartsWith("'") AndAlso sVal.EndsWith("'") Then
                sVal = sVal.Substring(1, sVal.Length - 2).Replace("''", "'")
            End If
            ' Parameters are appended in list order, which must match the order of the marks in
            ' the SQL text.
            cm.Parameters.AddWithValue("?", sVal)
            sMarks.Add("?")
        Next
        Return String.Join(",", sMarks.ToArray())
    End Function

End Class
