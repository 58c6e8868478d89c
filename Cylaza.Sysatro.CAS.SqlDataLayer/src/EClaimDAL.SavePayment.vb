' Posts e-claim remittance lines against a receipt collection. For each requested detail in the
' DTO, GetDenialdetl supplies the remittance rows, and one OleDb transaction per detail walks them
' while a running receipt balance is carried from row to row. Each row is split into a claim
' amount and an extra amount. The method inserts a Recpcollectiondetl row, optionally inserts
' procedure-level Recpcollectionprocdetls rows, then updates the Recpcollectionmast totals, the
' ECLAIMFULLYPAID and ECLAIMDENIAL flags and the ECLAIMDENIALMAST settled amounts. Every statement
' binds positional parameters through AddOleDbValue, so the call order must match the order of the
' '?' placeholders in the SQL text.
Imports System.Web
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.CoreObjects

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns "1" when all details are posted, "0" after logging and rolling back on any
    ''' exception, or "Balance 0" when the receipt balance runs out part way through. chkexneg is
    ''' passed to GetDenialdetl and also decides whether procedure-level rows are written.
    ''' </summary>
    Public Function SavePayment(ByVal RecpcollectionDto As RecpcollectionDto, ByVal chkexneg As Boolean) As String

        Dim i As Integer = 0
        Dim oAppsettings As New AppSettings()
        ' One connection and one command are shared by every statement in the method. Parameters
        ' are cleared before each new statement, because stale parameters would shift the
        ' positional bindings.
        Dim conn As New Data.OleDb.OleDbConnection
        Dim GcTrans As Data.OleDb.OleDbTransaction
        Dim cmd As New Data.OleDb.OleDbCommand
        ' This is the receipt's remaining balance. It is read once per detail and then tracked in
        ' memory, being reduced after each row so the next row sees what is left.
        Dim RcnBalamt As Double
        Dim Rcncode As String
        Dim Cncode As String
        ' This is the part of a row posted as Rcn_Amount. It also feeds RcnAmt for the following
        ' row.
        Dim Cnamount As Double
        ' This is the part of a row posted as the extra amount (Rcn_Extamt in the detail row,
        ' Rcn_Etcamt in the master).
        Dim collamount As Double
        ' Holds the row's bill date first and is then replaced by the To_Date SQL expression for
        ' that date, or by "NULL".
        Dim rclaimamt As String
        Dim rcn_extamt As Double
        Dim MoveGrp As Double
        Dim RcnAmt As Double
        Dim coll1date As String
        Dim holcd As String
        Dim bilno As String
        Dim claimbillno As String
        Dim billamount As Double
        Dim cnslno As String
        Dim chktransferno As Double
        Dim ptno As String
        Dim ptname As String
        Dim netamt As Double
        Dim transferno As String
        Dim actualamt As Double
        Dim actsetamt As Double
        Dim remactualamt As Double
        Dim remactsetamt As Double
        Dim pendamt As Double
        Dim transdate As String
        Dim denialdate As String
        Dim denialdate1 As String
        Dim collpamt As Double
        Dim chkpatientgroup As String
        ' Converts the Boolean to the "Y"/"N" form that the procedure-level checks compare
        ' against.
        Dim chkexnegflag As String = If(chkexneg, "Y", "N")
        Dim pd_set As String
        Dim pccode As String
        Dim bmdate As String
        Dim esettled As String
        Dim sString As String
        ' "Y" adds an mh_code filter when the master balance is reset.
        Dim mulhosp As String = GetMultihosp()
        Dim ds1 As DataSet
        Dim dtColDay As DataTable
        ' Month offsets from GetCollDay. They are added to the bill date to build the two report
        ' dates stored on procedure rows.
        Dim Day1 As Integer
        Dim Day2 As Integer

        ' The connection is opened before the Try, so an exception from Open reaches the caller
        ' directly instead of being logged and returned as "0".
        conn.ConnectionString = oAppsettings.GetConnectionString()
        conn.Open()
        cmd.Connection = conn
        Try

            ' Each requested detail is processed separately and gets its own transaction, which is
            ' committed before the next detail starts.
            For Each dtoRcpcollectionDetl As Cylaza.Sysatro.CAS.Core.RecpcollectionDetlDto In RecpcollectionDto.RequestedComponents

                ds1 = New DataSet
                dtColDay = New DataTable
                ' Re-read for every detail. If the table has no rows, Day1 and Day2 keep their
                ' previous values, which start at 0.
                dtColDay = GetCollDay()
                If dtColDay.Rows.Count > 0 Then
                    Day1 = IIf(IsDBNull(dtColDay.Rows(0)("Day1")), 0, dtColDay.Rows(0)("Day1"))
                    Day2 = IIf(IsDBNull(dtColDay.Rows(0)("Day2")), 0, dtColDay.Rows(0)("Day2"))
                End If
                ' ds1 always holds exactly one table: the remittance rows to post for this detail.
                ds1.Tables.Add(GetDenialdetl(dtoRcpcollectionDetl.Modules, dtoRcpcollectionDetl.cuscode, dtoRcpcollectionDetl.PayDate1, dtoRcpcollectionDetl.remno, dtoRcpcollectionDetl.strferenceno, dtoRcpcollectionDetl.chkrej, chkexneg))

                Dim Cnamt As Double
                If ds1.Tables(0).Rows.Count > 0 Then
                    ' A transaction starts only when there are rows, so a detail with no rows
                    ' writes nothing. A failure in a later detail rolls back only that detail, and
                    ' earlier details stay committed.
                    GcTrans = conn.BeginTransaction
                    cmd.Transaction = GcTrans

                    For dscount As Integer = 0 To ds1.Tables(0).Rows.Count - 1

                        ' bilno (ACT_BILLNO) is the key used against the ECLAIM tables and
                        ' GetProDetails. claimbillno (BILLNO) is what goes into
                        ' Recpcollectiondetl.Billno.
                        bilno = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("ACT_BILLNO")), "", ds1.Tables(0).Rows(dscount)("ACT_BILLNO"))
                        claimbillno = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("BILLNO")), "", ds1.Tables(0).Rows(dscount)("BILLNO"))
                        cnslno = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("Bmcslno")), "", ds1.Tables(0).Rows(dscount)("Bmcslno"))
                        transferno = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("REM_NO")), "", ds1.Tables(0).Rows(dscount)("REM_NO"))
                        ptname = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("PTC_PTNAME")), "", ds1.Tables(0).Rows(dscount)("PTC_PTNAME"))
                        ptno = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("PT_NO")), "", ds1.Tables(0).Rows(dscount)("PT_NO"))
                        netamt = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("Netamt")), 0, ds1.Tables(0).Rows(dscount)("Netamt"))
                        rcn_extamt = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("Extraamt")), 0, ds1.Tables(0).Rows(dscount)("Extraamt"))
                        holcd = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("OU_CODE")), "", ds1.Tables(0).Rows(dscount)("OU_CODE"))
                        Cncode = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("CN_CODE")), "", ds1.Tables(0).Rows(dscount)("CN_CODE"))
                        ' Cnamt is the row's net amount minus its extra amount. For example,
                        ' Netamt 500 and Extraamt 50 give 450. It drives the full-or-partial
                        ' branch choice and the ECLAIMDENIALMAST amounts.
                        Cnamt = Double.Parse(netamt) - Double.Parse(rcn_extamt)
                        pendamt = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("pendamt")), 0, ds1.Tables(0).Rows(dscount)("pendamt"))
                        billamount = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("billamount")), 0, ds1.Tables(0).Rows(dscount)("billamount"))
                        collpamt = IIf(IsDBNull(ds1.Tables(0).Rows(dscount)("collamount")), 0, ds1.Tables(0).Rows(dscount)("collamount"))

                        ' Dates are formatted in the invariant culture and inlined as Oracle
                        ' To_Date expressions. denialdate and denialdate1 are the bill date moved
                        ' forward by Day1 and Day2 months, so Day1 = 3 gives a date three months
                        ' after the bill date. A null bill date makes all three values the SQL
                        ' literal NULL.
                        If Not IsDBNull(ds1.Tables(0).Rows(dscount)("BILLDATE")) Then
                            rclaimamt = ds1.Tables(0).Rows(dscount)("BILLDATE")
                            coll1date = ds1.Tables(0).Rows(dscount)("BILLDATE")
                            denialdate = "To_Date('" + CDate(rclaimamt).AddMonths(Day1).ToString("dd-MM-yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy  hh:mi:ss am')"
                            denialdate1 = "To_Date('" + CDate(rclaimamt).AddMonths(Day2).ToString("dd-MM-yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy  hh:mi:ss am')"
                            rclaimamt = "To_Date('" + CDate(rclaimamt).ToString("dd-MM-yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy  hh:mi:ss am')"
                        Else
                            rclaimamt = "NULL"
                            denialdate = "NULL"
                            denialdate1 = "NULL"
                        End If
                        ' transdate is used both as the inserted settlement date and in the
                        ' PAYDATE filters on ECLAIMDENIALMAST. When PAYDATE is null, the filter
                        ' becomes PAYDATE = NULL, which matches no rows in SQL.
                        If Not IsDBNull(ds1.Tables(0).Rows(dscount)("PAYDATE")) Then
                            transdate = ds1.Tables(0).Rows(dscount)("PAYDATE")
                            transdate = "To_Date('" + CDate(transdate).ToString("dd-MM-yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy  hh:mi:ss am')"
                        Else
                            transdate = "NULL"
                        End If

                        ' On the first row, the amount already posted comes from GetRcnAmt. On
                        ' later rows it grows by the previous row's Cnamount. It is only used in
                        ' the reset test below.
                        If dscount = 0 Then
                            RcnAmt = Val(GetRcnAmt(dtoRcpcollectionDetl.rccslno, dtoRcpcollectionDetl.Batchno))
                        Else
                            RcnAmt = RcnAmt + Cnamount
                        End If
                        ' The balance is fetched from the database only on the first row. After
                        ' that it is carried in memory through the adjustment at the end of each
                        ' row.
                        If dscount = 0 Then
                            RcnBalamt = Val(GetRcnBalAmt(dtoRcpcollectionDetl.rccslno, ""))
                        End If
                        ' Handles a receipt where nothing has been posted, the stored balance is
                        ' 0, and the DTO's oribalamt equals orginaltot. The master balance is
                        ' seeded from oribalamt, so oribalamt 1000 makes Rcn_Balamt and RcnBalamt
                        ' 1000 before posting continues.
                        If RcnAmt = 0 AndAlso RcnBalamt = 0 AndAlso dtoRcpcollectionDetl.oribalamt = dtoRcpcollectionDetl.orginaltot Then
                            ' The parameters bind in the order of the placeholders: balance,
                            ' Rcc_Slno, Rc_No, then the optional mh_code.
                            cmd.Parameters.Clear()
                            sString = " update recpcollectionmast set Rcn_Balamt=? where Rcc_Slno = ? and  Rc_No = ?"
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.oribalamt)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.Batchno)
                            If mulhosp = "Y" Then
                                sString = sString + " AND recpcollectionmast.mh_code=? "
                                AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                            End If
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()
                            RcnBalamt = dtoRcpcollectionDetl.oribalamt
                        End If
                        ' A zero balance commits whatever this detail has written so far and
                        ' returns immediately. The remaining rows and any remaining details are
                        ' not processed, and the Finally block still disposes the connection.
                        If RcnBalamt = 0 Then
                            SavePayment = "Balance 0"
                            GcTrans.Commit()
                            Return SavePayment
                        End If
                        ' If the balance exceeds the row's Cnamt, the whole net amount is posted
                        ' in this branch. Otherwise the partial branch below posts only what the
                        ' balance allows.
                        If RcnBalamt > Cnamt Then
                            If dscount = 0 Then
                                ' Rcn_Sl for the first row comes from GetRcnSl. Each later row
                                ' adds 1 to it. The value is inlined into the insert and shared
                                ' with the procedure rows of the same row.
                                Rcncode = Val(GetRcnSl(dtoRcpcollectionDetl.rccslno))
                            Else
                                Rcncode = Val(Rcncode) + 1
                            End If
                            ' When the bill is already fully collected, a negative Cnamt posts the
                            ' whole net amount as Cnamount, and a non-negative Cnamt posts it all
                            ' as extra. For example, bill 1000, collected 1000, net 200 and extra
                            ' 0 give Cnamount 0 and collamount 200.
                            If collpamt >= billamount Then
                                If Cnamt < 0 Then
                                    Cnamount = netamt
                                    collamount = 0
                                Else
                                    Cnamount = 0
                                    collamount = netamt
                                End If
                            Else
                                ' When the net amount is more than the outstanding amount, only
                                ' the outstanding part is posted as Cnamount and the rest becomes
                                ' extra. For example, bill 1000, collected 700 and net 450 give
                                ' Cnamount 300 and collamount 150 when Extra is not "Y".
                                If netamt > Math.Round(billamount - collpamt, 2) Then
                                    ' If the "Extra" appSetting is missing, it is treated as "N".
                                    ' Only "Y" switches Cnamount to the collected amount.
                                    Dim Extra As String = System.Configuration.ConfigurationManager.AppSettings("Extra")
                                    If IsNothing(Extra) Then
                                        Extra = "N"
                                    End If
                                    If Extra = "Y" Then
                                        Cnamount = collpamt
                                    Else
                                        Cnamount = Math.Round(billamount - collpamt, 2)
                                    End If
                                    collamount = Math.Round(netamt - Cnamount, 2)
                                Else
                                    ' When the net amount fits within the outstanding amount, all
                                    ' of it is posted as Cnamount and nothing as extra.
                                    Cnamount = netamt
                                    collamount = 0
                                End If
                            End If

                            ' pendamt is recomputed here and overrides the value read from the
                            ' row. It is what stays outstanding after this payment, floored at 0.
                            ' Outstanding 300 with net 100 gives 200, and outstanding 300 with net
                            ' 450 gives 0.
                            If billamount > collpamt Then
                                chktransferno = Math.Round(billamount - collpamt, 2)
                                If chktransferno < netamt Then
                                    pendamt = 0
                                Else
                                    pendamt = Math.Round(chktransferno - netamt, 2)
                                End If
                            Else
                                pendamt = 0
                            End If

                            ' The column list and the VALUES clause must stay aligned. Some values
                            ' are positional parameters and some are inlined literals, so any new
                            ' column needs both a matching value position and, if it uses '?', an
                            ' AddOleDbValue call at the same point.
                            sString = "Insert Into Recpcollectiondetl (Rcc_Slno,Modules,Rcn_Sl,Rc_No,Rcd_Date, "
                            sString = sString & "Moduleslno,Ou_Code,Cn_Code,Rcn_Amount,Rcn_Disput,Pt_No,Ip_No,Ptc_Ptname, "
                            sString = sString & "Rcc_Cancel,Billno,Billdate,Rdn_Discount,Rcd_Entereddate,Rcc_Type, "
                            sString = sString & "Rcn_Pendamt,Rcn_Extamt,Rcc_Remarks,Rcc_Claimno,Rcc_Claimstatus, "
                            sString = sString & "Rjc_Code,Us_Code,Rjc_Reason,mh_code,E_PAYREFERNCENO,E_PAYSETTLEMENTDATE,REM_NO) "
                            cmd.Parameters.Clear()
                            ' Rcc_Slno, Modules and Rc_No are bound, and Rcn_Sl is inlined.
                            ' Rcd_Date is copied from the master row through a subquery, and that
                            ' subquery's own placeholders are bound next.
                            sString = sString & "Values (?,?," & Rcncode & ",?, "
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.Modules)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rcno)
                            If chkpatientgroup = "Y" Then
                                sString = sString & "(SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? AND MH_CODE=?),"
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                            Else
                                sString = sString & "(SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =?),"
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            End If
                            ' The three placeholders are Moduleslno, Ou_Code and Cn_Code, and
                            ' Rcn_Amount is inlined as Cnamount.
                            sString = sString & "?,?,?," & Cnamount & ", "
                            AddOleDbValue(cmd, cnslno)
                            AddOleDbValue(cmd, holcd)
                            AddOleDbValue(cmd, Cncode)
                            ' The values map to Rcn_Disput 0, Pt_No, Ip_No NULL, Ptc_Ptname,
                            ' Rcc_Cancel 'N' and Billno, and Billdate is the inlined bill date
                            ' expression.
                            sString = sString & "0,?,NULL,?,'N',?," & rclaimamt & ", "
                            AddOleDbValue(cmd, ptno)
                            AddOleDbValue(cmd, ptname)
                            AddOleDbValue(cmd, claimbillno)
                            ' Rdn_Discount is 0, and Rcd_Entereddate uses the database clock.
                            sString = sString & "0,sysdate, "
                            ' Rcc_Type is 'E', followed by the computed pending amount and the
                            ' extra amount.
                            sString = sString & "'E'," & pendamt & "," & collamount & ","
                            ' Remarks, claim number, claim status and rejection code are empty
                            ' strings. Us_Code comes from the session UserCode, and Rjc_Reason is
                            ' empty.
                            sString = sString & "'','','','',?,'', "
                            ' A missing session value raises an exception here, which is caught
                            ' below, rolled back and reported as "0".
                            AddOleDbValue(cmd, HttpContext.Current.Session("UserCode").ToString().Trim())
                            ' mh_code comes from the session HoCode, followed by the payment
                            ' reference, the settlement date expression and the remittance number.
                            sString = sString & "?,?," & transdate & ",?)"
                            AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.strferenceno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()
                            sString = ""
                            ' Procedure-level breakdown rows are written only when chkexneg was
                            ' true.
                            If chkexnegflag = "Y" Then
                                Dim ds2 As New DataSet
                                ' Procedure rows are looked up by module, payment reference,
                                ' actual bill number and remittance number.
                                ds2.Tables.Add(GetProDetails(dtoRcpcollectionDetl.Modules, dtoRcpcollectionDetl.strferenceno, bilno, dtoRcpcollectionDetl.remno))
                                If ds2.Tables(0).Rows.Count > 0 Then
                                    For CountPro As Integer = 0 To ds2.Tables(0).Rows.Count - 1
                                        Dim oDtoRecpcollectionPro As New Cylaza.Sysatro.CAS.Core.RecpcollectionProDto
                                        Dim ds3 As New DataSet
                                        Dim pre_rcn As String = ""
                                        Dim pdcode1 As String = ""
                                        Dim serialno As String
                                        Dim bmno As String

                                        ' On the first remittance row, the procedure serial Rpn_Sl
                                        ' starts from GetRpnSl for the receipt.
                                        If dscount = 0 Then
                                            pre_rcn = Val(GetRpnSl(dtoRcpcollectionDetl.rccslno))
                                        Else
                                            pre_rcn = Val(pre_rcn) + 1
                                        End If
                                        pdcode1 = IIf(IsDBNull(ds2.Tables(0).Rows(CountPro)("PD_CODE")), "", ds2.Tables(0).Rows(CountPro)("PD_CODE"))
                                        ' The procedure's eSettled amount is written as its
                                        ' Rpn_Amount in this full-posting branch.
                                        MoveGrp = IIf(IsDBNull(ds2.Tables(0).Rows(CountPro)("eSettled")), 0, ds2.Tables(0).Rows(CountPro)("eSettled"))
                                        serialno = IIf(IsDBNull(ds2.Tables(0).Rows(CountPro)("SerialNo")), "", ds2.Tables(0).Rows(CountPro)("SerialNo"))
                                        pccode = IIf(IsDBNull(ds2.Tables(0).Rows(CountPro)("PC_CODE")), "", ds2.Tables(0).Rows(CountPro)("PC_CODE"))
                                        pd_set = IIf(IsDBNull(ds2.Tables(0).Rows(CountPro)("SerialCode")), "", ds2.Tables(0).Rows(CountPro)("SerialCode"))
                                        bmno = IIf(IsDBNull(ds2.Tables(0).Rows(CountPro)("BmNo")), "", ds2.Tables(0).Rows(CountPro)("BmNo"))
                                        ' BmNo is left-padded with zeros to six characters, so
                                        ' "123" becomes "000123". It is written into the procedure
                                        ' row's Billno column.
                                        bmno = bmno.PadLeft(6, "0")

                                        If Not IsDBNull(ds2.Tables(0).Rows(CountPro)("BmDate")) Then
                                            bmdate = ds2.Tables(0).Rows(CountPro)("BmDate")
                                            bmdate = "To_Date('" + CDate(bmdate).ToString("dd-MM-yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy  hh:mi:ss am')"
                                        Else
                                            bmdate = "NULL"
                                        End If

                                        ' The row links to the Recpcollectiondetl row above
                                        ' through the same Rcncode. Its two report dates are the
                                        ' bill date shifted by Day1 and Day2 months, and MH_CODE
                                        ' appears in the column list only when the matching value
                                        ' is also added.
                                        sString = "Insert Into Recpcollectionprocdetls (Rcc_Slno,Rcn_Sl,Rpn_Sl,Rcd_Date,Modules,Moduleslno, "
                                        sString = sString & "Pt_No,Ptc_Ptname,Billno,Billdate,PD_CODE,Rpn_Amount, "
                                        If chkpatientgroup = "Y" Then
                                            sString = sString & " MH_CODE,  "
                                        End If
                                        sString = sString & " SerialNo, Pc_Code, "
                                        sString = sString & " Serialcode,Us_Code,Rcd_Entereddate,Coll_Comm_Reptdate1,Coll_Comm_Reptdate2,Rcc_Cancel) "
                                        cmd.Parameters.Clear()
                                        ' Rcn_Sl and Rpn_Sl are inlined. Only Rcc_Slno and the
                                        ' Rcd_Date subquery values are bound at this point.
                                        sString = sString & "Values (?," & Rcncode & "," & pre_rcn & ", "
                                        AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                        If chkpatientgroup = "Y" Then
                                            sString = sString & "(SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? AND MH_CODE=?) , "
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                        Else
                                            sString = sString & "(SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? ) , "
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                        End If

                                        sString = sString & "?,?,?, "
                                        AddOleDbValue(cmd, dtoRcpcollectionDetl.Modules)
                                        AddOleDbValue(cmd, cnslno)
                                        AddOleDbValue(cmd, ptno)
                                        ' Billdate is the inlined BmDate expression, PD_CODE is
                                        ' bound, and Rpn_Amount is the inlined eSettled amount.
                                        sString = sString & "?,?," & bmdate & ",?," & MoveGrp & ", "
                                        AddOleDbValue(cmd, ptname.Trim())
                                        AddOleDbValue(cmd, bmno)
                                        AddOleDbValue(cmd, pdcode1)
                                        If chkpatientgroup = "Y" Then
                                            sString = sString & "?,"
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                        End If
                                        ' These four placeholders correspond, in order, to
                                        ' SerialNo, Pc_Code, Serialcode and Us_Code.
                                        sString = sString & "?,?,?,?,"
                                        AddOleDbValue(cmd, serialno)
                                        AddOleDbValue(cmd, pccode)
                                        AddOleDbValue(cmd, pd_set)
                                        AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                        sString = sString & "sysdate, "
                                        sString = sString & "" & denialdate & "," & denialdate1 & ",'N')"
                                        cmd.CommandText = sString
                                        cmd.ExecuteNonQuery()
                                    Next
                                End If
                            End If
                            ' The new balance is computed in VB and inlined, while the running
                            ' totals accumulate in SQL with Nvl so a null column counts as 0. For
                            ' example, balance 1000 with Cnamount 300 and collamount 150 leaves
                            ' 550.
                            sString = "Update Recpcollectionmast Set Rcn_Balamt =  " & RcnBalamt - Cnamount - collamount & ", "
                            sString = sString & "Rcn_Amount = Nvl(Rcn_Amount,0) + " & Cnamount & ", "
                            sString = sString & "Rcn_Etcamt = Nvl(Rcn_Etcamt,0) + " & collamount & ", "
                            sString = sString & "Rcd_Pendamt = Nvl(Rcd_Pendamt,0) + " & pendamt & ", "
                            ' The detail-entry date uses the application server's clock, not
                            ' sysdate.
                            sString = sString & "Rcd_Detlentdate = To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am') "
                            sString = sString & "Where Rcc_Slno = ? and mh_code=?"
                            cmd.Parameters.Clear()
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            ' Matching is by payment reference, actual bill number and remittance
                            ' number, not by the claim BILLNO.
                            sString = "Update ECLAIMFULLYPAID Set PRPC_COLLECTION = 'Y' " & _
                              " Where REFERENCENO = ? AND BILLNO = ? AND REM_NO=? "
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.strferenceno)
                            AddOleDbValue(cmd, bilno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                            If chkpatientgroup = "Y" Then
                                sString += " and mh_code=?"
                                AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                            End If
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            sString = "Update ECLAIMDENIAL Set PRPC_COLLECTION = 'Y' " +
                                        " Where REFERENCENO = ? AND BILLNO = ? AND REM_NO=?  "
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.strferenceno)
                            AddOleDbValue(cmd, bilno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                            If chkpatientgroup = "Y" Then
                                sString += " and mh_code=?"
                                AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                            End If
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()

                            Dim ds As New DataSet
                            Dim ds1DUP As New DataSet
                            ds1DUP.Clear()
                            ' The denial master's current actual and settled amounts are read for
                            ' this pay date, bill and row remittance number. If no row is
                            ' returned, the values from an earlier row stay in place because the
                            ' variables live for the whole method.
                            ds.Tables.Add(GetActualsettleamt(transdate, bilno, transferno))
                            If ds.Tables(0).Rows.Count > 0 Then
                                actualamt = If(IsDBNull(ds.Tables(0).Rows(0)("ACTUAL_AMOUNT")), 0, Val(ds.Tables(0).Rows(0)("ACTUAL_AMOUNT")))
                                actsetamt = If(IsDBNull(ds.Tables(0).Rows(0)("SETTLED_AMOUNT")), 0, Val(ds.Tables(0).Rows(0)("SETTLED_AMOUNT")))
                            End If

                            ' While the settled amount is below the actual amount, Cnamt is added
                            ' to it. For example, actual 1000 and settled 400 with Cnamt 450 give
                            ' 850. Otherwise both columns are reset to this row's Cnamt.
                            If actualamt > actsetamt Then
                                cmd.Parameters.Clear()
                                sString = "Update ECLAIMDENIALMAST Set  SETTLED_AMOUNT=" & actsetamt + Cnamt & _
                                " Where PAYDATE =" & transdate & "  AND BILLNO = ? AND REM_NO=?  "
                                AddOleDbValue(cmd, bilno)
                                AddOleDbValue(cmd, transferno)
                                If chkpatientgroup = "Y" Then
                                    sString += " and mh_code=?"
                                    AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                                End If
                                cmd.CommandText = sString
                                cmd.ExecuteNonQuery()
                            Else
                                cmd.Parameters.Clear()
                                sString = "Update ECLAIMDENIALMAST Set ACTUAL_AMOUNT = " & Cnamt & " , SETTLED_AMOUNT=" & Cnamt & _
                               " Where PAYDATE =" & transdate & "  AND BILLNO = ? AND REM_NO=?  "
                                AddOleDbValue(cmd, bilno)
                                AddOleDbValue(cmd, transferno)
                                If chkpatientgroup = "Y" Then
                                    sString += " and mh_code=?"
                                    AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                                End If
                                cmd.CommandText = sString
                                cmd.ExecuteNonQuery()
                            End If

                        ElseIf RcnBalamt <= Cnamt Then
                            Dim rem_Cnamount As Double
                            rem_Cnamount = RcnBalamt
                            Dim netamtborder As Double
                            netamtborder = Cnamt - RcnBalamt

                            If dscount = 0 Then
                                Rcncode = Val(GetRcnSl(dtoRcpcollectionDetl.rccslno))
                            Else
                                Rcncode = Val(Rcncode) + 1
                            End If
                            ' For a bill that is already fully collected, the whole remaining
                            ' balance is posted as extra.
                            If collpamt >= billamount Then
                                Cnamount = 0
                                collamount = RcnBalamt
                            Else
                                ' The balance is split between the outstanding amount and extra.
                                ' For example, balance 400, bill 1000 and collected 700 give
                                ' Cnamount 300 and collamount 100 when Extra is not "Y".
                                If RcnBalamt > Math.Round(billamount - collpamt, 2) Then

                                    Dim Extra As String = System.Configuration.ConfigurationManager.AppSettings("Extra")
                                    If IsNothing(Extra) Then
                                        Extra = "N"
                                    End If
                                    If Extra = "Y" Then
                                        Cnamount = collpamt
                                    Else
                                        Cnamount = Math.Round(billamount - collpamt, 2)
                                    End If

                                    collamount = Math.Round(RcnBalamt - Cnamount, 2)
                                Else
                                    ' A balance within the outstanding amount is posted entirely
                                    ' as Cnamount.
                                    Cnamount = RcnBalamt
                                    collamount = 0
                                End If
                            End If
                            ' Same floor-at-zero rule as the full branch, but measured against the
                            ' balance actually posted instead of the net amount.
                            If billamount > collpamt Then
                                chktransferno = Math.Round(billamount - collpamt, 2)
                                If chktransferno < RcnBalamt Then
                                    pendamt = 0
                                Else
                                    pendamt = Math.Round(chktransferno - RcnBalamt, 2)
                                End If
                            Else
                                pendamt = 0
                            End If
                            ' This has the same column and value layout as the full-branch insert,
                            ' so both must change together.
                            sString = "Insert Into Recpcollectiondetl (Rcc_Slno,Modules,Rcn_Sl,Rc_No,Rcd_Date, "
                            sString = sString & "Moduleslno,Ou_Code,Cn_Code,Rcn_Amount,Rcn_Disput,Pt_No,Ip_No,Ptc_Ptname, "
                            sString = sString & "Rcc_Cancel,Billno,Billdate,Rdn_Discount,Rcd_Entereddate,Rcc_Type, "
                            sString = sString & "Rcn_Pendamt,Rcn_Extamt,Rcc_Remarks,Rcc_Claimno,Rcc_Claimstatus, "
                            sString = sString & "Rjc_Code,Us_Code,Rjc_Reason,MH_CODE,E_PAYREFERNCENO,E_PAYSETTLEMENTDATE,REM_NO) "
                            cmd.Parameters.Clear()
                            sString = sString & "Values (?,?," & Rcncode & ",?, "
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.Modules)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rcno)
                            If chkpatientgroup = "Y" Then
                                sString = sString & " (SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? AND MH_CODE=?),"
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                            Else
                                sString = sString & " (SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? ),"
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            End If
                            sString = sString & "?,?,?," & Cnamount & ", "
                            AddOleDbValue(cmd, cnslno)
                            AddOleDbValue(cmd, holcd)
                            AddOleDbValue(cmd, Cncode)
                            sString = sString & "0,?,NULL,?,'N',?," & rclaimamt & ", "
                            AddOleDbValue(cmd, ptno)
                            AddOleDbValue(cmd, ptname)
                            AddOleDbValue(cmd, claimbillno)
                            ' Rcd_Entereddate here uses the application server's clock, while the
                            ' full branch uses the database's sysdate.
                            sString = sString & "0,To_Date('" & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                            sString = sString & "'E'," & pendamt & "," & collamount & ","
                            sString = sString & "'','','','',?,'', "
                            AddOleDbValue(cmd, HttpContext.Current.Session("UserCode").ToString().Trim())
                            sString = sString & "?,?," & transdate & ",?)"
                            AddOleDbValue(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.strferenceno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()
                            If chkexnegflag = "Y" Then
                                Dim ProCodeDs As New DataSet
                                ProCodeDs.Tables.Add(GetProDetails(dtoRcpcollectionDetl.Modules, dtoRcpcollectionDetl.strferenceno, bilno, dtoRcpcollectionDetl.remno))
                                If ProCodeDs.Tables(0).Rows.Count > 0 Then
                                    For CountPro As Integer = 0 To ProCodeDs.Tables(0).Rows.Count - 1
                                        Dim MoveGrpDs As New DataSet
                                        Dim pre_rcn As String = ""
                                        Dim serviceno As String = ""
                                        Dim serialno As String
                                        Dim denialdt As String
                                        ' Each procedure row fetches its own Rpn_Sl from GetRpnSl.
                                        pre_rcn = Val(GetRpnSl(dtoRcpcollectionDetl.rccslno))
                                        serviceno = IIf(IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("PD_CODE")), "", ProCodeDs.Tables(0).Rows(CountPro)("PD_CODE"))
                                        ' eSettled is kept as text. It is parsed for the
                                        ' comparison and inlined as the amount, so a null eSettled
                                        ' becomes "" and Double.Parse throws, rolling back the
                                        ' detail.
                                        esettled = IIf(IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("eSettled")), "", ProCodeDs.Tables(0).Rows(CountPro)("eSettled"))
                                        serialno = IIf(IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("SerialNo")), "", ProCodeDs.Tables(0).Rows(CountPro)("SerialNo"))
                                        pccode = IIf(IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("PC_CODE")), "", ProCodeDs.Tables(0).Rows(CountPro)("PC_CODE"))
                                        pd_set = IIf(IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("SerialCode")), "", ProCodeDs.Tables(0).Rows(CountPro)("SerialCode"))
                                        denialdt = IIf(IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("BmNo")), "", ProCodeDs.Tables(0).Rows(CountPro)("BmNo"))
                                        denialdt = denialdt.PadLeft(6, "0")
                                        If Not IsDBNull(ProCodeDs.Tables(0).Rows(CountPro)("BmDate")) Then
                                            bmdate = ProCodeDs.Tables(0).Rows(CountPro)("BmDate")
                                            ' This branch formats BmDate with '/' separators,
                                            ' while the full branch uses '-'.
                                            bmdate = "To_Date('" + CDate(bmdate).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy  hh:mi:ss am')"
                                        Else
                                            bmdate = "NULL"
                                        End If
                                        ' Procedures are paid in order while each one's eSettled
                                        ' fits in what is left. The first one that does not fit
                                        ' gets the remainder and the loop stops. With 500
                                        ' available and procedures of 200, 250 and 300, the rows
                                        ' get 200, 250 and 50.
                                        If Double.Parse(esettled) < rem_Cnamount Then


                                            sString = "Insert Into Recpcollectionprocdetls (Rcc_Slno,Rcn_Sl,Rpn_Sl,Rcd_Date,Modules,Moduleslno, "
                                            sString = sString & "Pt_No,Ptc_Ptname,Billno,Billdate,PD_CODE,Rpn_Amount, "
                                            If chkpatientgroup = "Y" Then
                                                sString = sString & " MH_CODE, "
                                            End If
                                            sString = sString & " SerialNo, Pc_Code, "
                                            sString = sString & "Serialcode,Us_Code,Rcd_Entereddate,Coll_Comm_Reptdate1,Coll_Comm_Reptdate2,Rcc_Cancel) "
                                            cmd.Parameters.Clear()
                                            ' Rcn_Sl and Rpn_Sl are inlined around the bound
                                            ' Rcc_Slno, so the placeholder order is Rcc_Slno and
                                            ' then the Rcd_Date subquery values.
                                            sString = sString & "Values (?," & Rcncode & ", "
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                            sString = sString & "" & pre_rcn & ", "
                                            If chkpatientgroup = "Y" Then
                                                sString = sString & " (SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? AND MH_CODE=?), "
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                            Else
                                                sString = sString & " (SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? ), "
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                            End If
                                            sString = sString & "?,?,?, "
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.Modules)
                                            AddOleDbValue(cmd, cnslno)
                                            AddOleDbValue(cmd, ptno)
                                            ' Rpn_Amount is the procedure's full eSettled, because
                                            ' it fits within the remaining balance.
                                            sString = sString & "?,?," & bmdate & ",?," & esettled & ", "
                                            AddOleDbValue(cmd, ptname.Trim())
                                            AddOleDbValue(cmd, denialdt)
                                            AddOleDbValue(cmd, serviceno)
                                            If chkpatientgroup = "Y" Then
                                                sString = sString & "?,"
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                            End If
                                            sString = sString & "?,?,?,?,"
                                            AddOleDbValue(cmd, serialno)
                                            AddOleDbValue(cmd, pccode)
                                            AddOleDbValue(cmd, pd_set)
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                            sString = sString & "To_Date('" & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                                            sString = sString & "" & denialdate & "," & denialdate1 & ",'N')"
                                            cmd.CommandText = sString
                                            cmd.ExecuteNonQuery()
                                        Else
                                            ' This insert is the same as the one above except that
                                            ' Rpn_Amount is the remaining balance instead of
                                            ' eSettled.
                                            sString = "Insert Into Recpcollectionprocdetls (Rcc_Slno,Rcn_Sl,Rpn_Sl,Rcd_Date,Modules,Moduleslno, "
                                            sString = sString & "Pt_No,Ptc_Ptname,Billno,Billdate,PD_CODE,Rpn_Amount, "
                                            If chkpatientgroup = "Y" Then
                                                sString = sString & " MH_CODE, "
                                            End If
                                            sString = sString & "SerialNo, Pc_Code, "
                                            sString = sString & "Serialcode,Us_Code,Rcd_Entereddate,Coll_Comm_Reptdate1,Coll_Comm_Reptdate2,Rcc_Cancel) "
                                            cmd.Parameters.Clear()
                                            sString = sString & "Values (?," & Rcncode & ", "
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                            sString = sString & "" & pre_rcn & ", "
                                            If chkpatientgroup = "Y" Then
                                                sString = sString & " (SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? AND MH_CODE=?), "
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                            Else
                                                sString = sString & " (SELECT RCD_DATE FROM RecpcollectionMAST WHERE RCC_SLNO =? ), "
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                                            End If
                                            sString = sString & "?,?,?, "
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.Modules)
                                            AddOleDbValue(cmd, cnslno)
                                            AddOleDbValue(cmd, ptno)
                                            sString = sString & "?,?," & bmdate & ",?," & rem_Cnamount & ", "
                                            AddOleDbValue(cmd, ptname.Trim())
                                            AddOleDbValue(cmd, denialdt)
                                            AddOleDbValue(cmd, serviceno)
                                            If chkpatientgroup = "Y" Then
                                                sString = sString & "?,"
                                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                            End If
                                            sString = sString & "?,?,?,?,"
                                            AddOleDbValue(cmd, serialno)
                                            AddOleDbValue(cmd, pccode)
                                            AddOleDbValue(cmd, pd_set)
                                            AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                            sString = sString & "To_Date('" & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                                            sString = sString & "" & denialdate & "," & denialdate1 & ",'N')"
                                            cmd.CommandText = sString
                                            cmd.ExecuteNonQuery()
                                            ' Setting the loop variable to its upper bound makes
                                            ' Next end the loop after this pass, so no procedure
                                            ' after the capped one is written.
                                            CountPro = ProCodeDs.Tables(0).Rows.Count - 1
                                        End If
                                        ' What is left shrinks by each procedure's eSettled. After
                                        ' the capped row it goes negative, but the loop has
                                        ' already ended.
                                        rem_Cnamount = Math.Round(rem_Cnamount - CDbl(esettled), 2)
                                    Next
                                End If
                            End If
                            ' The new balance is RcnBalamt minus Cnamount and collamount, which
                            ' sum to RcnBalamt here, so it is written as 0 up to rounding. Unlike
                            ' the full branch, mh_code is bound from the detail's MHcode instead
                            ' of the session.
                            sString = "Update Recpcollectionmast Set Rcn_Balamt =  " & RcnBalamt - Cnamount - collamount & ", "
                            sString = sString & "Rcn_Amount = Nvl(Rcn_Amount,0) + " & Cnamount & ", "
                            sString = sString & "Rcn_Etcamt = Nvl(Rcn_Etcamt,0) + " & collamount & ", "
                            sString = sString & "Rcd_Pendamt = Nvl(Rcd_Pendamt,0) + " & pendamt & ", "
                            sString = sString & "Rcd_Detlentdate = To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am') "
                            sString = sString & "Where Rcc_Slno = ? and mh_code=?"
                            cmd.Parameters.Clear()
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.rccslno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            sString = "Update ECLAIMFULLYPAID Set PRPC_COLLECTION = 'Y' " &
                                " Where REFERENCENO = ? AND BILLNO = ? AND REM_NO=?  "
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.strferenceno)
                            AddOleDbValue(cmd, bilno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                            If chkpatientgroup = "Y" Then
                                sString += " and mh_code=?"
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                            End If
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            sString = "Update ECLAIMDENIAL Set PRPC_COLLECTION = 'Y' " & _
                                        " Where REFERENCENO = ? AND BILLNO = ? AND REM_NO=?  "
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.strferenceno)
                            AddOleDbValue(cmd, bilno)
                            AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                            If chkpatientgroup = "Y" Then
                                sString += " and mh_code=?"
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                            End If
                            cmd.CommandText = sString
                            cmd.ExecuteNonQuery()

                            Dim ds As New DataSet
                            Dim ds1DUP As New DataSet
                            ds1DUP.Clear()
                            ds1DUP.Clear()
                            ' The lookup uses the DTO's remittance number, while the full branch
                            ' uses the row's REM_NO.
                            ds.Tables.Add(GetActualsettleamt(transdate, bilno, dtoRcpcollectionDetl.remno))
                            If ds.Tables(0).Rows.Count > 0 Then
                                remactualamt = If(IsDBNull(ds.Tables(0).Rows(0)("ACTUAL_AMOUNT")), 0, Val(ds.Tables(0).Rows(0)("ACTUAL_AMOUNT")))
                                remactsetamt = If(IsDBNull(ds.Tables(0).Rows(0)("SETTLED_AMOUNT")), 0, Val(ds.Tables(0).Rows(0)("SETTLED_AMOUNT")))
                            End If

                            ' The settled amount grows by the balance actually posted. Otherwise
                            ' ACTUAL_AMOUNT becomes the row's full Cnamt and SETTLED_AMOUNT
                            ' becomes only the posted balance.
                            If remactualamt > remactsetamt Then
                                cmd.Parameters.Clear()
                                sString = "Update ECLAIMDENIALMAST Set  SETTLED_AMOUNT=" & remactsetamt + RcnBalamt & _
                               " Where PAYDATE =" & transdate & "  AND BILLNO = ? AND REM_NO=?  "
                                AddOleDbValue(cmd, bilno)
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                                If chkpatientgroup = "Y" Then
                                    sString += " and mh_code=?"
                                    AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                End If
                                cmd.CommandText = sString
                                cmd.ExecuteNonQuery()
                            Else
                                cmd.Parameters.Clear()
                                sString = "Update ECLAIMDENIALMAST Set ACTUAL_AMOUNT = " & Cnamt & " , SETTLED_AMOUNT=" & RcnBalamt & _
                               " Where PAYDATE =" & transdate & "  AND BILLNO = ? AND REM_NO=?  "
                                AddOleDbValue(cmd, bilno)
                                AddOleDbValue(cmd, dtoRcpcollectionDetl.remno)
                                If chkpatientgroup = "Y" Then
                                    sString += " and mh_code=?"
                                    AddOleDbValue(cmd, dtoRcpcollectionDetl.MHcode)
                                End If
                                cmd.CommandText = sString
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                        ' This carries the balance to the next row. After a partial posting,
                        ' Cnamount plus collamount equals the old balance, so it drops to 0 and
                        ' the next row returns "Balance 0" unless the reset condition at the top
                        ' applies first.
                        RcnBalamt = Math.Round(RcnBalamt - Cnamount - collamount, 2)
                    Next

                    ' All rows of this detail are committed together.
                    GcTrans.Commit()
                End If
            Next

            conn.Close()

            ' Assigning the integer gives the String result "1".
            SavePayment = 1
        Catch ex As Exception
            ' The log records the class, method, exception message and request URL, together with
            ' the exception object.
            oAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Rollback is attempted only when a transaction exists and is still attached to a
            ' connection. A transaction that was already committed has no connection, so earlier
            ' details are not touched.
            If GcTrans IsNot Nothing AndAlso GcTrans.Connection IsNot Nothing Then GcTrans.Rollback()
            SavePayment = 0
        Finally
            ' Runs for every exit path, including the early "Balance 0" return.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' OleDb binds '?' placeholders by position, so the "?" name is ignored and only the call order
    ''' matters. Nothing is sent as DBNull, so a missing DTO value becomes SQL NULL, and the
    ''' parameter type is inferred from the value.
    ''' </summary>
    Private Shared Sub AddOleDbValue(ByVal cmd As Data.OleDb.OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub

End Class
