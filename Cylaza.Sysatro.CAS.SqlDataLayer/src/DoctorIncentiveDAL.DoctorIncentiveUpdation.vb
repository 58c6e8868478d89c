' Writes doctor share percentages or fixed amounts onto Billdetl, receiptdetl, Patservice,
' PATVISIT, Patsurgery and related detail rows dated within a whole-day window, using configured
' rate tables. Each step runs one select that finds the doctor, code and MH_CODE combinations with
' activity in the window together with their rate row. Per-row UPDATE statements then write either
' a percentage or an amount. Every statement shares one command inside one transaction, committed
' at the end or rolled back on the first failure. sRad chooses between the Misdoccom_Mast path and
' the Mis_Raddoc_Com path, and each path ends by stamping Tdate on Hospital.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DoctorIncentiveDAL
    ''' <summary>
    ''' Returns True when every statement ran and the transaction committed, and False after any
    ''' failure. Exceptions are logged, not rethrown, so callers must check the result. sRad = "N"
    ''' runs the Misdoccom_Mast path; any other value, including the default empty string, runs the
    ''' Mis_Raddoc_Com path. Most selects read the HoCode session value, so the method needs a web
    ''' request with session state.
    ''' </summary>
    Public Function DoctorIncentiveUpdation(ByVal _docList As List(Of DoctorShareDto), ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal sRad As String = "") As Boolean
        Dim settings As AppSettings = New AppSettings()
        Dim datFunctions As ClassDbFunctions
        Dim oleConnection As OleDbConnection
        Dim oleCommand As OleDbCommand = New OleDbCommand()
        Dim oleTransaction As OleDbTransaction = Nothing
        oleConnection = New OleDbConnection()
        Dim dtRead As DataTable
        Dim sSql As String = ""

        Dim dDocPer As Double
        Dim dDocAmount As Double
        Dim sDocCodes As String = Nothing
        Dim sDocCode As String
        Dim sBillNumber As String

        Dim dipDocPer As Double
        Dim ipMhcode As String

        Dim _isUpdated As Boolean
        datFunctions = New ClassDbFunctions
        Try

            oleConnection.ConnectionString = settings.GetConnectionString
            oleConnection.Open()
            oleCommand.Connection = oleConnection
            ' All statements share this transaction through oleCommand, so a failure part-way
            ' through leaves none of the tables changed. The same command object is reused for
            ' every select and update, which is why each step reassigns CommandText.
            oleTransaction = oleConnection.BeginTransaction
            oleCommand.Transaction = oleTransaction

            ' Each Docode is appended as-is, with no separator or quotes added, and the result is
            ' pasted verbatim into every IN (...) list below. The Docode values must therefore
            ' already carry whatever quoting and commas that SQL needs. With a Nothing or empty
            ' list, sDocCodes stays Nothing and the first select is sent with an empty IN (). The
            ' resulting error takes the Catch path and returns False.
            If IsNothing(_docList) = False Then
                For Each doc As DoctorShareDto In _docList

                    sDocCodes = sDocCodes & doc.Docode

                Next
            End If


            ' One DataTable serves every select. Clear removes the rows before each Load but keeps
            ' the columns, so Load fits incoming columns by name onto the existing schema and adds
            ' any new ones. Each loop reads only the columns its own select returned.
            dtRead = New DataTable()
            ' Only an exact "N" runs the Misdoccom_Mast updates below. Every other sRad value goes
            ' to the Else branch, which writes Bmn_Raddocshper or Bmn_Raddocshamt on Billdetl.
            If sRad = "N" Then
                ' Finds each distinct doctor and Pd_code pair on uncancelled Billdetl rows in the
                ' window for the session's HoCode, then takes the matching Misdoccom_Mast rates
                ' whose Doc_Inc_Nreq is N. Fdate is pinned to 00:00:00 and Tdate to 23:59:59, so
                ' both end days are included whole; equal dates select that single day. Format
                ' treats / as the current culture's date separator, so the text fits the
                ' dd/MM/yyyy mask only where that separator is a slash.
                sSql = "Select a.Doc_Code,a.Pd_Code,a.Commission,a.IpCommission,a.Commission_Amt,a.Mh_Code " & _
                    "From (Select Distinct (Billdetl.Bmc_Do_Code) Bmc_Do_Code,Pd_code From Billdetl " & _
                    "Where Nvl(Billdetl.Bmc_Cancel,'N') = 'N' " & _
                    "And Billdetl.Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                    "And Billdetl.Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') " & _
                    "And Billdetl.Bmc_Do_Code in (" & sDocCodes & ") " & _
                    "And Billdetl.Mh_Code In ('" & HttpContext.Current.Session("HoCode") & "')) b,Misdoccom_Mast a " & _
                    "Where b.Bmc_Do_Code = a.Doc_Code And b.Pd_code = a.Pd_Code And a.Doc_Inc_Nreq = 'N'  " & _
                    "Order By a.Doc_Code,a.Pd_Code,a.Mh_Code "

                dtRead.Clear()
                oleCommand.CommandText = sSql
                ' The reader runs inside the transaction because oleCommand.Transaction is set.
                ' The Using block closes it before the next statement runs on the same connection.
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                ' The select joins the rates on doctor and Pd_Code only, so one pair can return
                ' one rate row per MH_CODE. Each of those rows then updates only the bill lines of
                ' its own MH_CODE.
                If dtRead.Rows.Count > 0 Then
                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        ' sBillNumber receives the rate row's Doc_Code and sDocCode its Pd_Code.
                        ' NULL rates become 0. A NULL MH_CODE becomes the string "0", because the
                        ' numeric 0 is converted on assignment to a String, so the update then
                        ' matches MH_CODE = '0'.
                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pd_Code")) = True, "", dtRead.Rows(i)("Pd_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("Ipcommission")) = True, 0, dtRead.Rows(i)("Ipcommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        ' The first update writes a percentage when Commission is positive, and
                        ' otherwise an amount when Commission_Amt is positive; it never writes
                        ' both. A row with neither positive writes nothing. For Commission 10,
                        ' IpCommission 0 and Commission_Amt 50, this step sets Bmn_Docshper to 10
                        ' on every matching line.
                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                ' Rates enter the SQL as text through VB's Double-to-String
                                ' conversion, which uses the current culture's decimal separator.
                                ' The same holds for every rate update below.
                                sSql = "Update Billdetl Set Bmn_Docshper = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Billdetl Set Bmn_Docshamt = " & dDocAmount & " "
                            End If
                            ' This first update has no admit-type filter. It reaches every
                            ' uncancelled line of that doctor, MH_CODE and Pd_Code in the window,
                            ' including the lines the next update narrows to.
                            sSql = sSql & "Where Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Do_Code = '" & sBillNumber & "' And MH_CODE = '" & ipMhcode & "' And Pd_Code = '" & sDocCode & "' "
                            sSql = sSql & "And Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        ' The second update runs after the first and overwrites part of what it
                        ' wrote. It applies only to lines whose Billmast row has Bmc_IPOP 'I' and
                        ' links to a Disbillmast row of admit type P. Continuing the example,
                        ' IpCommission 0 falls through to the amount branch, so those lines get
                        ' Bmn_Docshamt 50 and keep the Bmn_Docshper of 10 set one step earlier.
                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Billdetl Set Bmn_Docshper = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Billdetl Set Bmn_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Do_Code = '" & sBillNumber & "' And MH_CODE = '" & ipMhcode & "' And Pd_Code = '" & sDocCode & "' "
                            ' Lines are narrowed through Billmast by Bmc_slno, and Billmast
                            ' through Disbillmast by dmc_slno. A Disbillmast row with NULL
                            ' DMC_ADMITTYPE counts as N and is excluded here.
                            sSql = sSql & "  And Bmc_slno in (select Bmc_slno from Billmast where Bmc_IPOP ='I' and dmc_slno in( "
                            sSql = sSql & " Select dmc_slno from disbillmast where nvl(DMC_ADMITTYPE,'N')='P'))"
                            sSql = sSql & "And Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If



                ' Runs the same rate lookup for uncancelled receiptdetl rows in the window, keyed
                ' by receiptdetl.Do_Code and Pd_code and limited to the session's HoCode.
                sSql = "Select a.Doc_Code,a.Pd_Code,a.Commission,a.IpCommission,a.Commission_Amt,a.MH_CODE From " & _
                       "(Select Distinct (receiptdetl.Do_Code) Do_Code,Pd_code From receiptdetl "
                sSql = sSql & " Where Nvl(receiptdetl.rpc_Cancel,'N') = 'N'  And "
                sSql = sSql & " receiptdetl.rpd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And " & _
                               " receiptdetl.rpd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and receiptdetl.Do_Code in (" & sDocCodes & ") " & _
                               " and receiptdetl.MH_CODE in ('" & HttpContext.Current.Session("HoCode") & "')) b,Misdoccom_Mast a " & _
                               " Where b.Do_Code = a.Doc_Code and b.Pd_code = a.Pd_code and a.DOC_INC_NREQ='N'  " & _
                               " order by a.Doc_code,a.Pd_code,a.MH_CODE "


                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using

                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pd_Code")) = True, "", dtRead.Rows(i)("Pd_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        ' Receipt lines get only the single Commission-or-amount pass:
                        ' IpCommission is not read in this loop and no admit-type pass follows.
                        ' The outer condition already guarantees that one of the two values is
                        ' positive, so the plain Else behaves like the ElseIf used elsewhere.
                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update receiptdetl Set Bmn_Docshper = " & dDocPer & " "
                            Else
                                sSql = "Update receiptdetl Set Bmn_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(rpc_Cancel,'N') = 'N' And Do_Code = '" & sBillNumber & "' And MH_CODE = '" & ipMhcode & "' And Pd_Code = '" & sDocCode & "'  "
                            sSql = sSql & "And rpd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And rpd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                    Next

                End If


                ' Runs the rate lookup for uncancelled Patservice rows in the window whose
                ' SVC_MHCODE is the session's HoCode. ip_no is part of the DISTINCT, so the same
                ' doctor and Pd_Code pair appears once per ip_no. Its rate row and updates then
                ' repeat that many times with identical values.
                sSql = " Select A.Doc_Code, A.Pd_Code, A.Commission,a.IpCommission,a.Commission_Amt,A.MH_CODE " & _
                       "   From (Select Distinct (Patservice.Do_Code) Do_Code, Pd_Code,Patservice.ip_no " & _
                       "             From Patservice "
                sSql = sSql & "         Where Nvl (Patservice.Svc_Cancel, 'N') = 'N' " & _
                              "                 And Svd_Date >= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Svd_Date <= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Do_Code In (" & sDocCodes & ") and SVC_MHCODE in ('" & HttpContext.Current.Session("HoCode") & "')) B, " & _
                              "         Misdoccom_Mast A "
                sSql = sSql & "   Where     B.Do_Code = A.Doc_Code "
                sSql = sSql & "         And B.Pd_Code = A.Pd_Code " & _
                              "         And A.Doc_Inc_Nreq = 'N' Order By A.Doc_Code, A.Pd_Code,A.MH_CODE"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using

                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pd_Code")) = True, "", dtRead.Rows(i)("Pd_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        ' Patservice splits by admit type in both passes. This pass covers lines
                        ' whose Disbillmast row is not P, with NULL counted as N, and the next
                        ' pass covers the P lines. Unlike Billdetl, neither pass overwrites the
                        ' other.
                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patservice Set Svc_Docshper = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patservice Set Svc_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Svc_Cancel,'N') = 'N' And Do_Code = '" & sBillNumber & "' And SVC_MHCODE = '" & ipMhcode & "' And Pd_Code = '" & sDocCode & "' "
                            ' A Patservice line whose Dmc_slno is NULL, or matches no Disbillmast
                            ' row, fits neither the <> 'P' nor the = 'P' subquery, so both passes
                            ' leave it untouched.
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & " And Svd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Svd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        ' IpCommission wins when positive, then the amount, otherwise nothing is
                        ' written. For example, IpCommission 12 with Commission_Amt 50 writes
                        ' Svc_Docshper 12 on the P lines only.
                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patservice Set Svc_Docshper = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patservice Set Svc_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Svc_Cancel,'N') = 'N' And Do_Code = '" & sBillNumber & "' And SVC_MHCODE = '" & ipMhcode & "' And Pd_Code = '" & sDocCode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N') ='P') "
                            sSql = sSql & "And Svd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Svd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If


                ' Visit rates come through Visitype, which supplies the Pd_Code for each visit's
                ' Vs_Code. Unlike the other selects, this one has no HoCode filter and leaves
                ' MH_CODE out of its ordering, so rate rows for every MH_CODE come back. The
                ' updates then restrict each row to visits whose IVC_MHCODE equals that row's
                ' MH_CODE.
                sSql = " Select A.Doc_Code, A.Pd_Code Pd_Code, A.Commission,a.IpCommission,a.Commission_Amt,A.MH_CODE    From (Select Distinct (patvisit.Do_Code) Do_Code,Visitype.Pd_Code             From patvisit,Visitype            Where Nvl (patvisit.vsc_Cancel, 'N') = 'N'            And Patvisit.Vs_Code = Visitype.Vs_Code                  And vsd_Date >=                         To_Date (                            '" & _
                       Format(Fdate, "dd/MM/yyyy") & _
                       " 00:00:00',                            'dd/MM/yyyy hh24:mi:ss')                  And vsd_Date <=                         To_Date (                            '" & _
                       Format(Tdate, "dd/MM/yyyy") & _
                       " 23:59:59',                            'dd/MM/yyyy hh24:mi:ss')                  And Do_Code In (" & _
                       sDocCodes & _
                       ") ) B,          Misdoccom_Mast A    Where     B.Do_Code = A.Doc_Code          And B.Pd_Code = A.Pd_Code          And A.Doc_Inc_Nreq = 'N' Order By A.Doc_Code, A.Pd_Code"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using

                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pd_Code")) = True, "", dtRead.Rows(i)("Pd_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = " Update PATVISIT Set VSN_DOCSHPER=" & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = " Update PATVISIT Set VSN_DOCSHAMT=" & dDocAmount & " "
                            End If
                            ' PATVISIT is matched to a Pd_Code indirectly. A visit qualifies when
                            ' its doctor, IVC_MHCODE and Vs_Code together appear among the
                            ' Misdoccom_Mast doctor and MH_CODE pairs combined with the Visitype
                            ' codes whose Pd_Code is this row's. The subquery refers to
                            ' PATVISIT.IVC_MHCODE, so it is evaluated for each visit row.
                            sSql = sSql & " Where Nvl(VSC_CANCEL,'N') = 'N'  And Do_Code = '" & sBillNumber & _
                                          "'  And IVC_MHCODE = '" & ipMhcode & _
                                          "'  AND (PATVISIT.DO_CODE,PATVISIT.IVC_MHCODE,PATVISIT.VS_CODE) IN (  SELECT MISDOCCOM_MAST.DOC_CODE,MISDOCCOM_MAST.MH_CODE,VISITYPE.VS_CODE FROM VISITYPE,MISDOCCOM_MAST    WHERE MISDOCCOM_MAST.PD_CODE=VISITYPE.PD_CODE       AND PATVISIT.IVC_MHCODE=MISDOCCOM_MAST.MH_CODE      AND VISITYPE.PD_CODE = '" & sDocCode & _
                                          "' )     AND DMC_SLNO IN (SELECT DMC_SLNO FROM DISBILLMAST WHERE NVL(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & " And vsd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                          " And vsd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        ' Repeats the same tuple test with admit type P instead of not P. For a
                        ' given rate row, each visit is written by at most one of the two passes.
                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = " Update PATVISIT Set VSN_DOCSHPER=" & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = " Update PATVISIT Set VSN_DOCSHAMT=" & dDocAmount & " "
                            End If
                            sSql = sSql & "  Where Nvl(VSC_CANCEL,'N') = 'N'  And Do_Code = '" & sBillNumber & _
                                   "'  And IVC_MHCODE = '" & ipMhcode & _
                                   "'  AND (PATVISIT.DO_CODE,PATVISIT.IVC_MHCODE,PATVISIT.VS_CODE) IN (  SELECT MISDOCCOM_MAST.DOC_CODE,MISDOCCOM_MAST.MH_CODE,VISITYPE.VS_CODE FROM VISITYPE,MISDOCCOM_MAST    WHERE MISDOCCOM_MAST.PD_CODE=VISITYPE.PD_CODE       AND PATVISIT.IVC_MHCODE=MISDOCCOM_MAST.MH_CODE      AND VISITYPE.PD_CODE = '" & sDocCode & _
                                   "' )    AND DMC_SLNO IN (SELECT DMC_SLNO FROM DISBILLMAST WHERE NVL(DMC_ADMITTYPE,'N')='P')  "
                            sSql = sSql & " And vsd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                          " And vsd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Surgery shares are set per role column of Patsurgery. This select pairs each
                ' uncancelled row's Src_Chdocode with the misdocsurcom_mast rate for the same
                ' SR_CODE, doctor and MH_CODE, limited to the session's HoCode. Nvl turns missing
                ' rates into 0 in the query, so the IsDBNull checks on the rate columns below
                ' never fire. There is no ORDER BY, so rows arrive in whatever order the database
                ' returns them.
                sSql = "Select A.Src_Chdocode doc_code,A.sr_code,Nvl(che_com,0)commission,Nvl(pche_com,0) Ipcommission,Nvl(Commission_Amtchief,0) Commission_Amtchief,B.mh_code  " & _
                       " from patsurgery A,misdocsurcom_mast B " & _
                       " where  A.SR_CODE =B.SR_CODE " & _
                       " and A.Src_Chdocode =B.DO_CODE " & _
                       " and A.PTC_MHCODE =B.MH_CODE  " & _
                       " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                       " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_Chdocode In (" & sDocCodes & ")   "
                sSql = sSql & "  And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                           " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amtchief")) = True, 0, dtRead.Rows(i)("Commission_Amtchief"))

                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        ' The update is not narrowed by sr_code. Each rate row rewrites every
                        ' qualifying surgery of that Src_Chdocode doctor at that MH_CODE in the
                        ' window. When a doctor has rates for several SR_CODE values, the row
                        ' processed last decides the stored share for all of them.
                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set src_Docshper = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set src_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_ChdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        ' Writes the same src_Docshper or src_Docshamt columns, limited to
                        ' surgeries whose Disbillmast row has admit type P. The previous pass
                        ' covered the rest.
                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set src_Docshper = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set src_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_ChdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & "And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If
                ' Repeats the surgery pattern for the doctor in Src_1sdocode, reading com_1stasst,
                ' pcom_1stasst and Commission_Amt1stasst and writing SRC_1STASSTSHPER or
                ' SRC_1STASSTSHAMT. A doctor named in two role columns of one surgery has each
                ' role's share set independently from that role's rates.
                sSql = "Select A.Src_1sdocode doc_code,A.sr_code,Nvl(com_1stasst,0)commission,Nvl(pcom_1stasst,0) Ipcommission,Nvl(Commission_Amt1stasst,0) Commission_Amt1stasst,B.mh_code  " & _
                           " from patsurgery A,misdocsurcom_mast B " & _
                           " where  A.SR_CODE =B.SR_CODE " & _
                           " and A.Src_1sdoCode =B.DO_CODE " & _
                           " and A.PTC_MHCODE =B.MH_CODE  " & _
                           " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                           " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_1sdocode In (" & sDocCodes & ")   "
                sSql = sSql & " And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                               " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        ' The percentage columns are aliased to Commission and Ipcommission in
                        ' every surgery select. The amount column keeps a role-specific name, so
                        ' this read is the only one that changes between the role loops.
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt1stasst")) = True, 0, dtRead.Rows(i)("Commission_Amt1stasst"))

                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_1STASSTSHPER = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_1STASSTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_1SdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & "And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_1STASSTSHPER = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_1STASSTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_1SdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Repeats the pattern for Src_2Ndocode with the com_2stasst family. Because the
                ' join includes DO_CODE and MH_CODE, a surgery contributes a row only when that
                ' role's doctor has a rate for its SR_CODE at its PTC_MHCODE.
                sSql = "Select A.Src_2Ndocode doc_code,A.sr_code,Nvl(com_2stasst,0)commission,Nvl(pcom_2stasst,0) Ipcommission,Nvl(Commission_Amt2stasst,0) Commission_Amt2stasst,B.mh_code  " & _
                       " from patsurgery A,misdocsurcom_mast B " & _
                       " where  A.SR_CODE =B.SR_CODE " & _
                       " and A.Src_2NdoCode =B.DO_CODE " & _
                       " and A.PTC_MHCODE =B.MH_CODE  " & _
                       " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                       " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_2Ndocode In (" & sDocCodes & ")   "
                sSql = sSql & " And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                               " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt2stasst")) = True, 0, dtRead.Rows(i)("Commission_Amt2stasst"))

                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_2STASSTSHPER = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_2STASSTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_2NdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_2STASSTSHPER = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_2STASSTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_2NdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If


                ' Repeats the pattern for Src_3Rdocode with the com_3stasst family. A surgery
                ' whose Src_3Rdocode is NULL matches no DO_CODE in the join and so yields no row.
                sSql = "Select A.Src_3Rdocode doc_code,A.sr_code,Nvl(com_3stasst,0)commission,Nvl(pcom_3stasst,0) Ipcommission,Nvl(Commission_Amt3stasst,0) Commission_Amt3stasst,B.mh_code  " & _
                       " from patsurgery A,misdocsurcom_mast B " & _
                       " where  A.SR_CODE =B.SR_CODE " & _
                       " and A.Src_3RdoCode =B.DO_CODE " & _
                       " and A.PTC_MHCODE =B.MH_CODE  " & _
                       " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                       " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_3Rdocode In (" & sDocCodes & ")   "
                sSql = sSql & " And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                               " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt3stasst")) = True, 0, dtRead.Rows(i)("Commission_Amt3stasst"))

                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_3STASSTSHPER = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_3STASSTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_3RdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_3STASSTSHPER = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_3STASSTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_3RdoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Repeats the pattern for Src_Gudocode, reading the com_guest family of rates and
                ' writing SRC_GUESTSHPER or SRC_GUESTSHAMT.
                sSql = "Select A.Src_Gudocode doc_code,A.sr_code,Nvl(com_guest,0)commission,Nvl(pcom_guest,0) Ipcommission,Nvl(Commission_Amtguest,0) Commission_Amtguest,B.mh_code  " & _
                       " from patsurgery A,misdocsurcom_mast B " & _
                       " where  A.SR_CODE =B.SR_CODE " & _
                       " and A.Src_GudoCode =B.DO_CODE " & _
                       " and A.PTC_MHCODE =B.MH_CODE  " & _
                       " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                       " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_Gudocode In (" & sDocCodes & ")   "
                sSql = sSql & " And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                               " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amtguest")) = True, 0, dtRead.Rows(i)("Commission_Amtguest"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_GUESTSHPER = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_GUESTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_GudoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & "  And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_GUESTSHPER = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_GUESTSHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_GudoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Repeats the pattern for Src_Andocode. The IN list is closed in the next
                ' statement rather than inline, which produces the same SQL text shape as the
                ' other role selects.
                sSql = "Select A.Src_Andocode doc_code,A.sr_code,Nvl(com_anse,0)commission,Nvl(pcom_anse,0) Ipcommission,Nvl(Commission_Amtanse,0) Commission_Amtanse,B.mh_code  " & _
                       " from patsurgery A,misdocsurcom_mast B " & _
                       " where  A.SR_CODE =B.SR_CODE " & _
                       " and A.Src_AndoCode =B.DO_CODE " & _
                       " and A.PTC_MHCODE =B.MH_CODE  " & _
                       " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                       " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_Andocode In ("

                sSql = sSql & sDocCodes & ")"
                sSql = sSql & "  And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                               " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amtanse")) = True, 0, dtRead.Rows(i)("Commission_Amtanse"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSESHPER = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSESHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_AndoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & "  And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If

                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSESHPER = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSESHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_AndoCode = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & "  And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Repeats the pattern for Src_Andocode2, reading the com_anse2 family and writing
                ' SRC_ANSE2SHPER or SRC_ANSE2SHAMT.
                sSql = "Select A.Src_Andocode2 doc_code,A.sr_code,Nvl(com_anse2,0)commission,Nvl(pcom_anse2,0) Ipcommission,Nvl(Commission_Amtanse2,0) Commission_Amtanse2,B.mh_code  " & _
                       " from patsurgery A,misdocsurcom_mast B " & _
                       " where  A.SR_CODE =B.SR_CODE " & _
                       " and A.Src_Andocode2 =B.DO_CODE " & _
                       " and A.PTC_MHCODE =B.MH_CODE  " & _
                       " and Nvl (A.Src_Cancel, 'N') = 'N'" & _
                       " and B.mh_code in ('" & HttpContext.Current.Session("HoCode") & "') and Src_Andocode2 In (" & sDocCodes & ")   "
                sSql = sSql & " And A.srd_date>=To_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                                               " And A.srd_date<=To_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using

                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))

                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amtanse2")) = True, 0, dtRead.Rows(i)("Commission_Amtanse2"))

                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSE2SHPER = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSE2SHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_Andocode2 = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And  Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')  "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSE2SHPER = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurgery Set SRC_ANSE2SHAMT = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And Src_Andocode2 = '" & sBillNumber & "' And PTC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & "And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & "  And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If


                ' Pairs each uncancelled Patsurgery row's Src_Chdocode with the pd_code of its
                ' uncancelled Patsurother lines, joined on Sr_Slno. Only lines dated in the window
                ' at the session's POC_MHCODE count. It then looks up Misdoccom_Mast by doctor and
                ' Pd_Code, as the Billdetl step does.
                sSql = " Select A.Doc_Code, A.Pd_Code, A.Commission,a.IpCommission,a.Commission_Amt,A.MH_CODE     From (Select Distinct (Patsurgery.Src_Chdocode) Do_Code, (Patsurother.pd_code)Pd_Code             From Patsurgery,Patsurother            Where Nvl (Patsurgery.Src_Cancel, 'N') = 'N'                  And Nvl (Patsurother.Src_Cancel, 'N') = 'N'                  And Patsurgery.Sr_Slno=Patsurother.sr_Slno "
                sSql = sSql & "    And Patsurother.Srd_Date >= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Patsurother.Srd_Date <= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Src_Chdocode In (" & sDocCodes & ")and  Patsurother.POC_MHCODE In ('" & HttpContext.Current.Session("HoCode") & "')) B, " & _
                              "         Misdoccom_Mast A " & _
                              "   Where     B.Do_Code = A.Doc_Code " & _
                              "         And B.Pd_Code = A.Pd_Code " & _
                              "         And A.Doc_Inc_Nreq = 'N' " & _
                              "Order By A.Doc_Code, A.Pd_Code,A.MH_CODE"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pd_Code")) = True, "", dtRead.Rows(i)("Pd_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurother Set src_Docshper = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurother Set src_Docshamt = " & dDocAmount & " "
                            End If

                            ' Patsurother lines are updated by pd_code and POC_MHCODE and tied to
                            ' the doctor only through their parent surgery. Their sr_slno must
                            ' belong to a Patsurgery row whose Src_Chdocode is this doctor and, in
                            ' a separate subquery, to one whose Disbillmast admit type is not P.
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And pd_code = '" & sDocCode & "'  And Patsurother.POC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And sr_slno in ( select sr_slno from patsurgery where dmc_slno in (select   Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P')) "
                            sSql = sSql & " And Sr_Slno in(select sr_slno from patsurgery where Src_Chdocode='" & sBillNumber & "') "
                            sSql = sSql & " And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If

                        ' Uses the same filters with admit type P. A line whose surgery links to a
                        ' Disbillmast row therefore falls into exactly one of the two passes.
                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurother Set src_Docshper = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurother Set src_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And pd_code = '" & sDocCode & "'  And Patsurother.POC_MHCODE = '" & ipMhcode & "' "
                            sSql = sSql & " And sr_slno in ( select sr_slno from patsurgery where dmc_slno in (select  Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N') ='P'))"
                            sSql = sSql & " And Sr_Slno in(select sr_slno from patsurgery where Src_Chdocode='" & sBillNumber & "') "
                            sSql = sSql & "And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If


                ' Pairs each uncancelled surgery's Src_Chdocode with the pc_code of its Patsurdetl
                ' lines in the window at the session's PDC_MHCODE, then joins Misdoccom_Mast on
                ' Pc_Code instead of Pd_Code. The select does not check the detail lines'
                ' Src_Cancel, but both updates below do.
                sSql = " Select A.Doc_Code, A.Pc_Code, A.Commission,a.IpCommission,a.Commission_Amt,A.MH_CODE     From (Select Distinct (Patsurgery.Src_Chdocode) Do_Code, (Patsurdetl.pc_code)Pc_Code             From Patsurgery,Patsurdetl            Where Nvl (Patsurgery.Src_Cancel, 'N') = 'N'                  And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno "
                sSql = sSql & "    And Patsurdetl.Srd_Date >= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Patsurdetl.Srd_Date <= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Src_Chdocode In (" & sDocCodes & ") and Patsurdetl.PDC_MHCODE In ('" & HttpContext.Current.Session("HoCode") & "') ) B, " & _
                              "         Misdoccom_Mast A " & _
                              "   Where     B.Do_Code = A.Doc_Code " & _
                              "         And B.Pc_Code = A.Pc_Code " & _
                              "         And A.Doc_Inc_Nreq = 'N' " & _
                              "Order By A.Doc_Code, A.Pc_Code,A.MH_CODE"


                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        ' From here on, sDocCode carries a Pc_Code, which the updates compare with
                        ' pc_code.
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pc_Code")) = True, "", dtRead.Rows(i)("Pc_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))
                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Patsurdetl Set src_Docshper = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurdetl Set src_Docshamt = " & dDocAmount & " "
                            End If
                            ' The admit-type test and the doctor test sit in one Patsurgery
                            ' subquery, so the same parent surgery must satisfy both. The P pass
                            ' below uses two separate sr_slno subqueries instead.
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And pc_code = '" & sDocCode & "' " & _
                                          " And Patsurdetl.PDC_MHCODE= '" & ipMhcode & "' " & _
                                           " And sr_slno in ( select sr_slno from patsurgery where dmc_slno in  (select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P') " & _
                                           " And  Src_Chdocode='" & sBillNumber & "') "
                            sSql = sSql & "And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Patsurdetl Set src_Docshper = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Patsurdetl Set src_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Nvl(Src_Cancel,'N') = 'N' And pc_code = '" & sDocCode & "' " & _
                                          " And Patsurdetl.PDC_MHCODE= '" & ipMhcode & "' " & _
                                           " And sr_slno in ( select sr_slno from patsurgery where dmc_slno in (select  Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N') ='P')) "
                            sSql = sSql & " And Sr_Slno in(select sr_slno from patsurgery where Src_Chdocode='" & sBillNumber & "') "
                            sSql = sSql & "And Srd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Srd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Finds distinct doctor and pc_code pairs from Disrmrentdetl lines of uncancelled
                ' Disbillmast rows dated in the window for the session's HoCode. Here the doctor
                ' comes from the Disbillmast row itself, not from a detail line.
                sSql = " Select A.Doc_Code, A.Pc_Code, A.Commission,a.IpCommission,a.Commission_Amt,A.MH_CODE     From (Select Distinct (Disbillmast.Do_code) Do_Code, (Disrmrentdetl.pc_code)Pc_Code             From Disrmrentdetl,Disbillmast "
                sSql = sSql & "            Where Nvl (Disbillmast.Dmc_Cancel, 'N') = 'N'                  And Disbillmast.Dmc_Slno = Disrmrentdetl.Dmc_Slno "
                sSql = sSql & "            And Disbillmast.Dmd_Date >= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Disbillmast.Dmd_Date <= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Disbillmast.Do_code In (" & sDocCodes & ")And Disbillmast.MH_CODE In ('" & HttpContext.Current.Session("HoCode") & "')) B, " & _
                              "         Misdoccom_Mast A " & _
                              "   Where     B.Do_Code = A.Doc_Code " & _
                              "         And B.Pc_Code = A.Pc_Code " & _
                              "         And A.Doc_Inc_Nreq = 'N' " & _
                              "Order By A.Doc_Code, A.Pc_Code,A.MH_CODE"

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pc_Code")) = True, "", dtRead.Rows(i)("Pc_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Disrmrentdetl Set rdn_Docshper= " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Disrmrentdetl Set rdn_Docshamt= " & dDocAmount & " "
                            End If
                            ' Apart from pc_code, every filter is checked on the parent
                            ' Disbillmast row. The subquery opened here is closed by the last
                            ' parenthesis of the next statement, which keeps the Dmd_Date window
                            ' inside it.
                            sSql = sSql & "Where pc_code = '" & sDocCode & "' " & _
                                           " And Dmc_Slno in(select Dmc_slno from Disbillmast where MH_CODE='" & ipMhcode & "' and Do_Code='" & sBillNumber & "' and Nvl (Disbillmast.Dmc_Cancel, 'N') = 'N' and Nvl(DMC_ADMITTYPE,'N')<>'P' "
                            sSql = sSql & " And Dmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Dmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Disrmrentdetl Set rdn_Docshper= " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Disrmrentdetl Set rdn_Docshamt= " & dDocAmount & " "
                            End If
                            ' The admit-type test is a second Dmc_Slno subquery beside the one
                            ' holding MH_CODE, doctor, cancel flag and date. A line is updated
                            ' only when its Dmc_Slno passes both.
                            sSql = sSql & "Where pc_code = '" & sDocCode & "' And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') And Dmc_Slno in(select Dmc_slno from Disbillmast where MH_CODE='" & ipMhcode & "' and Do_Code='" & sBillNumber & "' and Nvl (Disbillmast.Dmc_Cancel, 'N') = 'N' "
                            sSql = sSql & " And Dmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Dmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Ipparam is listed without any join condition, so every Ipparam row pairs with
                ' each qualifying bill and supplies its Ipc_Nucode as the Pc_Code looked up in
                ' Misdoccom_Mast. The Disroomdetl lines only decide which bills qualify.
                sSql = " Select A.Doc_Code, A.Pc_Code, A.Commission,a.IpCommission,a.Commission_Amt,A.MH_CODE     From (Select Distinct (Disbillmast.Do_code) Do_Code, (Ipparam.Ipc_Nucode)Pc_Code             From Disroomdetl,Disbillmast,Ipparam            Where Nvl (Disbillmast.Dmc_Cancel, 'N') = 'N'                  And Disbillmast.Dmc_Slno = Disroomdetl.Dmc_Slno "
                sSql = sSql & " And Disbillmast.Dmd_Date >= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Disbillmast.Dmd_Date <= " & _
                              "                        To_Date ( " & _
                              "                           '" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59', " & _
                              "                           'dd/MM/yyyy hh24:mi:ss') " & _
                              "                 And Do_code In (" & sDocCodes & ")And Disbillmast.MH_CODE In ('" & HttpContext.Current.Session("HoCode") & "')) B, " & _
                              "         Misdoccom_Mast A " & _
                              "   Where     B.Do_Code = A.Doc_Code " & _
                              "         And B.Pc_Code = A.Pc_Code " & _
                              "         And A.Doc_Inc_Nreq = 'N' " & _
                              "Order By A.Doc_Code, A.Pc_Code,A.MH_CODE"


                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using

                If dtRead.Rows.Count > 0 Then

                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Doc_Code")) = True, "", dtRead.Rows(i)("Doc_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pc_Code")) = True, "", dtRead.Rows(i)("Pc_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("ipCommission")) = True, 0, dtRead.Rows(i)("ipCommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Disroomdetl Set Drn_Docshper = " & dDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Disroomdetl Set Drn_Docshamt = " & dDocAmount & " "
                            End If
                            ' The update filters only on the parent Disbillmast row (MH_CODE,
                            ' doctor, cancel flag, admit type and date), not on any code. All
                            ' Disroomdetl lines of each qualifying bill receive this rate row's
                            ' share.
                            sSql = sSql & "Where Dmc_Slno in(select Dmc_slno from Disbillmast where MH_CODE='" & ipMhcode & "' and Do_Code='" & sBillNumber & "' and Nvl (Disbillmast.Dmc_Cancel, 'N') = 'N' And Dmc_slno in(select Dmc_slno from Disbillmast where Nvl(DMC_ADMITTYPE,'N')<>'P') "
                            sSql = sSql & " And Dmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Dmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If


                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Disroomdetl Set Drn_Docshper = " & dipDocPer & " "
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Disroomdetl Set Drn_Docshamt = " & dDocAmount & " "
                            End If
                            sSql = sSql & "Where Dmc_Slno in(select Dmc_slno from Disbillmast where MH_CODE='" & ipMhcode & "' and Do_Code='" & sBillNumber & "' and Nvl (Disbillmast.Dmc_Cancel, 'N') = 'N' And Dmc_slno in(select Dmc_slno from Disbillmast where nvl(DMC_ADMITTYPE,'N')='P') "
                            sSql = sSql & " And Dmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Dmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                            oleCommand.CommandText = sSql
                            oleCommand.ExecuteNonQuery()
                        End If
                    Next
                End If

                ' Records Tdate on every Hospital row, since there is no WHERE clause. The pattern
                ' renders a 12-hour time with an AM/PM designator to fit the mask hh:mi:ss AM, so
                ' a Tdate at midnight becomes 12:00:00 AM, which that mask reads back as midnight.
                ' The stamp becomes visible only if the whole run commits.
                sSql = "update hospital set DOC_INC_UPDTE=To_Date('" & Format(Tdate, " dd/MM/yyyy hh:mm:ss tt ") & "','dd/MM/yyyy hh:mi:ss AM')"
                oleCommand.CommandText = sSql
                oleCommand.ExecuteNonQuery()

            Else
                ' Finds distinct Scanresult.Src_Raddocode and Billdetl.Pd_code pairs for
                ' uncancelled lines in the window at the session's HoCode. Products are limited to
                ' those whose Procategory has Pcc_Type R, reached through Prodescription and
                ' Progroup. The pairs are then matched to Mis_Raddoc_Com rates, which are keyed by
                ' Do_Code and carry no Doc_Inc_Nreq filter.
                sSql = "Select a.Do_Code,a.Pd_Code,a.Commission,a.IpCommission,a.Commission_Amt,a.Mh_Code " & _
                    "From (Select Distinct (Scanresult.Src_Raddocode) Bmc_Do_Code,Billdetl.Pd_code From Billdetl,Scanresult,Procategory,Progroup,Prodescription " & _
                    "Where Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Scanresult.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code And Prodescription.Pg_Code = Progroup.Pg_Code And Progroup.Pc_Code = Procategory.Pc_Code And Procategory.Pcc_Type = 'R' And Scanresult.Src_Raddocode In (" & sDocCodes & ") " & _
                    "And Billdetl.Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                    "And Billdetl.Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') " & _
                    "And Billdetl.Mh_Code In ('" & HttpContext.Current.Session("HoCode") & "')) b,Mis_Raddoc_Com a " & _
                    "Where b.Bmc_Do_Code = a.Do_Code And b.Pd_code = a.Pd_Code  " & _
                    "Order By a.Do_Code,a.Pd_Code,a.Mh_Code "

                dtRead.Clear()
                oleCommand.CommandText = sSql
                Using reader As OleDbDataReader = oleCommand.ExecuteReader()
                    dtRead.Load(reader)
                End Using


                If dtRead.Rows.Count > 0 Then
                    For i As Integer = 0 To dtRead.Rows.Count - 1
                        sSql = ""

                        ' Mis_Raddoc_Com names its doctor column Do_Code, so this loop reads
                        ' Do_Code where the other loops read Doc_Code.
                        sBillNumber = IIf(IsDBNull(dtRead.Rows(i)("Do_Code")) = True, "", dtRead.Rows(i)("Do_Code"))
                        sDocCode = IIf(IsDBNull(dtRead.Rows(i)("Pd_Code")) = True, "", dtRead.Rows(i)("Pd_Code"))
                        dDocPer = IIf(IsDBNull(dtRead.Rows(i)("Commission")) = True, 0, dtRead.Rows(i)("Commission"))
                        dipDocPer = IIf(IsDBNull(dtRead.Rows(i)("Ipcommission")) = True, 0, dtRead.Rows(i)("Ipcommission"))
                        dDocAmount = IIf(IsDBNull(dtRead.Rows(i)("Commission_Amt")) = True, 0, dtRead.Rows(i)("Commission_Amt"))
                        ipMhcode = IIf(IsDBNull(dtRead.Rows(i)("MH_CODE")) = True, 0, dtRead.Rows(i)("MH_CODE"))

                        ' Here each update is issued inside its own branch, so no statement runs
                        ' when neither rate is positive. The percentage still takes precedence
                        ' over the amount, as on the Misdoccom_Mast path.
                        If dDocPer > 0 Or dDocAmount > 0 Then
                            If dDocPer > 0 Then
                                sSql = "Update Billdetl Set Bmn_Raddocshper = " & dDocPer & " "
                                ' A line qualifies only if a Scanresult row for its Bmc_Slno names
                                ' this doctor in Src_Raddocode for this Pd_Code at the session's
                                ' HoCode. The codes are trimmed inside that subquery but not in
                                ' the outer Pd_Code test, which still compares the untrimmed
                                ' value.
                                sSql = sSql & "Where Nvl(Bmc_Cancel,'N') = 'N' " & _
                                              "And Bmc_Slno In (Select Bmc_Slno From Scanresult Where Src_Mhcode = '" & HttpContext.Current.Session("HoCode") & "' " & _
                                              "And Pd_Code = '" & sDocCode.Trim & "' And Src_Raddocode = '" & sBillNumber.Trim & "') " & _
                                              "And Mh_Code = '" & ipMhcode & "' " & _
                                              "And Pd_Code = '" & sDocCode & "' "
                                sSql = sSql & "And Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                                oleCommand.CommandText = sSql
                                oleCommand.ExecuteNonQuery()
                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Billdetl Set Bmn_Raddocshamt = " & dDocAmount & " "
                                sSql = sSql & "Where Nvl(Bmc_Cancel,'N') = 'N' " & _
                                              "And Bmc_Slno In (Select Bmc_Slno From Scanresult Where Src_Mhcode = '" & HttpContext.Current.Session("HoCode") & "' " & _
                                              "And Pd_Code = '" & sDocCode.Trim & "' And Src_Raddocode = '" & sBillNumber.Trim & "') " & _
                                              "And Mh_Code = '" & ipMhcode & "' " & _
                                              "And Pd_Code = '" & sDocCode & "' "
                                sSql = sSql & "And Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                                oleCommand.CommandText = sSql
                                oleCommand.ExecuteNonQuery()
                            End If
                        End If

                        ' As on the Misdoccom_Mast path, this pass runs after the first and
                        ' overwrites lines whose Billmast row has Bmc_IPOP 'I' and links to a
                        ' Disbillmast row of admit type P. Those lines end with the
                        ' IpCommission-based share, or with the amount.
                        If dipDocPer > 0 Or dDocAmount > 0 Then
                            If dipDocPer > 0 Then
                                sSql = "Update Billdetl Set Bmn_Raddocshper = " & dipDocPer & " "
                                sSql = sSql & "Where Nvl(Bmc_Cancel,'N') = 'N' " & _
                                              "And Bmc_Slno In (Select Bmc_Slno From Scanresult Where Src_Mhcode = '" & HttpContext.Current.Session("HoCode") & "' " & _
                                              "And Pd_Code = '" & sDocCode.Trim & "' And Src_Raddocode = '" & sBillNumber.Trim & "') " & _
                                              "And Mh_Code = '" & ipMhcode & "' " & _
                                              "And Pd_Code = '" & sDocCode & "'  " & _
                                              " And Bmc_slno in (select Bmc_slno from Billmast where Bmc_IPOP ='I' and dmc_slno in ( "
                                sSql = sSql & " Select dmc_slno from disbillmast where nvl(DMC_ADMITTYPE,'N')='P'))"
                                sSql = sSql & "And Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                                oleCommand.CommandText = sSql
                                oleCommand.ExecuteNonQuery()

                            ElseIf dDocAmount > 0 Then
                                sSql = "Update Billdetl Set Bmn_Raddocshamt = " & dDocAmount & " "
                                sSql = sSql & "Where Nvl(Bmc_Cancel,'N') = 'N' " & _
                                              "And Bmc_Slno In (Select Bmc_Slno From Scanresult Where Src_Mhcode = '" & HttpContext.Current.Session("HoCode") & "' " & _
                                              "And Pd_Code = '" & sDocCode.Trim & "' And Src_Raddocode = '" & sBillNumber.Trim & "') " & _
                                              "And Mh_Code = '" & ipMhcode & "' " & _
                                              "And Pd_Code = '" & sDocCode & "'  " & _
                                              "And Bmc_slno in(select Bmc_slno from Billmast where Bmc_IPOP ='I' and dmc_slno in( "
                                sSql = sSql & "Select dmc_slno from disbillmast where nvl(DMC_ADMITTYPE,'N')='P'))"
                                sSql = sSql & "And Bmd_Date >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Bmd_Date <= To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                                oleCommand.CommandText = sSql
                                oleCommand.ExecuteNonQuery()
                            End If
                        End If


                    Next

                End If

                ' Stamps Tdate on Hod_Radinc_Lastupddt for every Hospital row, in the same 12-hour
                ' format as the DOC_INC_UPDTE stamp.
                sSql = "Update Hospital Set Hod_Radinc_Lastupddt = To_Date('" & Format(Tdate, " dd/MM/yyyy hh:mm:ss tt ") & "','dd/MM/yyyy hh:mi:ss AM')"
                oleCommand.CommandText = sSql
                oleCommand.ExecuteNonQuery()

            End If

            ' The commit runs only after every select and update of the chosen path has completed,
            ' so nothing is made permanent before this point.
            oleTransaction.Commit()
            oleConnection.Close()

            _isUpdated = True
        Catch ex As Exception

            ' oleTransaction is still Nothing when opening the connection or BeginTransaction
            ' threw, and then there is nothing to roll back.
            If oleTransaction IsNot Nothing Then
                If oleTransaction IsNot Nothing Then oleTransaction.Rollback()
            End If
            ' sSql still holds the last statement assigned, so that text is logged on its own
            ' before the exception details.
            settings.SaveTextToFile(sSql, Nothing, "", "")

            settings.SaveTextToFile("Method : " & _
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Failures reach the caller only through this False and the log; the exception is not
            ' rethrown, unlike the DoctorDAL methods.
            _isUpdated = False
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try

        Return _isUpdated
    End Function


End Class
