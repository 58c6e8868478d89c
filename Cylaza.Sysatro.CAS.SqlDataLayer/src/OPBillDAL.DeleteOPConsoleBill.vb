' Cancels an outpatient consolidated bill, together with the bill linked to it through
' Opbillvisitdocdetl, inside one OleDb transaction that runs on a single command object. The
' function loads the bill rows first and restores customer and patient credit limits for a credit
' bill. It then runs a chain of checks: cash close, day close, refunds, credit collections,
' counter, back-days window, refund lock, posting and claims. The first check that fails jumps to
' EndProc and returns its message. When every check passes, it marks the bills cancelled, writes
' an audit row, detaches the bill serials from detail, surgery and visit tables, undoes due-bill
' settlements, cancels the matching collections and commits.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core

#End Region
Partial Public Class OPBillDAL

    ''' <summary>
    ''' Every statement runs through cmdTmp with positional '?' parameters, so each block clears the
    ''' parameter list and re-adds values in the exact order the placeholders appear in its SQL
    ''' text. The function returns "True" on success, a refusal text, or an exception message.
    ''' message is set only on success, to the deleted-bills text; on a refusal or an error it keeps
    ''' its incoming value.
    ''' </summary>
    Public Function DeleteOPConsoleBill(ByVal opcslno As String, ByVal _ApplogDTO As ApplogDto, ByRef message As String) As String

        Dim cmdTmp As New OleDb.OleDbCommand
        Dim trnTmp As OleDb.OleDbTransaction
        Dim appSettings As New AppSettings

        Dim cnTmp As New OleDb.OleDbConnection
        Dim DBFunctions As New ClassDbFunctions
        Dim strQuery As String = ""
        Dim intRCount As Integer = 0
        Dim intCount As Integer = 0
        Dim intAmount As Double = 0
        Dim rtnvalue As String

        ' Holds the requested bill and its partner bill. Row 0 supplies the visit, user, counter,
        ' hospital and dates used by the later checks.
        Dim dtOpbillmast As New DataTable
        Dim OpdBackdaysEditmode As String = ""

        Dim OpBackDays As Integer = 0

        Dim dt As New DataTable
        Dim msg As String = ""
        Dim msg1 As String = ""
        Dim ipopslno As String = ""

        Dim Billdate As String

        Dim CashStr As String
        Dim intRcount1, intLoop As Integer

        ' Adds one positional VarChar parameter; Nothing becomes DBNull so the provider sends
        ' NULL. Every value goes through this as a string.
        Dim addParam As Action(Of Object) = Sub(value) cmdTmp.Parameters.Add("?", OleDb.OleDbType.VarChar).Value = If(value, DBNull.Value)
        ' Adds one parameter per loaded bill row, in row order, to fill the placeholder list built
        ' into ipopslno. Statements whose SQL contains that list twice call this twice.
        Dim addSlnos As Action = Sub()
                                     For Each row As DataRow In dtOpbillmast.Rows
                                         addParam(row("opc_slno").ToString)
                                     Next
                                 End Sub

        Try

            ' The head-office code from the web session is passed to the credit-limit functions
            ' and used as MH_CODE for the VW_OPPARAM lookups. A missing session value becomes an
            ' empty string through Convert.ToString.
            Dim hoCode As String = Convert.ToString(HttpContext.Current.Session("HoCode"))
            cnTmp.ConnectionString = appSettings.GetConnectionString
            cnTmp.Open()
            cmdTmp.Connection = cnTmp
            ' All reads and writes below share this transaction, and it is committed only at the
            ' end of the success path. Every refusal that jumps to EndProc therefore leaves the
            ' earlier credit-limit updates uncommitted.
            trnTmp = cnTmp.BeginTransaction
            cmdTmp.Transaction = trnTmp
            ' Opbillvisitdocdetl pairs a cash serial with a credit-edit serial, and the union
            ' picks up the other side of the pair whichever serial was passed in. Opd_Date is
            ' truncated to the day, while Billdate keeps the full time for the back-days check.
            strQuery = "Select Op_Vistno,Do_Code,Opc_Slno,Op_No,Us_Code,Trunc(Opd_Date) Opd_Date,Opd_Date Billdate,Cn_Code,Opc_Claim,Mh_Code From Opbillmast " _
                       & "Where Opc_Slno In ( Select ? From dual Union All " _
                       & "Select Opc_Slnocash From Opbillvisitdocdetl Where Opc_Slnocedit = ? Union All " _
                        & "Select Opc_Slnocedit From Opbillvisitdocdetl Where Opc_Slnocash = ?) "

            cmdTmp.CommandText = strQuery
            ' The same serial fills all three placeholders of the union.
            addParam(opcslno)
            addParam(opcslno)
            addParam(opcslno)
            Using drTmp1 As OleDb.OleDbDataReader = cmdTmp.ExecuteReader
                dtOpbillmast.Load(drTmp1)
            End Using
            cmdTmp.Parameters.Clear()
            ' Builds one '?' per loaded row; for example, two rows give "?,?". This list is
            ' spliced into every IN clause below and filled by addSlnos.
            ipopslno = "?"
            For intRcount1 = 1 To dtOpbillmast.Rows.Count - 1
                ipopslno = ipopslno + ",?"
                ' The message is produced only when at least two rows exist, and it names rows 0
                ' and 1 separated by '#'. With a single bill, msg stays empty.
                msg = "Op Bill " & dtOpbillmast.Rows(0)("Op_No").ToString & " Dated on " & DBFunctions.GetDateString(dtOpbillmast.Rows(0)("Opd_Date"), "dd/MM/yyyy") & " is Deleted.." + "#"
                msg = msg & "Op Bill " & dtOpbillmast.Rows(1)("Op_No").ToString & " Dated on " & DBFunctions.GetDateString(dtOpbillmast.Rows(1)("Opd_Date"), "dd/MM/yyyy") & " is Deleted.."

            Next

            'Update Customer/Patient daily and credit limit
            Dim split() As String
            Dim dtActive As DataTable, dtDate As DataTable
            Dim splitAmount() As String
            ' Only credit bills (Opc_Cacr = 'R') return rows here, so for a cash bill the whole
            ' credit-limit block is skipped.
            strQuery = "Select Pt_No,Nvl(Opn_Actcredit,0) Opn_Actcredit,Cu_Code,Nvl(Opn_Copayded_Credit,0) Opn_Copayded_Credit, Opc_Copayded_Cucode,Ins_Slno From Opbillmast Where Opc_Slno In (" & ipopslno & ") And Opc_Cacr = 'R'"
            Dim customercode As String, dailybillamount As Double, Patientcode As String
            Dim copaycustomercode As String, dailycopaybillamount As Double, RetInstcode As String

            dtActive = New DataTable()
            cmdTmp.CommandText = strQuery
            addSlnos()
            Using dr As OleDb.OleDbDataReader = cmdTmp.ExecuteReader
                dtActive.Load(dr)
            End Using
            cmdTmp.Parameters.Clear()

            strQuery = "Select Vsd_Date From Visitkey Where Vsc_Slno = ? "
            dtDate = New DataTable()
            cmdTmp.CommandText = strQuery
            ' The visit date of the first bill's visit drives every credit-limit call. If no bill
            ' row was loaded, this Rows(0) access throws, and the Catch path rolls back and
            ' returns the exception text.
            addParam(dtOpbillmast.Rows(0)("Op_Vistno").ToString())
            Using dr As OleDb.OleDbDataReader = cmdTmp.ExecuteReader
                dtDate.Load(dr)
            End Using
            cmdTmp.Parameters.Clear()

            ' Only the first credit row is used, even when both bills of a pair are credit bills.
            If dtActive.Rows.Count > 0 Then
                dailybillamount = Convert.ToDouble(dtActive.Rows(0)("Opn_Actcredit"))
                customercode = dtActive.Rows(0)("Cu_Code").ToString()
                copaycustomercode = dtActive.Rows(0)("Opc_Copayded_Cucode").ToString()
                dailycopaybillamount = Convert.ToDouble(dtActive.Rows(0)("Opn_Copayded_Credit"))
                Patientcode = dtActive.Rows(0)("Pt_No").ToString()
                RetInstcode = dtActive.Rows(0)("Ins_Slno").ToString()

                ' The primary customer's limit is restored only when the bill has no Ins_Slno.
                If customercode <> "" And RetInstcode = "" Then
                    ' Vsd_Date is embedded in the SQL text as a dd/MM/yyyy literal and the amount
                    ' as a number, while the codes go in as parameters. The function returns a
                    ' comma-separated string, and only its first field is tested for "Y".
                    strQuery = "Select Fn_Getcustomercrlimit(?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & dailybillamount & ",?) From Dual"
                    cmdTmp.CommandText = strQuery
                    addParam(customercode)
                    addParam(hoCode)
                    Dim strValue As String = cmdTmp.ExecuteScalar.ToString()
                    cmdTmp.Parameters.Clear()

                    split = strValue.Split(",")
                    If split(0) = "Y" Then
                        ' Passes 0, the bill's credit amount and a fixed 2 to the update
                        ' procedure. This runs only when the check function answered Y.
                        strQuery = "Begin Proc_Customercrlimit_Upd(?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy'),0," & dailybillamount & ",?,2);End;"
                        cmdTmp.CommandText = strQuery
                        addParam(customercode)
                        addParam(hoCode)
                        cmdTmp.ExecuteNonQuery()
                        cmdTmp.Parameters.Clear()
                    End If

                    ' The patient's daily credit limit follows the same check-then-update pair,
                    ' keyed on patient and customer, and only for a non-blank patient number.
                    If Trim(Patientcode) <> "" Then
                        strQuery = "Select Fn_Getptdailycrlimit(?,?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & dailybillamount & ",?) From Dual"
                        cmdTmp.CommandText = strQuery
                        addParam(Patientcode)
                        addParam(customercode)
                        addParam(hoCode)
                        Dim strValue1 As String = cmdTmp.ExecuteScalar.ToString()
                        cmdTmp.Parameters.Clear()

                        splitAmount = strValue1.Split(",")
                        If splitAmount(0) = "Y" Then
                            ' Here the literal 2 comes before the head-office parameter, unlike
                            ' the customer procedure where it comes last. Keep each procedure's
                            ' argument order when editing.
                            strQuery = "Begin Proc_Ptdailycrlimit_Upd(?,?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & "0," & dailybillamount & ",2" & ",?);End;"

                            cmdTmp.CommandText = strQuery
                            addParam(Patientcode)
                            addParam(customercode)
                            addParam(hoCode)
                            cmdTmp.ExecuteNonQuery()
                            cmdTmp.Parameters.Clear()
                        End If
                    End If
                End If


                ' The co-pay deduction amount is restored against the co-pay customer with the
                ' same pair of calls, whether or not Ins_Slno is set.
                If copaycustomercode <> "" Then
                    strQuery = "Select Fn_Getcustomercrlimit(?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & dailycopaybillamount & ",?) From Dual"
                    cmdTmp.CommandText = strQuery
                    addParam(copaycustomercode)
                    addParam(hoCode)
                    Dim strValue As String = cmdTmp.ExecuteScalar.ToString()
                    cmdTmp.Parameters.Clear()

                    split = strValue.Split(",")

                    If split(0) = "Y" Then
                        strQuery = "Begin Proc_Customercrlimit_Upd(?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy'),0," & dailycopaybillamount & ",?,2);End;"

                        cmdTmp.CommandText = strQuery
                        addParam(copaycustomercode)
                        addParam(hoCode)
                        cmdTmp.ExecuteNonQuery()
                        cmdTmp.Parameters.Clear()
                    End If

                    If Trim(Patientcode) <> "" Then

                        strQuery = "Select Fn_Getptdailycrlimit(?,?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & dailycopaybillamount & ",?) From Dual"
                        cmdTmp.CommandText = strQuery
                        addParam(Patientcode)
                        addParam(copaycustomercode)
                        addParam(hoCode)
                        Dim strValue1 As String = cmdTmp.ExecuteScalar.ToString()
                        cmdTmp.Parameters.Clear()

                        splitAmount = strValue1.Split(",")
                        If splitAmount(0) = "Y" Then
                            strQuery = "Begin Proc_Ptdailycrlimit_Upd(?,?,to_date( '" & DBFunctions.GetDateString(dtDate.Rows(0)("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & "0," & dailycopaybillamount & ",2,?);End;"

                            cmdTmp.CommandText = strQuery
                            addParam(Patientcode)
                            addParam(copaycustomercode)
                            addParam(hoCode)
                            cmdTmp.ExecuteNonQuery()
                            cmdTmp.Parameters.Clear()
                        End If
                    End If

                End If

            End If


            If dtOpbillmast.Rows.Count > 0 Then
                ' Opd_Date here is the truncated day from the first query, taken from row 0.
                Billdate = IIf(IsDBNull(dtOpbillmast.Rows(0)("Opd_Date")), "", (dtOpbillmast.Rows(0)("Opd_Date")))
            End If

            Dim dtBdate As DateTime
            If Billdate <> "" Then
                DBFunctions.ConvertToDate(Billdate, dtBdate, "dd/MM/yyyy")
            End If

            ' Refuses deletion when the bill user's cash close on or after the bill day covers the
            ' serial range of either bill. Parameters are added before the range clause is
            ' appended; the order still works because the user-code placeholder comes first in the
            ' text and the serial placeholders follow it.
            strQuery = "SELECT COUNT(CASHCLOSEMAST.CMC_SLNO) "
            strQuery += "FROM CASHCLOSEMAST, "
            strQuery += "  CASHCLOSEDETL "
            strQuery += "WHERE CASHCLOSEMAST.CMC_SLNO    = CASHCLOSEDETL.CMC_SLNO "
            strQuery += "AND CASHCLOSEMAST.US_CODE       = ? "
            strQuery += "AND CASHCLOSEMAST.CMD_DATE     >= to_date( '" & DBFunctions.GetDateString(dtOpbillmast.Rows(0)("OPD_DATE"), "dd/MM/yyyy") & "','dd/mm/yyyy hh12:mi:ss AM') "
            strQuery += "AND CASHCLOSEDETL.CDC_TRANSTYPE = 'Consolidate OP Billing' "
            addParam(dtOpbillmast.Rows(0)("US_CODE").ToString)
            addParam(dtOpbillmast.Rows(0)("opc_slno").ToString)
            ' With a linked pair, each of the first two serials is tested against the closed
            ' range; a third row, if any, is not checked.
            If dtOpbillmast.Rows.Count > 1 Then
                strQuery += "AND ((? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL) OR (? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL))"
                addParam(dtOpbillmast.Rows(1)("opc_slno").ToString)
            Else
                strQuery += "AND (? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL)"
            End If
            cmdTmp.CommandText = strQuery
            intRCount = cmdTmp.ExecuteScalar
            cmdTmp.Parameters.Clear()
            ' The counter's day close is queried only when no cash close matched, using the first
            ' bill's counter code. A match in either query ends in the same refusal.
            If intRCount = 0 Then
                strQuery = "SELECT COUNT(OPDAYCLOSE.CN_CODE) "
                strQuery += "FROM OPDAYCLOSE "
                strQuery += "WHERE OPDAYCLOSE.CN_CODE = ? "
                addParam(dtOpbillmast.Rows(0)("CN_CODE").ToString)
                addParam(dtOpbillmast.Rows(0)("opc_slno").ToString)
                If dtOpbillmast.Rows.Count > 1 Then
                    strQuery += "AND ((? BETWEEN OPDAYCLOSE.DAC_OPBILLFROM AND OPDAYCLOSE.DAC_OPBILLTO) OR (? BETWEEN OPDAYCLOSE.DAC_OPBILLFROM AND OPDAYCLOSE.DAC_OPBILLTO))"
                    addParam(dtOpbillmast.Rows(1)("opc_slno").ToString)
                Else
                    strQuery += "AND (? BETWEEN OPDAYCLOSE.DAC_OPBILLFROM AND OPDAYCLOSE.DAC_OPBILLTO)"
                End If
                cmdTmp.CommandText = strQuery
                intRCount = cmdTmp.ExecuteScalar
                cmdTmp.Parameters.Clear()
            End If
            If intRCount > 0 Then
                rtnvalue = "Cannot delete this bill. User wise cash close/Day close had done"
                GoTo EndProc
            End If

            '***User wise OP Cash close / Day close check ended ***
            '***OP Refund check ***
            strQuery = "SELECT COUNT (opc_slno) "
            ' Any refund of these bills that is not cancelled (roc_cancel null or 'N') blocks
            ' deletion.
            strQuery += "FROM opbillrefundmast "
            strQuery += "WHERE opbillrefundmast.opc_slno IN (" & ipopslno & ") "
            strQuery += "AND NVL(opbillrefundmast.roc_cancel,'N')='N' "
            cmdTmp.CommandText = strQuery
            addSlnos()
            intCount = cmdTmp.ExecuteScalar
            cmdTmp.Parameters.Clear()

            If intCount > 0 Then
                rtnvalue = "Cannot delete this bill. This bill had refunded"
                GoTo EndProc
            End If
            '***OP Refund check ended ***

            '***Credit bill collection check ***
            strQuery = "SELECT NVL(SUM( DECODE(NVL(RCC_PARTIALPAY,'N'),'N',NVL(RECPCOLLECTIONDETL.RCN_AMOUNT,0),0)),0) amount "
            ' Sums collected amounts against these bills and counts 0 for rows flagged as partial
            ' payments. Only an uncancelled, non-partial collection greater than zero blocks
            ' deletion.
            strQuery += "FROM RECPCOLLECTIONMAST, "
            strQuery += "  RECPCOLLECTIONDETL "
            strQuery += "WHERE RECPCOLLECTIONMAST.RCC_SLNO          = RECPCOLLECTIONDETL.RCC_SLNO "
            strQuery += "AND MODULES                                = 'OPC' "
            strQuery += "AND MODULESLNO   IN (" & ipopslno & ") "
            strQuery += "AND NVL(RECPCOLLECTIONDETL.RCC_CANCEL,'N') = 'N'"
            cmdTmp.CommandText = strQuery
            addSlnos()
            intAmount = cmdTmp.ExecuteScalar
            cmdTmp.Parameters.Clear()

            If intAmount > 0 Then
                rtnvalue = "Cannot delete this bill. Credit bill collection had done"
                GoTo EndProc
            End If
            '***Credit bill collection check ended ***


            '***OP bills from a different counter ***
            If Len(HttpContext.Current.Session("OpCounter")) > 0 Then
                ' When the session has a counter, it must equal the first bill's counter code. A
                ' session without a counter skips this check.
                If HttpContext.Current.Session("OpCounter") <> dtOpbillmast.Rows(0)("CN_CODE").ToString Then
                    rtnvalue = "Cannot delete this bill. Counter is different"
                    GoTo EndProc
                End If
            End If
            '***OP bills from a different counter ***

            'Backdays parameters getting
            strQuery = "select NVL(OPC_BACKDAYSEDITMODE,'D')OPC_BACKDAYSEDITMODE from VW_OPPARAM where MH_CODE=?"
            ' NVL covers a null column and the If fallback covers a missing row, so the mode is
            ' "D" in both cases.
            cmdTmp.CommandText = strQuery
            addParam(hoCode)
            OpdBackdaysEditmode = If(cmdTmp.ExecuteScalar, "D")
            cmdTmp.Parameters.Clear()

            ' An empty back-days setting defaults to 365, and so does a hospital with no
            ' VW_OPPARAM row (mode "D" then, too).
            strQuery = "select NVL(OPN_BACKDAYS,365)OPN_BACKDAYS from VW_OPPARAM where MH_CODE=?"
            cmdTmp.CommandText = strQuery
            addParam(hoCode)
            OpBackDays = If(cmdTmp.ExecuteScalar, 365)
            cmdTmp.Parameters.Clear()

            ' Mode D measures the window in days and any other mode measures it in hours, against
            ' the first bill's full Billdate. Example: 2 back days checked at 10:00 on the 10th
            ' give a cutoff of 10:00 on the 8th, so a bill saved at 09:00 on the 8th is refused.
            If OpdBackdaysEditmode = "D" Then
                If System.DateTime.Now.AddDays(-OpBackDays) >= dtOpbillmast.Rows(0)("Billdate") Then
                    If OpBackDays = 1 Then
                        rtnvalue = "Cannot delete bills saved before " & OpBackDays & " day"
                    Else
                        rtnvalue = "Cannot delete bills saved before " & OpBackDays & " days"
                    End If
                    GoTo EndProc
                End If
            Else
                ' In hour mode the same number counts hours, so the default 365 allows about
                ' fifteen days.
                If System.DateTime.Now.AddHours(-OpBackDays) >= dtOpbillmast.Rows(0)("Billdate") Then
                    If OpBackDays = 1 Then
                        rtnvalue = "Cannot delete bills saved before " & OpBackDays & " hour"
                    Else
                        rtnvalue = "Cannot delete bills saved before " & OpBackDays & " hours"
                    End If
                    GoTo EndProc
                End If
            End If

            '***OP Refund bills in process ***
            strQuery = "SELECT COUNT(trc_module) "
            ' Rows in transblcklog with screen CRGN for any of these bills block deletion.
            strQuery += "FROM transblcklog "
            strQuery += "WHERE trc_module ='OP' "
            strQuery += "AND trc_screen   ='CRGN' "
            strQuery += "AND trc_pkslno   IN (" & ipopslno & ") "
            cmdTmp.CommandText = strQuery
            addSlnos()
            intAmount = cmdTmp.ExecuteScalar
            cmdTmp.Parameters.Clear()

            If intAmount > 0 Then
                strQuery = "SELECT trc_MACHINE, "
                strQuery += "  trc_OSUSER, "
                strQuery += "  trc_EDUSCODE "
                strQuery += "FROM transblcklog "
                strQuery += "WHERE trc_module ='OP' "
                strQuery += "AND trc_screen   ='CRGN' "
                strQuery += "AND trc_pkslno  IN (" & ipopslno & ")"
                cmdTmp.CommandText = strQuery
                addSlnos()
                Using drTmp1 As OleDb.OleDbDataReader = cmdTmp.ExecuteReader
                    dt.Load(drTmp1)
                End Using
                cmdTmp.Parameters.Clear()
                strQuery = "select usc_name from users where us_code=? "
                cmdTmp.CommandText = strQuery
                ' Only the first lock row is reported, by its user's name and its machine.
                addParam(dt.Rows(0)("trc_EDUSCODE").ToString)
                Dim vmUser As String = cmdTmp.ExecuteScalar
                cmdTmp.Parameters.Clear()
                rtnvalue = "This Consolidate Bill is taken for refund by " & vmUser & " Machine : " & dt.Rows(0)("trc_MACHINE").ToString
                GoTo EndProc
            End If
            '***OP Refund bills in process ended ***
            'posting check
            strQuery = "SELECT POD_DATE "
            strQuery += "FROM post "
            strQuery += "WHERE POC_FLAG = 'OPP' "
            strQuery += "AND MH_CODE=? "
            cmdTmp.CommandText = strQuery
            addParam(dtOpbillmast.Rows(0)("MH_CODE").ToString)
            Dim dpostingDate As Date

            ' A missing post row makes ExecuteScalar return Nothing, which converts to the default
            ' Date, so the check passes. A posting date on or after the bill day refuses the
            ' deletion.
            dpostingDate = cmdTmp.ExecuteScalar
            cmdTmp.Parameters.Clear()
            If dpostingDate >= dtOpbillmast.Rows(0)("OPD_DATE") Then
                rtnvalue = "Cannot delete this bill. FA posting had done "
                GoTo EndProc
            End If
            'Claim check
            intRcount = 0
            ' Any loaded bill row with a non-empty claim reference blocks deletion.
            For intLoop = 0 To dtOpbillmast.Rows.Count - 1
                If dtOpbillmast.Rows(intLoop)("OPC_CLAIM").ToString <> "" Then
                    intRcount = 1
                End If
            Next

            If intRcount = 1 Then
                rtnvalue = "Cannot delete this bill. Claim submission had done "
                GoTo EndProc
            End If


            ' Cancels all loaded bills in one statement, with apostrophes stripped from the
            ' reason. Parameters go in this order: user, reason, DA code, then the serials.
            strQuery = " UPDATE OPBILLMAST SET OPN_CANCEL = 'C',OPC_CANUSCODE=?, OPD_CANDATE=sysdate, OPC_CANREMARKS=?, OPC_CANDACODE=? WHERE OPC_SLNO IN (" & ipopslno & ")  "
            cmdTmp.CommandText = strQuery
            addParam(_ApplogDTO.US_CODE)
            addParam(_ApplogDTO.APC_REASON.Replace("'", ""))
            addParam(_ApplogDTO.DA_CODE)
            addSlnos()
            intRCount = cmdTmp.ExecuteNonQuery
            cmdTmp.Parameters.Clear()



            ' The audit row is written only when exactly one bill row was updated. Cancelling a
            ' linked pair updates two rows, so this insert is skipped.
            If intRCount = 1 Then
                With _ApplogDTO
                    strQuery = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    strQuery += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , DA_CODE, CREATED_US_CODE  "
                    strQuery += ", apc_mhcode , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) VALUES ( ? , SYSDATE ,  "
                    strQuery += "? ,to_date( ?,'dd/mm/yyyy hh12:mi:ss AM'), ? , ? , ? , ? ,  "
                    strQuery += "? , ? , ? ,?, ? , ?,?,?,?)  "
                    cmdTmp.CommandText = strQuery
                    addParam(.APC_MODULE)
                    addParam(.APC_DOCNO)
                    ' The document date is formatted with the invariant culture so its text
                    ' matches the Oracle mask dd/mm/yyyy hh12:mi:ss AM. The sixteen parameters
                    ' follow the column order of the INSERT.
                    addParam(.APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                    addParam(.APC_TYPE)
                    addParam(.APC_BEFORE)
                    addParam(.APC_ACTION)
                    addParam(.APC_AFTER)
                    addParam(.PT_NO)
                    addParam(.US_CODE)
                    addParam(.APC_REASON.Replace("'", ""))
                    addParam(.DA_CODE)
                    addParam(.CREATED_US_CODE)
                    addParam(.apc_mhcode)
                    addParam(.APC_MACHINE)
                    addParam(.APC_OSUSER)
                    addParam(.APC_MODULEFROM)
                    cmdTmp.ExecuteNonQuery()
                    cmdTmp.Parameters.Clear()
                End With
            End If


            ' From here on the bill serials are removed from advances, consolidated-visit links,
            ' receipt and bill details and surgery records, so none of those rows still points at
            ' a cancelled bill.
            strQuery = " UPDATE OPBILLADV SET OAC_CANCEL = 'Y' WHERE OPC_SLNO IN (" & ipopslno & ") AND OAC_MODULE = 'OPC'"
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            strQuery = " delete from VISIT_CONSOLIDATEBILLS where OPC_BILLSLNO IN (" & ipopslno & ") "
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            strQuery = " UPDATE RECEIPTDETL SET OPC_SLNO = NULL WHERE OPC_SLNO IN (" & ipopslno & ")   "
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()
            strQuery = " UPDATE BILLDETL SET OPC_SLNO = NULL WHERE OPC_SLNO IN (" & ipopslno & ") "
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()
            strQuery = " UPDATE PBILLDETL SET OPC_SLNO = NULL WHERE OPC_SLNO IN (" & ipopslno & ")"
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            strQuery = " update PATSURGERY set OPERATION_OPSLNO = NULL Where OPERATION_OPSLNO IN (" & ipopslno & ")"
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            strQuery = "Update Patsurgery set theater_opslno = NULL where theater_opslno IN (" & ipopslno & ")"
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            strQuery = " update patsurother set opc_slno = NULL where opc_slno IN (" & ipopslno & ")"
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()
            strQuery = " update patsurdetl set opc_slno = NULL where opc_slno IN (" & ipopslno & ")"
            cmdTmp.CommandText = strQuery
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            ' Resets the first bill's visit to not billed.
            strQuery = " Update visitkey set VSD_BILLGENERATED='N' where  VSC_SLNO= ? "
            cmdTmp.CommandText = strQuery
            addParam(dtOpbillmast.Rows(0)("OP_VISTNO").ToString())
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            ' Marks visit details 'C' only for doctors whose visit_doctors row references one of
            ' these bills as its cash or credit-edit serial. This must run before the
            ' visit_doctors reset below, which blanks the serial columns this subquery depends on.
            strQuery = " update visitdetl set VSC_STATUS ='C' where vsc_slno in ( select visitmast.vsc_slno from visitkey ,  " & _
                                    "visitmast where visitmast.VSC_SLNOUNIQ =visitkey.VSC_SLNO and visitkey.VSC_SLNO =? ) "
            strQuery = strQuery + " And Do_Code In (Select Do_Code From Visit_Doctors Where (opc_slnocash In (" & ipopslno & ") or opc_slnocedit  In (" & ipopslno & "))) "

            cmdTmp.CommandText = strQuery
            ' Parameter order: the visit number first, then the serial list twice, once for each
            ' IN clause.
            addParam(dtOpbillmast.Rows(0)("OP_VISTNO").ToString())
            addSlnos()
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            ' Clears the billing, closure and session fields on this visit's doctor rows that
            ' reference these bills.
            strQuery = "update visit_doctors set VSC_BILLSTATUS ='N' , OPC_SLNOCASH ='' , OPC_SLNOCEDIT ='' , opc_visitcompletion ='N' , CLOSED_US_CODE ='' ,  " & _
                                             "CLOSED_DATE =NULL , OPC_MACHINE ='' , OPC_OSUSER ='' , opn_orasid =NULL , opn_oraSERIAL =NULL , ops_processdt =NULL  "
            strQuery = strQuery + "where VSC_SLNOUNIQ =? "
            strQuery = strQuery + "And (opc_slnocash In (" & ipopslno & ") or opc_slnocedit  In (" & ipopslno & ")) "
            cmdTmp.CommandText = strQuery
            addParam(dtOpbillmast.Rows(0)("OP_VISTNO").ToString())
            addSlnos()
            addSlnos()
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()

            'ip bill deleting
            strQuery = "Delete From Ipreceipt Where Dmc_Slno In (Select Dbc_Moduleslno From Duebillsettleddetl Where "
            strQuery = strQuery & " Dbc_Module = 'IPC' And Dbc_Smodule = 'OPC' And Dbc_Smoduleslno In (" & ipopslno & ") "
            strQuery = strQuery & " And Mh_Code = ?) "
            strQuery = strQuery & " And Irc_Module = 'OUT PATIENT' And Ipc_Mhcode = ?"
            cmdTmp.CommandText = strQuery
            addSlnos()
            addParam(dtOpbillmast.Rows(0)("Mh_Code").ToString())
            addParam(dtOpbillmast.Rows(0)("Mh_Code").ToString())
            cmdTmp.ExecuteNonQuery()
            cmdTmp.Parameters.Clear()
            ' This value is read before the settlement rows are deleted below, because the
            ' deletion removes the rows it comes from. ExecuteScalar keeps only the first row's
            ' value, and returns Nothing when there are no rows.
            strQuery = "Select Dbc_Collrpcslno From Duebillsettleddetl Where Dbc_Smodule = 'OPC' And Dbc_Smoduleslno In ("
            strQuery = strQuery & ipopslno & ") And Mh_Code = ?"
            cmdTmp.CommandText = strQuery
            addSlnos()
            addParam(dtOpbillmast.Rows(0)("Mh_Code").ToString())
            CashStr = cmdTmp.ExecuteScalar
            cmdTmp.Parameters.Clear()
            '***Deleting due bill settlement
            strQuery = "Delete From Duebillsettleddetl Where Dbc_Smodule = 'OPC' And Dbc_Smoduleslno In ("
            strQuery = strQuery & ipopslno & ") And Mh_Code = ?"
            cmdTmp.CommandText = strQuery
            addSlnos()
            addParam(dtOpbillmast.Rows(0)("Mh_Code").ToString())
            Dim inrcash As Integer = cmdTmp.ExecuteNonQuery
            cmdTmp.Parameters.Clear()
            ' When settlement rows existed, the collection named by CashStr is cancelled in both
            ' detail and master. Otherwise, collections recorded directly against the OP bills are
            ' cancelled.
            If inrcash >= 1 Then
                strQuery = "update recpcollectiondetl set rcc_cancel = 'C' Where Rcc_Slno = ? And Mh_Code = ?"
                cmdTmp.CommandText = strQuery
                addParam(CashStr)
                addParam(dtOpbillmast.Rows(0)("Mh_Code").ToString())
                cmdTmp.ExecuteNonQuery()
                cmdTmp.Parameters.Clear()
                strQuery = "update recpcollectionmast set rcc_cancel = 'C' Where Rcc_Slno = ? And Mh_Code = ?"
                cmdTmp.CommandText = strQuery
                addParam(CashStr)
                addParam(dtOpbillmast.Rows(0)("Mh_Code").ToString())
                cmdTmp.ExecuteNonQuery()
                cmdTmp.Parameters.Clear()
            Else
                strQuery = "update recpcollectiondetl set rcc_cancel = 'C' where modules = 'OPC' "
                strQuery = strQuery & "and moduleslno in (" & ipopslno & ")"
                cmdTmp.CommandText = strQuery
                addSlnos()
                cmdTmp.ExecuteNonQuery()
                cmdTmp.Parameters.Clear()

                ' The master is cancelled through its detail rows, which still match because the
                ' previous update changed only rcc_cancel.
                strQuery = "update recpcollectionmast set rcc_cancel = 'C' where rcc_slno in "
                strQuery = strQuery & "(select rcc_slno from recpcollectiondetl where modules = 'OPC' "
                strQuery = strQuery & "and moduleslno in (" & ipopslno & "))"

                cmdTmp.CommandText = strQuery
                addSlnos()
                cmdTmp.ExecuteNonQuery()
                cmdTmp.Parameters.Clear()
            End If

            ' Makes all updates permanent; the Finally block closes the connection again.
            trnTmp.Commit()

            cnTmp.Close()


            message = msg

            rtnvalue = "True"
        Catch ex As Exception
            ' Logs the failure through AppSettings, then rolls back if the transaction was
            ' started. An exception before BeginTransaction leaves trnTmp unset.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trnTmp IsNot Nothing Then
                If trnTmp IsNot Nothing Then trnTmp.Rollback()
            End If
            ' The exception text becomes the return value, so callers receive it in place of
            ' "True".
            rtnvalue = ex.Message
        Finally
            cnTmp.Close()
        End Try
' Every refusal jumps here after the Finally block has closed the connection, so its message is
' returned with nothing committed.
EndProc:
        DeleteOPConsoleBill = rtnvalue
    End Function


End Class
