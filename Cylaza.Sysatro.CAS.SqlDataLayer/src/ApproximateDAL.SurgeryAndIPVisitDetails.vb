' Reads an inpatient's surgeries, each surgery's procedure-category and other-item lines, doctor
' visits and room rent from Oracle through OleDb, for an approximate bill. Each method opens its
' own connection from AppSettings, splices quote-doubled text and InvariantCulture dd/MM/yyyy
' dates straight into the SQL, and loads the rows into a DataTable; the room-rent method reads one
' scalar instead. The SR_SLNO column returned by GetMainSurgeryDetails is the srslno key that
' GetSurgeryProcedureDetails and GetOtherSurgery take, so a caller lists surgeries first and then
' asks for each one's lines. On any error, each method logs through AppSettings.SaveTextToFile and
' returns Nothing, and its Finally disposes the command and connection.
Imports Cylaza.Sysatro.CAS.Core.Global_vars
Imports System.Data.OleDb
Imports System.Reflection.MethodBase

Imports System.Web

Partial Public Class ApproximateDAL

#Region "Get Main Surgery Details for Approximate Bill"
    ''' <summary>
    ''' Returns one row per surgery for the IP number, hospital and date window, sorted by surgery
    ''' description. Returns Nothing on any error, unlike an empty table, which only means no
    ''' surgeries.
    ''' </summary>
    Public Function GetMainSurgeryDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = Nothing) As System.Data.DataTable
        ' One AppSettings instance supplies the connection string here and the log writer in the
        ' catch block, so nothing else has to be created on the failure path.
        Dim obj As AppSettings = New AppSettings
        ' The connection and command are created before Try so that Finally can dispose them even
        ' when Open or the query throws.
        Dim Cn As OleDbConnection = New OleDbConnection
        Dim Cm As OleDbCommand = New OleDbCommand
        Dim Strsql As String = ""
        ' Filled only on success; on failure the caller gets Nothing, not this table.
        Dim Dt As New DataTable
        Try
            ' Values are placed between single quotes in the SQL text, so each quote in them is
            ' doubled to keep the literal intact.
            mhcode = Replace(mhcode, "'", "''")
            ' Only text parameters need quote doubling. The dates come from Date values formatted
            ' with InvariantCulture, which gives digits and slashes only.
            ipno = Replace(ipno, "'", "''")
            ' The connection string is read on every call and no connection is shared between
            ' methods, so calls do not depend on each other's state.
            Cn.ConnectionString = obj.GetConnectionString
            Cn.Open()
            Cm.Connection = Cn
            ' Every charge column below reads the row's own surgery (SR_SLNO) and repeats the same
            ' date, hospital and IP number filters as the outer query, so all columns cover one
            ' window. A new filter has to go into all seven places or the columns stop agreeing.
            Strsql = "SELECT " & _
                     "  (SELECT PCC_DESC FROM PROCATEGORY WHERE PC_CODE=(SELECT IPC_OPER FROM IPPARAM WHERE MH_CODE='" & mhcode & "')) Operdesc,  "

            ' Operdesc is the same on every row: it is the category description picked by
            ' IPPARAM.IPC_OPER for the hospital. If IPPARAM held more than one row for that
            ' MH_CODE, Oracle would reject the scalar subquery and the method would return
            ' Nothing. This next subquery is correlated on SR_SLNO, so it gives the outer row's
            ' own SRN_OPERATION, with 0 for null. NVL(dmc_slno,' ') = ' ' keeps only rows whose
            ' dmc_slno is null or a single space.
            Strsql = Strsql & "  (SELECT NVL (SRN_OPERATION, 0) FROM patsurgery ps WHERE ps.SR_SLNO = patsurgery.SR_SLNO AND ps.SRC_CANCEL IS NULL AND NVL (dmc_slno, ' ')      = ' ' "

            ' A Date parameter left as Nothing holds Date.MinValue, so "<> Nothing" means a start
            ' date was given. Passing Date.MinValue on purpose also drops the lower bound.
            If ApproxStartDate <> Nothing Then
                ' The .NET mask dd/MM/yyyy and the Oracle mask dd/mm/yyyy must stay in the same
                ' order. InvariantCulture keeps the server's regional settings from changing the
                ' digits.
                Strsql = Strsql & " and srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' Closes the operamount subquery. The trailing comma after each alias links it to the
            ' next column, so removing a column means removing its comma as well.
            Strsql = Strsql & "  AND TRUNC (srd_date) <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                        "  AND PTC_MHCODE               ='" & mhcode & "' " & _
                        "  AND (IP_NO                   = '" & ipno & "') " & _
                        "  ) operamount,"

            ' Same correlated pattern as operamount, reading the operation copay amount.
            Strsql = Strsql & "  (SELECT NVL (SRN_OPERCOPAYAMT, 0) FROM patsurgery ps WHERE ps.SR_SLNO = patsurgery.SR_SLNO AND ps.SRC_CANCEL IS NULL AND NVL (dmc_slno, ' ')      = ' ' "

            ' Each of these conditional blocks appends an AND to the WHERE of the subquery opened
            ' just above it. It must stay between that subquery's opening text and its upper-bound
            ' clause, or the predicate lands in the wrong query.
            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' Ends the opercopayamount subquery with the same upper bound, hospital and IP filters
            ' as the outer query.
            Strsql = Strsql & "  AND TRUNC (srd_date) <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                              "   AND PTC_MHCODE               ='" & mhcode & "' " & _
                              "   AND (IP_NO                   = '" & ipno & "') " & _
                        "   ) opercopayamount,"

            ' Operation discount for the row's own surgery, 0 when null.
            Strsql = Strsql & "   (SELECT NVL (srn_operdis, 0) FROM patsurgery ps WHERE ps.SR_SLNO = patsurgery.SR_SLNO AND ps.SRC_CANCEL IS NULL AND NVL (dmc_slno, ' ')      = ' ' "

            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' Closes operdisc. Theatredesc is then looked up through IPPARAM.IPC_THER, in the same
            ' way as Operdesc, and the theatre amount subquery opens.
            Strsql = Strsql & "  AND TRUNC (srd_date) <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                        "   AND PTC_MHCODE               ='" & mhcode & "' " & _
                        "   AND (IP_NO                   = '" & ipno & "')" & _
                        "   ) operdisc," & _
                        "  (SELECT PCC_DESC FROM PROCATEGORY WHERE PC_CODE=(SELECT IPC_THER  FROM IPPARAM WHERE MH_CODE='" & mhcode & "')) Theatredesc," & _
                        "  (SELECT NVL (SRN_THEATER, 0) FROM patsurgery ps WHERE ps.SR_SLNO = patsurgery.SR_SLNO AND ps.SRC_CANCEL IS NULL AND NVL (dmc_slno, ' ')      = ' ' "

            ' Lower bound for theateramount, identical to the one used in every other charge
            ' subquery.
            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            Strsql = Strsql & "  AND TRUNC (srd_date) <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                        "  AND PTC_MHCODE               ='" & mhcode & "' " & _
                        "  AND (IP_NO                   = '" & ipno & "') " & _
                         "   ) theateramount,"

            ' Theatre copay amount for the row's own surgery.
            Strsql = Strsql & "   (SELECT NVL (SRN_THERCOPAYAMT, 0) FROM patsurgery ps WHERE ps.SR_SLNO = patsurgery.SR_SLNO AND ps.SRC_CANCEL IS NULL AND NVL (dmc_slno, ' ')      = ' ' "

            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            Strsql = Strsql & "  AND TRUNC (srd_date) <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                        "  AND PTC_MHCODE               ='" & mhcode & "' " & _
                        "  AND (IP_NO                   = '" & ipno & "') " & _
                        "  ) theatercopayamount,"

            ' Theatre discount for the row's own surgery.
            Strsql = Strsql & "  (SELECT NVL (srn_theardis, 0) FROM patsurgery ps WHERE ps.SR_SLNO = patsurgery.SR_SLNO AND ps.SRC_CANCEL IS NULL AND NVL (dmc_slno, ' ')      = ' ' "

            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' AMOUNT sums the nine charge fields and subtracts the three discounts. For example,
            ' operation 5000, theatre 2000 and chief 1000, with operation discount 500 and theatre
            ' discount 200, give 8000 - 700 = 7300. The GROUP BY includes sr_slno and Pk_Code, so
            ' a group usually holds one row; if several rows shared every grouped value, AMOUNT
            ' would add them up. Tottax is not aggregated, which is why the same expression is
            ' repeated in the GROUP BY.
            Strsql = Strsql & "  AND TRUNC (srd_date) <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                        "  AND PTC_MHCODE               ='" & mhcode & "' " & _
                        "   AND (IP_NO                   = '" & ipno & "') " & _
                        "  ) theaterdisamount," & _
                         "  patsurgery.sr_slno, patsurgery.sr_code,To_Char(Patsurgery.Srd_Date,'dd/MM/yyyy') Srd_Date, " & _
                        "  patsurgery.IP_NO , " & _
                        "  surmast.SRC_DESC,NVL(SRN_OPERATION, 0)SRN_OPERATION, NVL(SRN_THEATER, 0)SRN_THEATER,NVL(SRN_OPERCOPAYAMT, 0)SRN_OPERCOPAYAMT," & _
                        "  NVL(SRN_THERCOPAYAMT, 0)SRN_THERCOPAYAMT,nvl(SRN_THEARDIS,'0') SRN_THEARDIS,nvl(SRN_OPERDIS,'0')SRN_OPERDIS, " & _
                        " sum((NVL(SRN_OPERATION, 0) + NVL(SRN_THEATER, 0) + NVL(SRN_CHIEF, 0) + NVL(SRN_1STASST, 0) + NVL(SRN_2NDASST, 0) + NVL(SRN_3RDASST, 0) + NVL(SRN_GUEST, 0) + NVL(SRN_ANTEST, 0) + NVL(SRN_ANTEST2, 0)) - (NVL(srn_operdis, 0) + NVL(srn_theardis, 0) + NVL(SRN_ANTDIS, 0))) AMOUNT, " & _
                        "  patsurgery.PTC_MHCODE, nvl(patsurgery.SRN_THERCOPAYAMT,'0')SRN_THERCOPAYAMT,nvl(patsurgery.SRN_OPERCOPAYAMT,'0')SRN_OPERCOPAYAMT, " & _
                        " Nvl(SRN_OPERTOTTAX,0) + Nvl(SRN_THEATTOTTAX,0) Tottax,PATSURGERY.Pk_Code " & _
                        "FROM PATSURGERY, " & _
                        "  surmast " & _
                        "WHERE (patsurgery.SRC_CANCEL      IS NULL) " & _
                        "AND NVL (patsurgery.dmc_slno, ' ') = ' ' "

            ' The outer query's lower bound matches the subqueries', so the outer rows and their
            ' per-row charge columns cover the same days.
            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and patsurgery.srd_date>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' TRUNC on the upper bound keeps every time on fromdate itself, and the lower bound
            ' starts at 00:00:00 of the start date, so both end days count in full.
            Strsql = Strsql & "AND TRUNC (patsurgery.srd_date)   <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                        "AND patsurgery.PTC_MHCODE          ='" & mhcode & "' " & _
                        "AND (patsurgery.IP_NO              = '" & ipno & "') " & _
                        "AND patsurgery.sr_code             =surmast.sr_code(+) " & _
                        "GROUP BY patsurgery.sr_slno, " & _
                        "patsurgery.sr_code,Patsurgery.Srd_Date, " & _
                        " patsurgery.IP_NO, " & _
                        "patsurgery.srn_theardis, " & _
                        "patsurgery.SRN_THEATER, " & _
                        "patsurgery.srn_operdis," & _
                        "patsurgery.SRN_OPERATION ," & _
                        " surmast.SRC_DESC,SRN_OPERCOPAYAMT,SRN_THERCOPAYAMT, " & _
                        " patsurgery.PTC_MHCODE,SRN_THEARDIS,SRN_OPERDIS,NVL(SRN_OPERTOTTAX,0) + NVL(SRN_THEATTOTTAX,0),PATSURGERY.Pk_Code " & _
                        "ORDER BY surmast.SRC_DESC ASC "

            ' The SQL carries every value as a literal, so the command has no parameters to set.
            Cm.CommandText = Strsql
            ' Load reads everything before the Using closes the reader, so the table stays usable
            ' after the connection is disposed.
            Using Dmr As OleDbDataReader = Cm.ExecuteReader
                Dt.Load(Dmr)
            End Using
            Return Dt
        Catch ex As Exception

            ' objAppExcept is just the same AppSettings instance under another name.
            Dim objAppExcept As AppSettings = obj

            ' This log line reads HttpContext.Current.Request, so it only works inside an ASP.NET
            ' request. Called from anywhere else, the catch block itself throws and the caller
            ' gets that exception instead of Nothing.
            objAppExcept.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A Nothing result means failure. Callers must test for it before reading Rows,
            ' because an empty table is also a valid result.
            Return Nothing
        Finally
            ' Finally also runs after Return, so the connection is closed on success and on
            ' failure alike.
            Cm.Dispose()
            ' Disposing the connection also closes it. The command is disposed first, while its
            ' connection still exists.
            Cn.Dispose()
        End Try
    End Function
#End Region

#Region "Get Surgery Procedure Details for Approximate Bill"
    ''' <summary>
    ''' Returns the procedure-category lines of one surgery serial number. Both date bounds are
    ''' optional here, and an omitted bound means no limit on that side.
    ''' </summary>
    Public Function GetSurgeryProcedureDetails(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String, Optional ByVal fromdate As Date = Nothing, Optional ByVal ApproxStartDate As Date = Nothing) As System.Data.DataTable
        Dim obj As AppSettings = New AppSettings
        Dim Cn As OleDbConnection = New OleDbConnection
        Dim Cm As OleDbCommand = New OleDbCommand
        Dim Strsql As String = ""
        Dim Dt As New DataTable
        Try
            ' Only srslno and mhcode enter this SQL, so only they are quote-doubled.
            srslno = Replace(srslno, "'", "''")
            mhcode = Replace(mhcode, "'", "''")
            Cn.ConnectionString = obj.GetConnectionString
            Cn.Open()
            Cm.Connection = Cn
            ' Amounts are summed per category, with AMOUNT being amount minus discount. For
            ' example, lines of 300 and 200 with discounts 50 and 0 give SRN_AMOUNT 500,
            ' srn_discount 50 and AMOUNT 450. The (+) outer join keeps lines whose PC_CODE has no
            ' PROCATEGORY row, with a null PCC_DESC; with ASC ordering, Oracle puts those rows
            ' last. Pk_Code comes from the parent Patsurgery row, so it is the same for every
            ' category.
            Strsql = "SELECT PATSURDETL.PC_CODE, " & _
                        "  PROCATEGORY.PCC_DESC,sum(NVL (patsurdetl.RPN_COPAYMENT, 0)) RPN_COPAYMENT,SUM(NVL (PATSURDETL.SRN_AMOUNT, 0)) SRN_AMOUNT,sum(NVL(patsurdetl.srn_discount, 0)) srn_discount," & _
                        "  SUM((NVL (PATSURDETL.SRN_AMOUNT, 0) - NVL (patsurdetl.srn_discount, 0))) AMOUNT,SUM(NVL(PSN_TOTTAX,0)) TOTTAX, " & _
                        "  PATSURDETL.PDC_MHCODE,(Select Pk_Code From Patsurgery Where Sr_Slno = Patsurdetl.Sr_Slno) Pk_Code " & _
                        "FROM PATSURDETL , " & _
                        "  PROCATEGORY " & _
                        "WHERE PATSURDETL.PC_CODE=PROCATEGORY.PC_CODE(+)  " & _
                        "  AND PATSURDETL.SR_SLNO  ='" & srslno & "' and PATSURDETL.PDC_MHCODE='" & mhcode & "'  "

            ' These bounds test PATSURDETL's own SRD_DATE, not the surgery's date. A surgery dated
            ' before the window can therefore still contribute lines dated inside it.
            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and PATSURDETL.SRD_DATE>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            If fromdate <> Nothing Then
                ' 23:59:59 with a DATE column takes in the whole end day, just as TRUNC does in
                ' the other methods.
                Strsql = Strsql & " and  PATSURDETL.SRD_DATE<=to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            End If

            ' RPN_COPAYMENT is grouped on its raw value, so one category whose lines carry
            ' different copayments comes back as several rows.
            Strsql = Strsql & "  group BY PATSURDETL.PC_CODE, " & _
                        "  PROCATEGORY.PCC_DESC, " & _
                        "  PATSURDETL.PDC_MHCODE, patsurdetl.RPN_COPAYMENT,Patsurdetl.Sr_Slno " & _
                        "ORDER BY PROCATEGORY.PCC_DESC ASC "
            Cm.CommandText = Strsql
            Using Dmr As OleDbDataReader = Cm.ExecuteReader
                Dt.Load(Dmr)
            End Using
            Return Dt
        Catch ex As Exception
            Dim objAppExcept As AppSettings = obj
            objAppExcept.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Same failure convention as the other methods: log the error, then return Nothing
            ' rather than an empty table.
            Return Nothing
        Finally
            Cm.Dispose()
            Cn.Dispose()
        End Try
    End Function
#End Region

#Region "Get Other Surgery for Approximate Bill"
    ''' <summary>
    ''' Returns the other-item lines of one surgery serial number, summed per item code.
    ''' </summary>
    Public Function GetOtherSurgery(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String, Optional ByVal fromdate As Date = Nothing, Optional ByVal Approxfromdate As Date = Nothing) As System.Data.DataTable
        Dim obj As AppSettings = New AppSettings
        Dim Cn As OleDbConnection = New OleDbConnection
        Dim Cm As OleDbCommand = New OleDbCommand
        Dim Strsql As String = ""
        Dim Dt As New DataTable
        Try
            ' Only srslno enters this SQL, so it is the only value escaped here.
            srslno = Replace(srslno, "'", "''")
            Cn.ConnectionString = obj.GetConnectionString
            Cn.Open()
            Cm.Connection = Cn
            ' AMOUNT is the stored amount, and the returned PDN_AMOUNT adds the discount back onto
            ' it. A stored 900 with discount 100 gives AMOUNT 900 and PDN_AMOUNT 1000.
            Strsql = "SELECT sum(NVL (PATSUROTHER.PDN_AMOUNT, 0)) AMOUNT,SUM(NVL(PSN_TOTTAX,0)) TOTTAX, SUM( NVL (PATSUROTHER.PDN_AMOUNT, 0) + nvl(PATSUROTHER.SRN_DISCOUNT,0)) PDN_AMOUNT,sum(nvl(PATSUROTHER.SRN_DISCOUNT,0)) SRN_DISCOUNT, " & _
                     "  patsurother.PD_CODE, " & _
                     "  PRODESCRIPTION.PDC_DESC,(Select Pk_Code From Patsurgery Where Sr_Slno = Patsurother.Sr_Slno) Pk_Code " & _
                    "FROM patsurother, " & _
                    "  PRODESCRIPTION " & _
                    "WHERE patsurother.PD_CODE = PRODESCRIPTION.PD_CODE " & _
                    "  AND patsurother.SR_SLNO ='" & srslno & "' "
            ' Despite its name, Approxfromdate is the lower bound here, the role that
            ' ApproxStartDate plays in the other methods.
            If Approxfromdate <> Nothing Then
                Strsql = Strsql & " and  patsurother.SRD_DATE>=to_date('" & Approxfromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            End If
            If fromdate <> Nothing Then
                Strsql = Strsql & " and  patsurother.SRD_DATE<=to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            End If
            ' PRODESCRIPTION is an inner join, unlike the outer join to PROCATEGORY for
            ' procedures, so lines whose PD_CODE has no description are dropped. Grouping by
            ' Sr_Slno lets the correlated Pk_Code subquery refer to it.
            Strsql = Strsql & " group by patsurother.PD_CODE,PRODESCRIPTION.PDC_DESC,Patsurother.Sr_Slno " & _
                              "ORDER BY PRODESCRIPTION.PDC_DESC ASC "
            Cm.CommandText = Strsql
            Using Dmr As OleDbDataReader = Cm.ExecuteReader
                Dt.Load(Dmr)
            End Using
            Return Dt
        Catch ex As Exception
            Dim objAppExcept As AppSettings = obj
            objAppExcept.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing on failure, so the caller can tell an error from a surgery with no
            ' other items.
            Return Nothing
        Finally
            Cm.Dispose()
            Cn.Dispose()

        End Try
    End Function
#End Region

#Region "Get IP Visit Details for Approximate Bill"
    ''' <summary>
    ''' Returns the doctor visit lines for the IP number and window, oldest first. Visits whose
    ''' doctor is not active ('Y') or whose visit type has no VISITYPE row are left out.
    ''' </summary>
    Public Function GetIPVisitDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = Nothing) As System.Data.DataTable
        Dim obj As AppSettings = New AppSettings
        Dim Cn As OleDbConnection = New OleDbConnection
        Dim Cm As OleDbCommand = New OleDbCommand
        Dim Strsql As String = ""
        Dim Dt As New DataTable
        Try
            mhcode = Replace(mhcode, "'", "''")
            ipno = Replace(ipno, "'", "''")
            Cn.ConnectionString = obj.GetConnectionString
            Cn.Open()
            Cm.Connection = Cn
            ' AMOUNT is the rate minus the discount amount; a rate of 800 with a discount of 100
            ' gives 700. pcc_desc repeats on every row, taken from the hospital's
            ' IPPARAM.IPC_VSCODE. Null RPC_SCHEME, SVC_PACKAGE and Pk_Code come back as 'N', and
            ' null copayment and percentages come back as '0'.
            Strsql = "SELECT  PATVISIT.IP_NO, " & _
                     "  TO_CHAR(PATVISIT.VSD_DATE,'dd/MM/yyyy')VSD_DATE,VISITYPE.VSC_DESC  VISITTYPE,  " & _
                     "  (select pcc_desc from PROCATEGORY WHERE PC_CODE = (SELECT IPC_VSCODE FROM IPPARAM WHERE MH_CODE='" & mhcode & "')) pcc_desc, " & _
                     "  DOCTOR.DOC_NAME, " & _
                     "  DOCTOR.DOC_ALIAS, " & _
                     "  NVL(PATVISIT.RPC_SCHEME,'N')RPC_SCHEME, " & _
                     "  NVL(PATVISIT.INS_SLNO,'')INS_SLNO, " & _
                     "  nvl(PATVISIT.SVC_PACKAGE,'N')SVC_PACKAGE, " & _
                     "  PATVISIT.DO_CODE, " & _
                     "  PATVISIT.VSN_RATE, " & _
                     "  PATVISIT.VSN_DISAMT, " & _
                     "  NVL(VSN_COPAYMENT,'0')VSN_COPAYMENT,NVL(VSN_DISPER,'0') ConPerc,nvl(VSN_COPAYMENTPER,'0')VSN_COPAYMENTPER, " & _
                     "  (NVL(PATVISIT.VSN_RATE, 0) - NVL (PATVISIT.VSN_DISAMT, 0)) AMOUNT, " & _
                     "  PATVISIT.IVC_MHCODE MHCODE,NVL(PATVISIT.VSN_TOTTAX,0) TOTTAX,Nvl(Patvisit.Pk_code,'N') Pk_Code  " & _
                     "FROM PATVISIT , " & _
                     "  DOCTOR,VISITYPE " & _
                     "WHERE PATVISIT.VSC_CANCEL IS NULL "

            ' Same dmc_slno rule as for surgeries: only visits where it is null or a single space
            ' are counted.
            Strsql = Strsql & "AND NVL (PATVISIT.dmc_slno, ' ') = ' ' "

            If ApproxStartDate <> Nothing Then
                Strsql = Strsql & " and PATVISIT.VSD_DATE>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If

            ' DOCTOR and VISITYPE are inner joins, so a visit needs a matching row in both. The
            ' GROUP BY lists every selected column and nothing is summed, so two identical visit
            ' rows, with the same date and time, doctor, type, rates and codes, collapse into one
            ' row and are billed once. Ordering uses the full VSD_DATE, so visits on one day
            ' follow their time of day.
            Strsql = Strsql & "AND TRUNC (PATVISIT.VSD_DATE)  <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') " & _
                     "AND IVC_MHCODE ='" & mhcode & "' " & _
                     "AND PATVISIT.DO_CODE =DOCTOR.DO_CODE " & _
                     "AND PATVISIT.VS_CODE=VISITYPE.VS_CODE " & _
                     "AND PATVISIT.IP_NO = '" & ipno & "' " & _
                     "AND DOCTOR.DOC_STATUS ='Y' " & _
                     "GROUP BY PATVISIT.IP_NO, " & _
                     "PATVISIT.VSD_DATE, " & _
                     " VISITYPE.VSC_DESC, " & _
                     " DOCTOR.DOC_NAME, " & _
                     " DOCTOR.DOC_ALIAS, " & _
                     "PATVISIT.RPC_SCHEME, " & _
                     "PATVISIT.INS_SLNO, " & _
                     " PATVISIT.SVC_PACKAGE, " & _
                      " PATVISIT.DO_CODE, " & _
                    "PATVISIT.VSN_RATE, " & _
                    "PATVISIT.VSN_DISAMT, " & _
                    "VSN_COPAYMENT, " & _
                    "VSN_DISPER, " & _
                    "VSN_COPAYMENTPER, " & _
                    "PATVISIT.IVC_MHCODE, " & _
                    "PATVISIT.VSN_TOTTAX,Nvl(Patvisit.Pk_code,'N')  " & _
                    "ORDER BY PATVISIT.VSD_DATE asc "

            Cm.CommandText = Strsql
            Using Dmr As OleDbDataReader = Cm.ExecuteReader
                Dt.Load(Dmr)
            End Using
            ' The Finally block below still disposes the command and connection after this Return.
            Return Dt
        Catch ex As Exception
            Dim objAppExcept As AppSettings = obj
            objAppExcept.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing on failure; an empty table only means there were no matching visits.
            Return Nothing
        Finally
            Cm.Dispose()
            Cn.Dispose()
        End Try
    End Function
#End Region

#Region "Get the Patent Rent Amount based on a Date Range"
    ''' <summary>
    ''' Returns the room rent from Fn_Getroomrentamount as text with decimalCount decimals. It
    ''' returns Nothing on error.
    ''' </summary>
    Public Function GetPatientRommRentAmount(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, Optional ByVal decimalCount As Integer = 2, Optional ByVal dStartDate As Date = Nothing, Optional ByVal dEndDate As Date = Nothing) As String
        ' Holds the formatted result text, built by FormatNumber on success.
        Dim Amt As String
        Dim obj As AppSettings = New AppSettings
        Dim Cn As OleDbConnection = New OleDbConnection
        Dim Cm As OleDbCommand = New OleDbCommand
        Dim strgetrent As String = ""
        Try
            ' All four text arguments are placed in quotes in the SQL, so each has its quotes
            ' doubled.
            rmslno = Replace(rmslno, "'", "''")
            occcupby = Replace(occcupby, "'", "''")
            ipno = Replace(ipno, "'", "''")
            mhcode = Replace(mhcode, "'", "''")
            Cn.ConnectionString = obj.GetConnectionString
            Cn.Open()
            Cm.Connection = Cn

            ' A missing bound is sent to the function as SQL Null rather than a date. What Null
            ' means is up to the function.
            If dStartDate <> Nothing Then
                ' Arguments are passed in this order: room serial, occupant, IP number, hospital,
                ' start date, end date. This branch leaves the Nvl( and Fn_Getroomrentamount(
                ' parentheses open; the end-date branch below closes both, so the two If blocks
                ' only form valid SQL together. The start date is sent without a time, so TO_DATE
                ' gives midnight of that day.
                strgetrent = "Select Nvl(Fn_Getroomrentamount('" & rmslno & "' ,'" & occcupby & "' ,'" & ipno & "','" & mhcode & "',To_Date('" & dStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            Else
                ' A start date left at Nothing, which is Date.MinValue, is sent as Null.
                strgetrent = "Select Nvl(Fn_Getroomrentamount('" & rmslno & "' ,'" & occcupby & "' ,'" & ipno & "','" & mhcode & "',Null "
            End If

            If dEndDate <> Nothing Then
                ' Closes the function call, applies the '0' default, and selects from Dual,
                ' Oracle's one-row table, so that exactly one value comes back.
                strgetrent = strgetrent & ",To_Date('" & dEndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')),'0')  From Dual "
            Else
                ' A missing end date is also sent as Null before the same closing text.
                strgetrent = strgetrent & ",Null),'0') From Dual "
            End If
            Cm.CommandText = strgetrent
            ' "& """ turns a DBNull or Nothing result into an empty string, which Val reads as 0.
            ' Grouping is off, so 1234.5 with two decimals becomes "1234.50", not "1,234.50".
            Amt = FormatNumber(Val(Cm.ExecuteScalar() & ""), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ' FormatNumber uses the current culture's decimal separator, so the text can differ by
            ' server locale. A null from the function goes through Nvl to '0' and, with two
            ' decimals, comes back as "0.00".
            Return Amt
        Catch ex As Exception
            Dim objAppExcept As AppSettings = obj
            objAppExcept.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here means failure; "0.00"-style text means the function found no rent.
            Return Nothing
        Finally
            Cm.Dispose()
            Cn.Dispose()
        End Try
    End Function
#End Region

End Class
