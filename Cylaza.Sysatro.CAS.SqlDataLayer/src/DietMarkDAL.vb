' Reads and writes inpatient diet-marking data in an Oracle database over OLE DB. GetDietMarkList
' lists the unbilled, non-cancelled booking lines for one date and supply code. SaveDietMarkList
' turns each DTO's unbilled booking items into a DIETMARKING row and a canteen bill (CANBILLMAST
' header plus CANBILLDETL lines). SaveDietMarkListFromBill flags the same booking lines as billed
' and writes only the DIETMARKING row. Every method opens its own connection, and the two save
' methods wrap all DTOs in one transaction. Failures are logged through AppSettings.SaveTextToFile
' and returned as Nothing or False instead of thrown, and every '?' placeholder is bound by
' position through AddParameter.
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
''' <summary>
''' Holds no fields, so each call is independent and shares nothing but the database and the current
''' HTTP session and request, which the save methods and the error logging read.
''' </summary>
Public Class DietMarkDAL

    ''' <summary>
    ''' Returns one row per distinct booking line that is ready to be marked on _DietDate for supply
    ''' code _SupplyTimeCode. The line's admission must be active, its room allotment must be
    ''' occupied and not released, and master and detail must both be uncancelled, with the detail
    ''' still unbilled. Passing "All" for _Nscode drops the nursing-station filter, and leaving
    ''' _PtNo empty drops the patient filter. Returns Nothing when any step throws, so callers must
    ''' test for Nothing before using the table.
    ''' </summary>
    Public Function GetDietMarkList(ByVal _DietDate As DateTime, ByVal _Nscode As String, ByVal _SupplyTimeCode As String, Optional ByVal _PtNo As String = "") As DataTable
        Dim dtDietMark As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim pSettings As New AppSettings()

        Dim sQuery As String = ""

        Try
            cn.ConnectionString = pSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' DISTINCT collapses identical rows that the seven-table join can repeat for one
            ' booking line.
            sQuery = " SELECT DISTINCT dietbookingdetl.DBC_TYPE,"
            sQuery = sQuery & "dietbookingdetl.DT_CODE, DIETTYPE.DTC_DESC,"
            sQuery = sQuery & "dietbookingdetl.DBN_ORDER,"
            sQuery = sQuery & "dietbookingmast.PT_NO,"
            sQuery = sQuery & "dietbookingmast.IP_NO,"
            sQuery = sQuery & "dietbookingmast.DBD_DATE,"
            sQuery = sQuery & "dietbookingmast.DB_SLNO,"
            sQuery = sQuery & " NVl(dietbookingmast.DBN_TOTALCALORY,'') TotalCalorie, "
            sQuery = sQuery & "ipadmiss.ptc_ptname,"
            sQuery = sQuery & "ipadmiss.bd_code,"
            sQuery = sQuery & "ipadmiss.rc_code,"
            sQuery = sQuery & "bed.bdc_no,"
            sQuery = sQuery & "bed.bd_code,"
            sQuery = sQuery & "bed.ns_code,"
            sQuery = sQuery & "nurstation.nsc_desc, nurstation.nsc_alias,"
            sQuery = sQuery & "dietbookingmast.DBC_APPROVAL"
            sQuery = sQuery & " FROM dietbookingdetl, dietbookingmast, ipadmiss, bed, DIETTYPE, nurstation, rmall"
            sQuery = sQuery & "  WHERE RMC_OCCUPBY = 'P'"
            sQuery = sQuery & "  AND rmaLL.RMC_RELESETYPE IS NULL"
            sQuery = sQuery & "  AND rmall.bd_code = bed.bd_code"
            sQuery = sQuery & "  AND bed.ns_code = nurstation.ns_code"
            sQuery = sQuery & "  AND ipadmiss.IPC_STATUS IS NULL"
            sQuery = sQuery & "  AND rmall.ip_no = dietbookingmast.IP_NO"
            sQuery = sQuery & "  AND dietbookingmast.ip_no = ipadmiss.ip_no"
            sQuery = sQuery & "  AND dietbookingmast.DBC_CANCEL = 'N'"
            sQuery = sQuery & "  AND dietbookingdetl.DBC_CANCEL = 'N'"
            ' A line passes if its master is approved, or if its detail type is 'B' whatever the
            ' approval state.
            sQuery = sQuery & "  AND (dietbookingmast.DBC_APPROVAL = 'Y' OR DBC_TYPE = 'B')"
            sQuery = sQuery & "  AND dietbookingdetl.dbc_billed = 'N'"
            sQuery = sQuery & "  AND dietbookingdetl.cs_code = ?"
            sQuery = sQuery & "  AND dietbookingdetl.DB_SLNO = dietbookingmast.DB_SLNO"
            ' The Oracle (+) marks an outer join, so a booking line whose DT_CODE has no DIETTYPE
            ' row is still returned, with DTC_DESC null.
            sQuery = sQuery & "  AND DIETBOOKINGDETL.DT_CODE = DIETTYPE.DT_CODE(+)"
            ' The date is embedded as a dd/MM/yyyy literal in the invariant culture, and to_date
            ' turns it into midnight of that day. The equality test therefore matches only
            ' DBD_DATE values that carry no time of day.
            sQuery = sQuery & "  AND dietbookingmast.dbd_date = to_date('" & _DietDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            ' The cs_code placeholder is the first '?' in the text, so the supply code must be
            ' bound before the optional filters. Each optional filter then appends its placeholder
            ' and its value together to keep the positions aligned.
            cmd.Parameters.Clear()
            AddParameter(cmd, _SupplyTimeCode)
            ' "All" is a sentinel for every nursing station. Any other value, including an empty
            ' string, is bound as a station code.
            If _Nscode <> "All" Then
                sQuery = sQuery & "  AND bed.ns_code =?"
                AddParameter(cmd, _Nscode)
            End If

            If _PtNo <> "" Then
                sQuery = sQuery & "  AND dietbookingmast.PT_NO =?"
                AddParameter(cmd, _PtNo)
            End If

            cmd.CommandText = sQuery
            ' The Using block closes the reader once Load has copied every row, before the Finally
            ' block disposes the connection.
            Using drDietMark As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtDietMark.Load(drDietMark)
            End Using
            Return dtDietMark
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this path expects to
            ' run inside a web request.
            pSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the failure path and releases the command and the
            ' connection whatever happened.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Purpose: Save Data to DietMarking , Canbillmast and Canbilldetl tables for Admitted Patient
    '''</summary>
    Public Function SaveDietMarkList(ByVal dietMarkList As List(Of DietMarkDto)) As Boolean
        ' For each DTO, finds the price-list code for the patient's room category and loads the
        ' unbilled items of booking DM_SLNO. If there are any, it draws three new serial numbers,
        ' flags every booking line as billed, and writes one DIETMARKING row and one zero-total
        ' CANBILLMAST header. It then adds one CANBILLDETL per food item and finally sets the
        ' header totals. All DTOs share one transaction: an exception in any of them rolls back
        ' every write made so far and returns False.
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim pSettings As New AppSettings()
        Dim Trans As OleDb.OleDbTransaction
        Dim sQuery, sInsert As String
        Dim sInsert1 As String
        Dim sInsert2 As String
        sInsert1 = ""
        sInsert2 = ""
        Dim sMaxCanSlno, sMaxDietMarkslno, sMaxcmSlno As String
        Dim TotalAmt As Decimal
        Dim dRate As Decimal
        Dim totalAmtSum As Decimal
        sMaxCanSlno = ""
        sMaxDietMarkslno = ""
        sMaxcmSlno = ""
        sQuery = ""
        Dim wardDate As String
        ' Default financial-year start month, used in the calculation below if the HOSPITAL lookup
        ' yields DBNull.
        Dim intFinMonth As Integer = 4

        Try
            cn.ConnectionString = pSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The command must carry the transaction, as the next line sets, because ADO.NET
            ' rejects a command on a connection that has a pending transaction unless the command
            ' is enlisted in it.
            Trans = cn.BeginTransaction()
            cmd.Transaction = Trans
            Dim dNow As DateTime = DateTime.Today

            '--- Get the Financial Year Start Month from Hospital setup
            sQuery = "Select  NVL(HON_FMONTH,4) HON_FMONTH from HOSPITAL"

            cmd.CommandText = sQuery
            ' The scalar query runs twice. The first result is only tested for DBNull, and the
            ' second supplies the value, which the SQL already defaults to 4 through NVL.
            intFinMonth = IIf(IsDBNull(cmd.ExecuteScalar), 4, cmd.ExecuteScalar)
            ' Builds the financial-year label stored later in CMC_FINYEAR. With a start month of 4
            ' and today in month 6 of a year ending in 24, the label is "24" & "25" = "2425". In
            ' month 2 of that year it is "23" & "24" = "2324".
            If Not intFinMonth = 1 Then

                If dNow.Month >= intFinMonth Then
                    wardDate = dNow.ToString("yy", CultureInfo.InvariantCulture) & dNow.AddYears(+1).ToString("yy", CultureInfo.InvariantCulture)
                Else
                    wardDate = dNow.AddYears(-1).ToString("yy", CultureInfo.InvariantCulture) & dNow.ToString("yy", CultureInfo.InvariantCulture)
                End If
            Else
                ' A start month of 1 means the financial year is the calendar year, so the full
                ' four-digit year is stored.
                wardDate = dNow.Year
            End If


            For Each dietMarkListItem As DietMarkDto In dietMarkList
                ' SC_CODE chosen through the room category selects which FOODITEMDETL price row
                ' applies. If no row matches, ExecuteScalar returns Nothing and AddParameter later
                ' binds NULL for it.
                sQuery = "SELECT SC_CODE FROM CANROOMCATEGORY WHERE CANROOMCATEGORY.RC_CODE =? "
                cmd.CommandText = sQuery
                cmd.Parameters.Clear()
                AddParameter(cmd, dietMarkListItem.RC_CODE)
                Dim strScCode As String = cmd.ExecuteScalar()

                ' The first branch expands the booked diet type into its food items through the
                ' active ('Y') DIETCOMP and its DIETCOMPDETL rows for the same CS_CODE. The second
                ' branch, after UNION ALL, takes food items booked directly in DB_FICODE with a
                ' quantity of at least 1. Because a UNION takes its column names from the first
                ' branch, the second branch's DB_FICODE and DBN_QTY are read back as FI_CODE and
                ' DCN_QTY. The outer join to FOODITEMDETL plus NVL yields FI_RATE 0 when the item
                ' has no price for this SC_CODE.
                sQuery = "SELECT DIETCOMPDETL.FI_CODE, DIETCOMPDETL.DCN_QTY, NVL (FOODITEMDETL.FI_RATE, 0) FI_RATE,"
                sQuery = sQuery & " DIETBOOKINGDETL.DBC_BILLED,DIETBOOKINGDETL.DB_SLNO,  DBN_ORDER,  DIETBOOKINGDETL.DBC_CHARGEABLE,  "
                sQuery = sQuery & " DIETBOOKINGDETL.CMC_SLNO,  dietbookingmast.IP_NO"
                sQuery = sQuery & " FROM dietbookingmast, DIETBOOKINGDETL, DIETCOMP, DIETCOMPDETL, FOODITEMDETL"
                sQuery = sQuery & "  WHERE     FOODITEMdetl.FI_CODE(+) = DIETCOMPDETL.FI_CODE"
                sQuery = sQuery & "     AND FOODITEMdetl.SC_CODE(+) = ?"
                sQuery = sQuery & "     AND DIETCOMPDETL.DC_CODE = DIETCOMP.DC_CODE"
                sQuery = sQuery & "     AND DIETCOMP.DT_CODE = DIETBOOKINGDETL.DT_CODE"
                sQuery = sQuery & "     AND dietcomp.dcc_status = 'Y'"
                sQuery = sQuery & "     AND DIETCOMP.CS_CODE = DIETBOOKINGDETL.CS_CODE"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.CS_CODE =?"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.dbc_type = ?"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DB_SLNO = dietbookingmast.DB_SLNO"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DB_SLNO = ?"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DBC_BILLED = 'N'"
                sQuery = sQuery & "     AND dietbookingmast.dbc_cancel = 'N'"
                sQuery = sQuery & "     AND dietbookingmast.IP_NO = ?"
                ' In this method the first branch bounds DBD_DATE by the same instant on both
                ' sides, so it matches only bookings stamped with exactly DMD_DATE's date and
                ' time. The second branch accepts the whole day from 00:00:00 to 23:59:59.
                sQuery = sQuery & "     AND dietbookingmast.DBD_DATE >= to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') "
                sQuery = sQuery & "     AND dietbookingmast.DBD_DATE <=to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"

                sQuery = sQuery & " UNION ALL "
                sQuery = sQuery & "  SELECT DIETBOOKINGDETL.DB_FICODE,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DBN_QTY,"
                sQuery = sQuery & "  NVL (FOODITEMDETL.FI_RATE, 0) FI_RATE,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DBC_BILLED,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DB_SLNO,"
                sQuery = sQuery & "  DBN_ORDER,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DBC_CHARGEABLE,"
                sQuery = sQuery & "  DIETBOOKINGDETL.CMC_SLNO,"
                sQuery = sQuery & "  dietbookingmast.IP_NO"
                sQuery = sQuery & "  FROM dietbookingmast, DIETBOOKINGDETL, FOODITEMDETL"
                sQuery = sQuery & "  WHERE FOODITEMdetl.FI_CODE(+) = DIETBOOKINGDETL.DB_FICODE"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.dbc_type =?"
                sQuery = sQuery & "  AND FOODITEMdetl.SC_CODE(+) = ?"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.DB_SLNO = dietbookingmast.DB_SLNO"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DB_SLNO = ?"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.DBC_BILLED = 'N'"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.CS_CODE =?"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.DBN_QTY >= 1"
                sQuery = sQuery & "  AND dietbookingmast.dbc_cancel = 'N'"
                sQuery = sQuery & "  AND dietbookingmast.IP_NO = ?"
                sQuery = sQuery & "  AND dietbookingmast.DBD_DATE >= to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sQuery = sQuery & "       AND dietbookingmast.DBD_DATE <=  to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                ' The ten values follow the placeholder order in the text. The first branch takes
                ' SC_CODE, CS_CODE, type, DB_SLNO, IP_NO; the second takes type, SC_CODE, DB_SLNO,
                ' CS_CODE, IP_NO. DM_SLNO from the DTO is the value matched against
                ' DIETBOOKINGDETL.DB_SLNO.
                cmd.CommandText = sQuery
                cmd.Parameters.Clear()
                AddParameter(cmd, strScCode)
                AddParameter(cmd, dietMarkListItem.CS_CODE)
                AddParameter(cmd, dietMarkListItem.DMC_CONSUMETYPE)
                AddParameter(cmd, dietMarkListItem.DM_SLNO)
                AddParameter(cmd, dietMarkListItem.IP_NO)
                AddParameter(cmd, dietMarkListItem.DMC_CONSUMETYPE)
                AddParameter(cmd, strScCode)
                AddParameter(cmd, dietMarkListItem.DM_SLNO)
                AddParameter(cmd, dietMarkListItem.CS_CODE)
                AddParameter(cmd, dietMarkListItem.IP_NO)
                Dim dtItems As New DataTable()
                Using drSUPPLYCNT = cmd.ExecuteReader()
                    dtItems.Load(drSUPPLYCNT)
                End Using

                ' Reset for each DTO so that each bill header totals only its own items.
                totalAmtSum = 0

                ' With no unbilled items, nothing is written for this DTO and no serial numbers
                ' are drawn.
                If dtItems.Rows.Count <> 0 Then
                    Dim i As Integer = 0
                    ' Asks the database function for the next canteen bill serial, passing the
                    ' current year and the session's hoCode. If it returns NULL, the serial is
                    ' built as hoCode, then the last two digits of the year, then "000001". For
                    ' example, code X in a year ending in 24 gives "X24000001".
                    sQuery = "select  GEN_CAN_SLNO (" & DateTime.Today.Year & ", ?) from dual"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                    Dim CanSlnoResult As Object = cmd.ExecuteScalar
                    sMaxCanSlno = IIf(IsDBNull(CanSlnoResult), "", CanSlnoResult)
                    If String.IsNullOrEmpty(sMaxCanSlno) Then
                        sMaxCanSlno = CType(HttpContext.Current.Session("hoCode"), String) & Right(DateTime.Today.Year, 2) & "000001"
                    End If

                    ' Same scheme as the canteen serial, drawn from GEN_DIETMARK_SLNO, and used as
                    ' the DM_SLNO of the new DIETMARKING row.
                    sQuery = "select  GEN_DIETMARK_SLNO (" & DateTime.Today.Year & ", ?) from dual"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                    Dim DietMarkSlnoResult As Object = cmd.ExecuteScalar
                    sMaxDietMarkslno = IIf(IsDBNull(DietMarkSlnoResult), "", DietMarkSlnoResult)
                    If String.IsNullOrEmpty(sMaxDietMarkslno) Then
                        sMaxDietMarkslno = CType(HttpContext.Current.Session("hoCode"), String) & Right(DateTime.Today.Year, 2) & "000001"
                    End If

                    '--- Select Cancel Bill Number----
                    sQuery = "select GEN_CANBILLNO(?) from dual"
                    ' Keyed by the session's OutletCode. If the function returns NULL, "000001" is
                    ' used as CM_NO.
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, HttpContext.Current.Session("OutletCode"))
                    Dim CmSlnoResult As Object = cmd.ExecuteScalar
                    sMaxcmSlno = IIf(IsDBNull(CmSlnoResult), "", CmSlnoResult)
                    If String.IsNullOrEmpty(sMaxcmSlno) Then
                        sMaxcmSlno = "000001"
                    End If

                    ' Select() with no filter returns every loaded row. Each row flags its booking
                    ' line, identified by DB_SLNO and DBN_ORDER, as billed and stores the canteen
                    ' serial on it. Rows expanded from one diet composition share a DBN_ORDER, so
                    ' the same update repeats with the same values.
                    For Each dr In dtItems.Select
                        TotalAmt = 0

                        sQuery = "UPDATE DIETBOOKINGDETL SET DBC_BILLED = 'Y', CMC_SLNO=? " & " WHERE DB_SLNO = ? AND DBN_ORDER =? "
                        cmd.CommandText = sQuery
                        cmd.Parameters.Clear()
                        AddParameter(cmd, sMaxCanSlno)
                        AddParameter(cmd, dietMarkListItem.DM_SLNO)
                        AddParameter(cmd, dr("DBN_ORDER"))
                        cmd.ExecuteNonQuery()

                        ' The flag i makes the DIETMARKING row and the bill header be written once
                        ' per DTO, on the first item row.
                        If i = 0 Then
                            sInsert = "INSERT INTO DIETMARKING (DM_SLNO, DMD_DATE, DMC_SUPTIME, BD_CODE, "
                            sInsert = sInsert & "IP_NO, DMC_CONSUMETYPE, DT_CODE, OU_CODE, DMC_MHCODE)"
                            ' DMD_DATE is written with a 12-hour clock and an AM/PM marker, which
                            ' the Oracle mask 'hh:mi:ss AM' parses for either half of the day.
                            sInsert = sInsert & " VALUES(?,to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),?,?, "
                            sInsert = sInsert & " ?,?,?,?,? )"
                            cmd.CommandText = sInsert
                            cmd.Parameters.Clear()
                            ' Placeholders bind in column order, so CS_CODE lands in DMC_SUPTIME
                            ' and DMC_MHCODE receives MultiHospitalCode.
                            AddParameter(cmd, sMaxDietMarkslno)
                            AddParameter(cmd, dietMarkListItem.CS_CODE)
                            AddParameter(cmd, dietMarkListItem.BD_CODE)
                            AddParameter(cmd, dietMarkListItem.IP_NO)
                            AddParameter(cmd, dietMarkListItem.DMC_CONSUMETYPE)
                            AddParameter(cmd, dietMarkListItem.DT_CODE)
                            AddParameter(cmd, dietMarkListItem.OU_CODE)
                            AddParameter(cmd, dietMarkListItem.MultiHospitalCode)
                            cmd.ExecuteNonQuery()

                            sInsert1 = "INSERT INTO CANBILLMAST (CMC_CACR, CU_CODE, PT_NO, CMC_NAME, "
                            sInsert1 = sInsert1 & _
                                " EM_CODE, ST_CODE, CMC_CANCEL, US_CODE, " _
                                & " IP_NO, CMC_SLNO, CM_NO, CMD_DATE, " _
                                & " CMN_GROSS, CMN_DISCOUNT, CMN_NETAMT," _
                                & " CMC_TYPE, SC_CODE, OU_CODE, CMC_MHCODE, CMC_FINYEAR) "

                            ' The header is created with fixed values: CMC_CACR 'I', CMC_TYPE 'G',
                            ' and CU_CODE, EM_CODE, ST_CODE and CMC_CANCEL null. Gross, discount
                            ' and net start at zero, and the gross and net are overwritten after
                            ' the detail lines are written.
                            sInsert1 = sInsert1 & " VALUES ('I',NULL,?,?,"
                            sInsert1 = sInsert1 & "NULL,NULL,NULL,?,"
                            sInsert1 = sInsert1 & "?,?,?,to_date('" & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
                            sInsert1 = sInsert1 & "'0.00',0.00,'0.00',"
                            sInsert1 = sInsert1 & "'G',?,?,?,?)"
                            cmd.CommandText = sInsert1
                            cmd.Parameters.Clear()
                            AddParameter(cmd, dietMarkListItem.Pt_NO)
                            AddParameter(cmd, dietMarkListItem.Pt_Name)
                            AddParameter(cmd, dietMarkListItem.UserCode)
                            AddParameter(cmd, dietMarkListItem.IP_NO)
                            AddParameter(cmd, sMaxCanSlno)
                            AddParameter(cmd, sMaxcmSlno)
                            AddParameter(cmd, strScCode)
                            AddParameter(cmd, dietMarkListItem.OU_CODE)
                            AddParameter(cmd, dietMarkListItem.MultiHospitalCode)
                            ' CMC_FINYEAR receives the financial-year label computed before the
                            ' loop.
                            AddParameter(cmd, wardDate)
                            cmd.ExecuteNonQuery()
                            i = 1
                        End If
                    Next

                    ' Groups the item rows by FI_CODE and DB_SLNO and sums DCN_QTY as integers.
                    ' DB_SLNO is fixed by the query, so this yields one entry per food item. For
                    ' example, two rows for the same item with quantities 2 and 1 become one entry
                    ' with quantity 3.
                    Dim lstFooditems = From Row In dtItems Group By Rep = Row.Item("FI_CODE").ToString(), Pos = Row.Item("DB_SLNO").ToString() Into grouped = Group Select DCN_QTY = grouped.Sum(Function(r) CInt(r.Item("DCN_QTY"))), FI_CODE = Rep, DB_SLNO = Pos

                    For Each objFooditem In lstFooditems
                        ' Fetches the rows for this item to take DBN_ORDER and the rate from the
                        ' first of them. Rows are sorted by FI_CODE, so with several rows which
                        ' one comes first is not defined by this sort.
                        Dim drs As DataRow() = dtItems.Select("FI_CODE='" & objFooditem.FI_CODE & "'", "FI_CODE")
                        Dim Dbn_order As String = ""
                        If drs.Length <> 0 Then
                            Dbn_order = drs(0)("DBN_ORDER").ToString
                        End If
                        ' A null FI_CODE converts to an empty key through ToString, so such rows
                        ' get no detail line and add nothing to the total.
                        If Not objFooditem.FI_CODE = "" Then
                            ' A rate of 0, which includes the case where no FOODITEMDETL price
                            ' exists for this SC_CODE, falls back to the item's general rate
                            ' FIC_GENRATE in FOODITEM.
                            If drs(0)("fi_rate") = 0 Then
                                sQuery = "select fic_genrate from fooditem where fi_code =? "
                                cmd.CommandText = sQuery
                                cmd.Parameters.Clear()
                                AddParameter(cmd, objFooditem.FI_CODE)
                                dRate = cmd.ExecuteScalar()
                            Else
                                dRate = drs(0)("fi_rate")
                            End If
                            sInsert2 = "INSERT INTO CANBILLDETL (FI_CODE, CDN_QTY, CDN_RATE, CDN_DISPER,  "
                            sInsert2 = sInsert2 & _
                                " CDN_DISAMT, CDC_CANCEL, CMC_SLNO, DB_SLNO, " _
                                & " DBN_ORDER, OU_CODE, CDC_MHCODE ) "
                            ' Quantity and rate are embedded as quoted literals for Oracle to
                            ' convert. The other columns are bound by position: FI_CODE, canteen
                            ' serial, DB_SLNO, DBN_ORDER, outlet and hospital code.
                            sInsert2 = sInsert2 & " VALUES (?,'" & objFooditem.DCN_QTY & "','" & dRate & "','0.00',"
                            sInsert2 = sInsert2 & " '0.00',NULL,?,?,"
                            sInsert2 = sInsert2 & " ?,?,?)"
                            cmd.CommandText = sInsert2
                            cmd.Parameters.Clear()
                            AddParameter(cmd, objFooditem.FI_CODE)
                            AddParameter(cmd, sMaxCanSlno)
                            AddParameter(cmd, dietMarkListItem.DM_SLNO)
                            AddParameter(cmd, Dbn_order)
                            AddParameter(cmd, dietMarkListItem.OU_CODE)
                            AddParameter(cmd, dietMarkListItem.MultiHospitalCode)
                            cmd.ExecuteNonQuery()

                            ' Line amount is quantity times rate, for example 3 × 40 = 120, added
                            ' to the running total of this DTO's bill.
                            TotalAmt = Convert.ToDecimal(objFooditem.DCN_QTY) * dRate
                            totalAmtSum = totalAmtSum + TotalAmt
                        End If
                    Next

                    ' Sets gross and net to the same summed total, with no discount applied. For
                    ' example, lines of 120 and 50 give 170 in both fields. The row is located by
                    ' both the canteen serial and the bill number.
                    sQuery = "UPDATE CANBILLMAST SET CMN_GROSS='" & totalAmtSum & "', CMN_NETAMT='" & totalAmtSum & "' " & " where CMC_SLNO=? AND CM_NO=?"

                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, sMaxCanSlno)
                    AddParameter(cmd, sMaxcmSlno)
                    cmd.ExecuteNonQuery()

                End If
            Next
            ' Commits only after every DTO has been processed, so the whole list is saved together
            ' or not at all.
            Trans.Commit()

            cn.Close()
            Return True
        Catch ex As Exception
            ' Trans is assigned only after the connection opens, so a failure before that point
            ' reaches here with nothing to roll back.
            If Trans IsNot Nothing Then
                If Trans IsNot Nothing Then Trans.Rollback()
            End If
            Dim st As StackTrace = New StackTrace(True)
            st = New StackTrace(ex, True)
            ' Writes the method name, the exception message and the request URL to the log. False
            ' tells the caller that no part of the list was saved.
            pSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    '*******************************************************************************************************************************************************
    'Purpose: save dietmark from bill
    'Purpose       : Bill and Mark data saved in single table Diet Marking used in the application

    '********************************************************************************************************************************************************
    Public Function SaveDietMarkListFromBill(ByVal dietMarkList As List(Of DietMarkDto)) As Boolean
        ' Follows the same per-DTO flow as SaveDietMarkList: the SC_CODE lookup, the two-branch
        ' item query, the serial generation, and flagging each booking line as billed with the
        ' canteen serial. It writes only the DIETMARKING row, however, with no CANBILLMAST or
        ' CANBILLDETL rows. All DTOs share one transaction, and any exception rolls everything
        ' back and returns False.
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim pSettings As New AppSettings()
        Dim Trans As OleDb.OleDbTransaction
        Dim sQuery, sInsert As String
        Dim sInsert1 As String
        Dim sInsert2 As String
        sInsert1 = ""
        sInsert2 = ""
        Dim sMaxCanSlno, sMaxDietMarkslno, sMaxcmSlno As String
        sMaxCanSlno = ""
        sMaxDietMarkslno = ""
        sMaxcmSlno = ""
        sQuery = ""
        Dim wardDate As String
        Dim intFinMonth As Integer = 4

        Try
            cn.ConnectionString = pSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Trans = cn.BeginTransaction()
            cmd.Transaction = Trans
            Dim dNow As DateTime = DateTime.Today

            '--- Get the Financial Year Start Month from Hospital setup
            sQuery = "Select  NVL(HON_FMONTH,4) HON_FMONTH from HOSPITAL"

            cmd.CommandText = sQuery
            ' The scalar query runs twice, first for the DBNull test and then for the value, which
            ' NVL already defaults to 4.
            intFinMonth = IIf(IsDBNull(cmd.ExecuteScalar), 4, cmd.ExecuteScalar)
            ' Builds the financial-year label in the same way as SaveDietMarkList. A start month
            ' of 1 gives the four-digit calendar year, and any other start month gives two
            ' two-digit years, such as "2425".
            If Not intFinMonth = 1 Then

                If dNow.Month >= intFinMonth Then
                    wardDate = dNow.ToString("yy", CultureInfo.InvariantCulture) & dNow.AddYears(+1).ToString("yy", CultureInfo.InvariantCulture)
                Else
                    wardDate = dNow.AddYears(-1).ToString("yy", CultureInfo.InvariantCulture) & dNow.ToString("yy", CultureInfo.InvariantCulture)
                End If
            Else
                wardDate = dNow.Year
            End If


            For Each dietMarkListItem As DietMarkDto In dietMarkList
                sQuery = "SELECT SC_CODE FROM CANROOMCATEGORY WHERE CANROOMCATEGORY.RC_CODE =? "
                cmd.CommandText = sQuery
                cmd.Parameters.Clear()
                AddParameter(cmd, dietMarkListItem.RC_CODE)
                ' Price-list code for the patient's room category, bound as NULL by AddParameter
                ' if no row matches.
                Dim strScCode As String = cmd.ExecuteScalar()

                sQuery = "SELECT DIETCOMPDETL.FI_CODE, DIETCOMPDETL.DCN_QTY, NVL (FOODITEMDETL.FI_RATE, 0) FI_RATE,"
                sQuery = sQuery & " DIETBOOKINGDETL.DBC_BILLED,DIETBOOKINGDETL.DB_SLNO,  DBN_ORDER,  DIETBOOKINGDETL.DBC_CHARGEABLE,  "
                sQuery = sQuery & " DIETBOOKINGDETL.CMC_SLNO,  dietbookingmast.IP_NO"
                sQuery = sQuery & " FROM dietbookingmast, DIETBOOKINGDETL, DIETCOMP, DIETCOMPDETL, FOODITEMDETL"
                sQuery = sQuery & "  WHERE     FOODITEMdetl.FI_CODE(+) = DIETCOMPDETL.FI_CODE"
                sQuery = sQuery & "     AND FOODITEMdetl.SC_CODE(+) = ?"
                sQuery = sQuery & "     AND DIETCOMPDETL.DC_CODE = DIETCOMP.DC_CODE"
                sQuery = sQuery & "     AND DIETCOMP.DT_CODE = DIETBOOKINGDETL.DT_CODE"
                sQuery = sQuery & "     AND dietcomp.dcc_status = 'Y'"
                sQuery = sQuery & "     AND DIETCOMP.CS_CODE = DIETBOOKINGDETL.CS_CODE"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.CS_CODE =?"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.dbc_type = ?"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DB_SLNO = dietbookingmast.DB_SLNO"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DB_SLNO = ?"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DBC_BILLED = 'N'"
                sQuery = sQuery & "     AND dietbookingmast.dbc_cancel = 'N'"
                sQuery = sQuery & "     AND dietbookingmast.IP_NO = ?"
                ' Unlike SaveDietMarkList, both branches here accept any DBD_DATE within the whole
                ' day of DMD_DATE, from 00:00:00 to 23:59:59.
                sQuery = sQuery & "     AND dietbookingmast.DBD_DATE >= to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sQuery = sQuery & "     AND dietbookingmast.DBD_DATE <=  to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                sQuery = sQuery & " UNION ALL "
                sQuery = sQuery & "  SELECT DIETBOOKINGDETL.DB_FICODE,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DBN_QTY,"
                sQuery = sQuery & "  NVL (FOODITEMDETL.FI_RATE, 0) FI_RATE,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DBC_BILLED,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DB_SLNO,"
                sQuery = sQuery & "  DBN_ORDER,"
                sQuery = sQuery & "  DIETBOOKINGDETL.DBC_CHARGEABLE,"
                sQuery = sQuery & "  DIETBOOKINGDETL.CMC_SLNO,"
                sQuery = sQuery & "  dietbookingmast.IP_NO"
                sQuery = sQuery & "  FROM dietbookingmast, DIETBOOKINGDETL, FOODITEMDETL"
                sQuery = sQuery & "  WHERE FOODITEMdetl.FI_CODE(+) = DIETBOOKINGDETL.DB_FICODE"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.dbc_type =?"
                sQuery = sQuery & "  AND FOODITEMdetl.SC_CODE(+) = ?"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.DB_SLNO = dietbookingmast.DB_SLNO"
                sQuery = sQuery & "     AND DIETBOOKINGDETL.DB_SLNO = ?"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.DBC_BILLED = 'N'"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.CS_CODE =?"
                sQuery = sQuery & "  AND DIETBOOKINGDETL.DBN_QTY >= 1"
                sQuery = sQuery & "  AND dietbookingmast.dbc_cancel = 'N'"
                sQuery = sQuery & "  AND dietbookingmast.IP_NO = ?"
                sQuery = sQuery & "  AND dietbookingmast.DBD_DATE >= to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sQuery = sQuery & "       AND dietbookingmast.DBD_DATE <=  to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                ' Same ten positional values in the same order as the item query of
                ' SaveDietMarkList, matching the placeholders of both UNION branches.
                cmd.CommandText = sQuery
                cmd.Parameters.Clear()
                AddParameter(cmd, strScCode)
                AddParameter(cmd, dietMarkListItem.CS_CODE)
                AddParameter(cmd, dietMarkListItem.DMC_CONSUMETYPE)
                AddParameter(cmd, dietMarkListItem.DM_SLNO)
                AddParameter(cmd, dietMarkListItem.IP_NO)
                AddParameter(cmd, dietMarkListItem.DMC_CONSUMETYPE)
                AddParameter(cmd, strScCode)
                AddParameter(cmd, dietMarkListItem.DM_SLNO)
                AddParameter(cmd, dietMarkListItem.CS_CODE)
                AddParameter(cmd, dietMarkListItem.IP_NO)
                Dim dtItems As New DataTable()
                Using drItem = cmd.ExecuteReader()
                    dtItems.Load(drItem)
                End Using

                ' Per-DTO flag that limits the DIETMARKING insert to the first item row.
                Dim intRowCount As Integer = 0
                If dtItems.Rows.Count <> 0 Then

                    ' The canteen serial drawn here is stored only in CMC_SLNO of the booking
                    ' lines, since no bill header is created in this method.
                    sQuery = "select  GEN_CAN_SLNO (" & DateTime.Today.Year & ", ?) from dual"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                    Dim CanSlnoResult As Object = cmd.ExecuteScalar
                    sMaxCanSlno = IIf(IsDBNull(CanSlnoResult), "", CanSlnoResult)
                    If String.IsNullOrEmpty(sMaxCanSlno) Then
                        sMaxCanSlno = CType(HttpContext.Current.Session("hoCode"), String) & Right(DateTime.Today.Year, 2) & "000001"
                    End If

                    sQuery = "select  GEN_DIETMARK_SLNO (" & DateTime.Today.Year & ", ?) from dual"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                    Dim DietMarkSlnoResult As Object = cmd.ExecuteScalar
                    sMaxDietMarkslno = IIf(IsDBNull(DietMarkSlnoResult), "", DietMarkSlnoResult)
                    If String.IsNullOrEmpty(sMaxDietMarkslno) Then
                        sMaxDietMarkslno = CType(HttpContext.Current.Session("hoCode"), String) & Right(DateTime.Today.Year, 2) & "000001"
                    End If

                    '--- Select Cancel Bill Number----
                    sQuery = "select GEN_CANBILLNO(?) from dual"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    AddParameter(cmd, HttpContext.Current.Session("OutletCode"))
                    Dim CmSlnoResult As Object = cmd.ExecuteScalar
                    sMaxcmSlno = IIf(IsDBNull(CmSlnoResult), "", CmSlnoResult)
                    If String.IsNullOrEmpty(sMaxcmSlno) Then
                        sMaxcmSlno = "000001"
                    End If


                    For Each dr In dtItems.Select
                        Dim dRate As Decimal = 0
                        Dim sRate As String
                        If dr("FI_RATE") = 0 Then
                            sQuery = "select FIC_GENRATE from FOODITEM where FI_CODE =? "
                            cmd.CommandText = sQuery
                            cmd.Parameters.Clear()
                            AddParameter(cmd, dr("FI_CODE"))
                            sRate = cmd.ExecuteScalar()
                        Else
                            sRate = dr("FI_RATE")
                        End If

                        ' Flags each booking line, identified by DB_SLNO and DBN_ORDER, as billed
                        ' and tags it with the canteen serial. This keeps these lines out of later
                        ' runs of both save methods and GetDietMarkList, which all require
                        ' DBC_BILLED = 'N'.
                        sQuery = "UPDATE DIETBOOKINGDETL SET DBC_BILLED = 'Y', CMC_SLNO=? " & " WHERE DB_SLNO = ? AND DBN_ORDER =? "
                        cmd.CommandText = sQuery
                        cmd.Parameters.Clear()
                        AddParameter(cmd, sMaxCanSlno)
                        AddParameter(cmd, dietMarkListItem.DM_SLNO)
                        AddParameter(cmd, dr("DBN_ORDER"))
                        cmd.ExecuteNonQuery()

                        If intRowCount = 0 Then
                            sInsert = "INSERT INTO DIETMARKING (DM_SLNO, DMD_DATE, DMC_SUPTIME, BD_CODE, "
                            sInsert = sInsert & "IP_NO, DMC_CONSUMETYPE, DT_CODE, OU_CODE, DMC_MHCODE)"
                            ' Same insert and column mapping as in SaveDietMarkList, so CS_CODE
                            ' again lands in DMC_SUPTIME.
                            sInsert = sInsert & " VALUES(?,to_date('" & dietMarkListItem.DMD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),?,?, "
                            sInsert = sInsert & " ?,?,?,?,? )"
                            cmd.CommandText = sInsert
                            cmd.Parameters.Clear()
                            AddParameter(cmd, sMaxDietMarkslno)
                            AddParameter(cmd, dietMarkListItem.CS_CODE)
                            AddParameter(cmd, dietMarkListItem.BD_CODE)
                            AddParameter(cmd, dietMarkListItem.IP_NO)
                            AddParameter(cmd, dietMarkListItem.DMC_CONSUMETYPE)
                            AddParameter(cmd, dietMarkListItem.DT_CODE)
                            AddParameter(cmd, dietMarkListItem.OU_CODE)
                            AddParameter(cmd, dietMarkListItem.MultiHospitalCode)
                            cmd.ExecuteNonQuery()
                            intRowCount = 1
                        End If
                    Next
                End If
            Next
            ' Commits all DTOs together after the loop ends.
            Trans.Commit()

            cn.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then
                If Trans IsNot Nothing Then Trans.Rollback()
            End If
            ' Logs the failure with the request URL from HttpContext.Current, then reports it to
            ' the caller as False.
            pSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Every query in the class binds values through here, in the order its '?' placeholders
    ''' appear.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDb.OleDbCommand, ByVal value As Object)
        ' Turns Nothing into DBNull.Value so that the placeholder binds SQL NULL; an OleDb
        ' parameter whose value is Nothing is not sent.
        If value Is Nothing Then
            value = DBNull.Value
        End If
        ' OleDb ignores parameter names for '?' placeholders and binds strictly by position, so
        ' calls must follow the placeholder order and Parameters.Clear() must run before each new
        ' statement.
        cmd.Parameters.AddWithValue("?", value)
    End Sub


End Class
