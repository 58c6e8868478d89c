' Saves one surgery entry, new or edited, together with its charge lines, resource rows and other
' procedures, all on one OLE DB connection and transaction. SaveSurgeryEntry first works out
' hospital operation, theatre and anaesthesia rates from the inpatient or outpatient rate tables
' and stores them on the DTO. It then inserts a PATSURGERY row under a serial from GEN_SUR_SLNO
' when SR_SLNO is blank, or updates the existing row otherwise. Resource and other-procedure rows
' are replaced by deleting and reinserting them, and a linked theatre booking is updated last when
' TbSlNo is set. Everything commits together; any exception rolls it all back and returns Nothing,
' otherwise the DTO comes back with its serial and rates filled in.
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class TheaterDAL


    ''' <summary>
    ''' FromConsBillEdit, opcslno and CurMachine are read only in the edit branch, where
    ''' FromConsBillEdit = "Y" writes a transblcklog row carrying the other two. RateEntryCompleted
    ''' is written to SRC_RATEENTERED by both the insert and the update. Whether the entry is new is
    ''' decided by SurgeryEntryList.SR_SLNO being blank after Trim, so a Nothing SR_SLNO throws at
    ''' the first test, before any write, and the method returns Nothing after rollback.
    ''' </summary>
    Public Function SaveSurgeryEntry(SurgeryEntryList As SurgeryEntryDTO, Optional ByVal FromConsBillEdit As String = "N", Optional ByVal opcslno As String = "", Optional ByVal CurMachine As String = "", Optional ByVal RateEntryCompleted As String = "N") As SurgeryEntryDTO
        Dim CS As AppSettings = New AppSettings()
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction
        Dim HosOtRate As Double
        Dim HosThrRate As Double
        ' The connection is opened and the transaction begun before the Try, so a failure here is
        ' neither logged nor turned into a Nothing result; it reaches the caller as an exception.
        ' Every later statement runs on cmd with this transaction attached, which is what lets the
        ' single Commit or Rollback cover all the tables touched below.
        cn.ConnectionString = CS.GetConnectionString()
        cn.Open()
        cmd.Connection = cn
        transaction = cn.BeginTransaction
        cmd.Transaction = transaction
        Try
            ' With binds SurgeryEntryList, so the dotted names below read and write the DTO passed
            ' in, and values set on it, such as the adjusted SurgeryDate, the new SR_SLNO and the
            ' hospital rates, are part of what the method returns.
            With SurgeryEntryList
                ' Date adjustment is done only for a new entry; an edit leaves SurgeryDate as
                ' passed, and the UPDATE further down does not set SRD_DATE.
                If .SR_SLNO.Trim.Length <= 0 Then
                    ' A past date is pushed to the last second of its day by formatting the day,
                    ' appending " 23:59:59" and passing that string with .SurgeryDate to
                    ' ConvertToDate; a surgery dated yesterday becomes yesterday at 23:59:59. The
                    ' = test matches only a value at exactly midnight today, which becomes the
                    ' current time, so a date of today that already carries a time, and any future
                    ' date, is left as it is.
                    If (.SurgeryDate < System.DateTime.Now.Date) Then
                        Dim ClsDspDate As New ClassDbFunctions()
                        Dim dtstr As String = ClsDspDate.GetDateString(.SurgeryDate, "dd/MM/yyyy") + " 23:59:59"
                        ClsDspDate.ConvertToDate(dtstr, .SurgeryDate, "dd/MM/yyyy HH:mm:ss")
                    ElseIf (.SurgeryDate = System.DateTime.Now.Date) Then
                        .SurgeryDate = System.DateTime.Now
                    End If
                End If

                ' AnesRte is assigned only where a rate row gives a positive percentage or amount;
                ' when no row exists or both are zero, .HosAnesthRate keeps whatever value the
                ' caller set.
                Dim AnesRte As Double = 0

                ' IPOP "I" selects the inpatient tables, keyed by surgery code, room category and
                ' hospital. Any other value, including blank, takes the outpatient tables, which
                ' have no room-category filter. IPOP is also written to SRC_TYPE by the insert and
                ' the update.
                If .IPOP = "I" Then


                    ' Base hospital operation rate. NVL makes a found row return 0 rather than
                    ' NULL; when no row matches, ExecuteScalar returns Nothing and VB converts it
                    ' to 0 on assignment to the Double, so both cases fall through to the caller's
                    ' OperationRate below.
                    SqlStr = "select nvl(srn_amount ,0) from SUROPERATION    where sr_code = ? and rc_code = ? and SRC_MHCODE= ? "
                    cmd.CommandText = SqlStr
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", .SurgeryCode.Trim())
                    cmd.Parameters.AddWithValue("?", .RoomCatCode.Trim())
                    cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    HosOtRate = cmd.ExecuteScalar
                    cmd.Parameters.Clear()

                    ' A zero or negative table rate is replaced by the entered OperationRate.
                    ' HosOtRate is the base for every percentage rule that follows, for the
                    ' theatre and anaesthesia rates alike.
                    If HosOtRate <= 0 Then
                        HosOtRate = .OperationRate
                    End If
                    ' Theatre rate, chosen in this order: a positive srn_per taken of HosOtRate,
                    ' else a positive srn_amount, else the entered TheterGrossAmount, which is
                    ' also used when no row exists. For example, HosOtRate 10000 with srn_per 20
                    ' gives 2000, and srn_per 0 with srn_amount 1500 gives 1500. Only the first
                    ' row is read if several match.
                    SqlStr = "select nvl(srn_amount ,0) srn_amount,nvl(srn_per ,0) srn_per 	from  SURTHEATER  where sr_code = ? and rc_code = ? and SRC_MHCODE= ? "

                    cmd.CommandText = SqlStr
                    cmd.Parameters.AddWithValue("?", .SurgeryCode.Trim())
                    cmd.Parameters.AddWithValue("?", .RoomCatCode.Trim())
                    cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    Using rd As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(rd)
                    End Using
                    cmd.Parameters.Clear()
                    If dt.Rows.Count > 0 Then
                        If dt.Rows(0)("srn_per") > 0 Then
                            HosThrRate = (HosOtRate * dt.Rows(0)("srn_per")) / 100
                        Else
                            If dt.Rows(0)("srn_amount") > 0 Then
                                HosThrRate = dt.Rows(0)("srn_amount")
                            Else
                                HosThrRate = .TheterGrossAmount
                            End If
                        End If

                    Else
                        HosThrRate = .TheterGrossAmount
                    End If


                    ' A new DataTable is needed because Load into the table already holding the
                    ' theatre row would add the anaesthesia row to it, and Rows(0) would still
                    ' read the theatre values.
                    dt = New DataTable
                    ' Anaesthesia rate for the booked anaesthesia type. A positive srn_per is
                    ' taken of HosOtRate, not of the theatre rate, so HosOtRate 10000 with srn_per
                    ' 15 gives 1500. Otherwise a positive srn_amount is used as it stands.
                    SqlStr = "select nvl(srn_amount ,0) srn_amount,nvl(srn_per ,0) srn_per from  SURANESTH  where sr_code = ? and rc_code = ?	and AN_CODE= ? AND SRC_MHCODE= ?"
                    cmd.CommandText = SqlStr
                    cmd.Parameters.AddWithValue("?", .SurgeryCode.Trim())
                    cmd.Parameters.AddWithValue("?", .RoomCatCode.Trim())
                    cmd.Parameters.AddWithValue("?", .AnesthesiaType.Trim())
                    cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    Using rdAnth As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(rdAnth)
                    End Using
                    cmd.Parameters.Clear()
                    If dt.Rows.Count > 0 Then
                        If dt.Rows(0)("srn_per") > 0 Then
                            AnesRte = (HosOtRate * dt.Rows(0)("srn_per")) / 100
                            .HosAnesthRate = AnesRte
                        Else
                            If dt.Rows(0)("srn_amount") > 0 Then
                                AnesRte = dt.Rows(0)("srn_amount")
                                .HosAnesthRate = AnesRte
                            End If
                        End If

                    End If

                Else

                    ' Outpatient counterpart of the lookups above. The command has no parameters
                    ' yet on this path, so nothing needs clearing before the first Add; after each
                    ' call the collection is cleared so the next statement's placeholders are
                    ' bound from the first value.
                    SqlStr = "select nvl(srn_amount ,0) from opSUROPERATION    where sr_code = ?  and OPSUROPERATION.OSC_MHCODE= ? "
                    cmd.CommandText = SqlStr
                    cmd.Parameters.AddWithValue("?", .SurgeryCode.Trim())
                    cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    HosOtRate = cmd.ExecuteScalar
                    cmd.Parameters.Clear()

                    If HosOtRate <= 0 Then
                        HosOtRate = .OperationRate
                    End If
                    ' Same theatre-rate order as the inpatient branch. On this path dt is still
                    ' the empty table created at the top of the method, so Load starts from no
                    ' rows.
                    SqlStr = "select nvl(srn_amount ,0) srn_amount,nvl(srn_per ,0) srn_per 	from  OPSURTHEATER  where sr_code = ?  and TSC_MHCODE= ? "
                    cmd.CommandText = SqlStr
                    cmd.Parameters.AddWithValue("?", .SurgeryCode.Trim())
                    cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    Using rd As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(rd)
                    End Using
                    cmd.Parameters.Clear()
                    If dt.Rows.Count > 0 Then
                        If dt.Rows(0)("srn_per") > 0 Then
                            HosThrRate = (HosOtRate * dt.Rows(0)("srn_per")) / 100
                        Else
                            If dt.Rows(0)("srn_amount") > 0 Then
                                HosThrRate = dt.Rows(0)("srn_amount")
                            Else
                                HosThrRate = .TheterGrossAmount
                            End If
                        End If

                    Else
                        HosThrRate = .TheterGrossAmount
                    End If
                    dt = New DataTable
                    ' Same anaesthesia-rate rules as the inpatient branch, matched on surgery
                    ' code, anaesthesia type and hospital only.
                    SqlStr = "select nvl(srn_amount ,0) srn_amount,nvl(srn_per ,0) srn_per from  OPSURANESTH  where sr_code = ? and  AN_CODE= ? AND ASC_MHCODE= ?"
                    cmd.CommandText = SqlStr
                    cmd.Parameters.AddWithValue("?", .SurgeryCode.Trim())
                    cmd.Parameters.AddWithValue("?", .AnesthesiaType.Trim())
                    cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    Using rdAnth As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(rdAnth)
                    End Using
                    cmd.Parameters.Clear()
                    If dt.Rows.Count > 0 Then
                        If dt.Rows(0)("srn_per") > 0 Then
                            AnesRte = (HosOtRate * dt.Rows(0)("srn_per")) / 100
                            .HosAnesthRate = AnesRte
                        Else
                            If dt.Rows(0)("srn_amount") > 0 Then
                                AnesRte = dt.Rows(0)("srn_amount")
                                .HosAnesthRate = AnesRte
                            End If
                        End If

                    End If
                End If
                ' The computed rates are written back onto the DTO, so the caller sees them in the
                ' return value. They are then stored in SRN_HOSRATEOPERATION, SRN_HOSRATETHEATER
                ' and SRN_HOSRATEANTEST by the insert or the update.
                .HosOperationRate = HosOtRate
                .HosThaterRate = HosThrRate
                ' Blank SR_SLNO means a new surgery entry: a serial is generated and full rows are
                ' inserted. A non-blank one goes to the Else branch, which updates the existing
                ' PATSURGERY row and its charge lines.
                If .SR_SLNO.Trim.Length <= 0 Then
                    Dim DiscountBillSlNo As String = ""
                    ' For a new entry, any non-cancelled discount bill on the same IP_NO is
                    ' flagged as modified and stamped with the session's user code, whatever the
                    ' amounts. Appending "" turns a Nothing result into an empty string, so the
                    ' flag is skipped when no bill exists. If several bills match, ExecuteScalar
                    ' takes the first row's value.
                    SqlStr = "Select Dmc_Slno From Disbillmast "
                    SqlStr = SqlStr & "Where Ip_No = '" & .IpNo & "' And Nvl(Dmc_Cancel,'N') = 'N' "
                    cmd.CommandText = SqlStr
                    DiscountBillSlNo = cmd.ExecuteScalar & ""
                    If DiscountBillSlNo <> "" Then
                        SqlStr = "Update Disbillmast Set Dmc_Edituscode = '" & System.Web.HttpContext.Current.Session("UserCode") & "',"
                        SqlStr = SqlStr & "Dmc_Detmodified = 'Y' Where Dmc_Slno = '" & DiscountBillSlNo & "'"
                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End If
                    ' The serial comes from the database function GEN_SUR_SLNO, given the year of
                    ' the surgery date after the adjustment above and the hospital code. Storing
                    ' it in .SR_SLNO makes it the key of every row inserted below and the serial
                    ' the caller receives. It also makes the later non-blank SR_SLNO tests true,
                    ' so the resource deletes run for new entries as well.
                    SqlStr = "select GEN_SUR_SLNO('" & Microsoft.VisualBasic.Year(.SurgeryDate) & "','" & .MultiHospitalCode & "') from dual "
                    cmd.CommandText = SqlStr
                    .SR_SLNO = cmd.ExecuteScalar

                    ' The INSERT mixes OLE DB "?" placeholders with values written into the SQL
                    ' text. There are fifteen placeholders, for IP_NO, RC_CODE, BD_CODE, SR_CODE,
                    ' US_CODE, TH_CODE, OU_CODE, AN_CODE, TB_SLNO, SRC_TYPE, PT_NO, VSC_SLNO,
                    ' INS_SLNO, SC_CODE and PSC_REMARKS, and the parameters added after the text
                    ' must follow that order. Adding or moving a column means changing the column
                    ' list, the VALUES text and, for a placeholder, the parameter list together.
                    SqlStr = " INSERT INTO PATSURGERY( "
                    SqlStr += "  SR_SLNO                 , "
                    SqlStr += "  IP_NO                 , "
                    SqlStr += "  SRD_DATE              , "
                    SqlStr += "  SRN_HOURS             , "
                    SqlStr += "  RC_CODE               , "
                    SqlStr += "  BD_CODE               , "
                    SqlStr += "  SR_CODE               , "
                    SqlStr += "  US_CODE               , "
                    SqlStr += "  TH_CODE               , "
                    SqlStr += "  OU_CODE               , "
                    SqlStr += "  AN_CODE               , "
                    SqlStr += "  SRN_OPERATION         , "
                    SqlStr += "  SRN_THEATER           , "
                    SqlStr += "  SRN_OPERDIS           , "
                    SqlStr += "  SRN_THEARDIS          , "
                    SqlStr += "  TB_SLNO               , "
                    SqlStr += "  SRC_TYPE              , "
                    SqlStr += "  PT_NO                 , "
                    SqlStr += "  VSC_SLNO              , "
                    SqlStr += "  INS_SLNO              , "
                    SqlStr += "  SC_CODE               , "
                    SqlStr += "  SRN_OPERCOPAYPER      , "
                    SqlStr += "  SRN_OPERCOPAYAMT      , "
                    SqlStr += "  SRN_THERCOPAYPER      , "
                    SqlStr += "  SRN_THERCOPAYAMT      , "
                    SqlStr += "  SRN_OPERSCHEME        , "
                    SqlStr += "  SRN_THERSCHEME        , "
                    SqlStr += "  SRN_OPERDISPER        , "
                    SqlStr += "  SRN_THEARDISPER       , "
                    SqlStr += "  PTC_MHCODE            , "
                    SqlStr += "  SRN_HOSRATEOPERATION  , "
                    SqlStr += "  SRN_HOSRATETHEATER    , "
                    SqlStr += "  SRN_HOSRATEANTEST     , "
                    SqlStr += "  SRN_CHIEFSCHEME       , "
                    SqlStr += "  SRN_CHIEFCOPAYPER     ,   "
                    SqlStr += "  SRN_CHIEFCOPAYAMT     ,   "
                    SqlStr += "  SRN_1STASCHEME        ,   "
                    SqlStr += "  SRN_1STACOPAYPER      ,   "
                    SqlStr += "  SRN_1STACOPAYAMT      ,   "
                    SqlStr += "  SRN_2NDASCHEME        ,   "
                    SqlStr += "  SRN_2NDACOPAYPER      ,   "
                    SqlStr += "  SRN_2NDACOPAYAMT      ,   "
                    SqlStr += "  SRN_3RDASCHEME        ,   "
                    SqlStr += "  SRN_3RDACOPAYPER      ,   "
                    SqlStr += "  SRN_3RDAOPAYAMT       ,   "
                    SqlStr += "  SRN_GUESTSCHEME       ,   "
                    SqlStr += "  SRN_GUESTCOPAYPER     ,   "
                    SqlStr += "  SRN_GUESTOPAYAMT      ,   "
                    SqlStr += "  SRN_ANT1SCHEME        ,   "
                    SqlStr += "  SRN_ANT1COPAYPER      ,   "
                    SqlStr += "  SRN_ANT1OPAYAMT       ,   "
                    SqlStr += "  SRN_ANT2SCHEME        ,   "
                    SqlStr += "  SRN_ANT2COPAYPER      ,   "
                    SqlStr += "  SRN_ANT2OPAYAMT,SRC_SURGPLANTYPE ,srn_oppertheater,PSC_REMARKS,SRN_1STASST,SRN_2NDASST,SRN_3RDASST,SRN_GUEST,SRN_CHIEF,SRN_ANTEST,SRN_ANTEST2,srn_antdisper,srn_antdis,SRC_CHDOCODE"


                    ' The package columns are appended here and their values further down under
                    ' the same PackageBased = "Y" test; both must change together or the column
                    ' and value counts differ.
                    If .PackageBased = "Y" Then
                        SqlStr += "  ,SRC_PACKAGE,SRC_PKCODE"
                    End If
                    SqlStr += ",SRC_RESCHEDULE,SRN_RATEREDUCEPER,SRN_ACTRATEOPERATION,SRC_RATEENTERED , SRC_OPERTAXCODE , SRN_OPERTAXPER , SRN_OPERTOTTAX , SRN_OPERTOTTAXCH , "
                    SqlStr += " SRN_OPERTOTTAXCR , SRC_THEATTAXCODE , SRN_THEATTAXPER , SRN_THEATTOTTAX , SRN_THEATTOTTAXCH , SRN_THEATTOTTAXCR , SRC_TAXONNET ,    "
                    SqlStr += " SRN_OPERTAXSPLIT1 , SRN_OPERTAXSPLIT2 , SRN_OPERTAXSPLIT1CH , SRN_OPERTAXSPLIT2CH , SRN_OPERTAXSPLIT1CR , SRN_OPERTAXSPLIT2CR , SRN_OPERTAXSPLITPER ,   "
                    SqlStr += " SRN_THEATTAXSPLIT1 , SRN_THEATTAXSPLIT2 , SRN_THEATTAXSPLIT1CH , SRN_THEATTAXSPLIT2CH , SRN_THEATTAXSPLIT1CR , SRN_THEATTAXSPLIT2CR , SRN_THEATTAXSPLITPER )    "
                    ' SRD_DATE is formatted with the invariant culture as dd/MM/yyyy hh:mm:ss tt,
                    ' which matches Oracle's HH12 and AM mask; for example, 14:05 is sent as
                    ' 02:05:00 PM. The invariant culture keeps the "/" separator and the AM/PM
                    ' text fixed, since these custom format parts otherwise follow the current
                    ' culture.
                    SqlStr += "   VALUES('" & .SR_SLNO & "',?,to_date('" & .SurgeryDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM')," & .Surghours & ",?,?,"
                    SqlStr += " ?,?,? ,? ,"
                    SqlStr += " ?," & .OperationRate & "," & .TheterGrossAmount & "," & .OperationDiscountAmount & "," & .TheterDiscAmount & ","
                    SqlStr += " ?,?,?,"
                    SqlStr += " ?,?,?,"
                    SqlStr += " " & .OperCoPayPercent & "," & .OperCoPayAmount & ", " & .TheterCopayPercent & "," & .TheterCopayAmount & ",'" & .OperInsured & "',"
                    SqlStr += " '" & .Theterinsured & "'," & .OperationDiscountPercent & ", " & .TheterDiscPercent & " ,'" & .MultiHospitalCode & "'," & .HosOperationRate & ","
                    SqlStr += " " & .HosThaterRate & "," & .HosAnesthRate & " ,'" & .SurgeonChiefInsured & "'," & .SurgeonChiefCopayPercent & " ," & .SurgeonChiefCopayAmount & ", "
                    SqlStr += " '" & .Surgeon1stAssistInsured & "'," & .Surgeon1stAssistCopayPercent & "," & .Surgeon1stAssistCopayAmount & " , '" & .Surgeon2ndAssistInsured & "',"
                    SqlStr += "  " & .Surgeon2ndCopayPercent & "," & .Surgeon2ndAssistCopayAmount & ",'" & .Surgeon3rdAssistInsured & "'," & .Surgeon3rdCopayPercent & " , " & .Surgeon3rdAssistCopayAmount & ","
                    SqlStr += " '" & .SurgeonGuestInsured & "' ," & .SurgeonGuestCopayPercent & "," & .SurgeonGuestAssistCopayAmount & ",'" & .Anesth1stInsured & "'," & .Anesth1stCopayPercent & ","
                    ' SRN_OPPERTHEATER takes TheterOperPercent, and the "?" after it is the
                    ' PSC_REMARKS placeholder, the fifteenth and last one.
                    SqlStr += "" & .Anesth1stCopayAmount & ",'" & .Anesth2ndInsured & "'," & .Anesth2ndCopayPercent & "," & .Anesth2ndAssistCopayAmount & ",'" & .SurgeryPlanType & "'," & .TheterOperPercent & ", ? ,"
                    SqlStr += "" & .AS_OneSum & "," & .AS_TwoSum & "," & .AS_ThreeSum & "," & .GS_sum & "," & .CS_sum & "," & .Anst_one & "," & .Anst_two & "," & .Anst_DiscountPercent & "," & .Anst_DiscountAmount & ",'" & .ChiefSurgeon.Trim & "'"

                    If .PackageBased = "Y" Then
                        SqlStr += ",'" & .PackageBased & "',"
                        SqlStr += "'" & .PkCode & "'"
                    End If
                    ' SRC_RESCHEDULE, SRN_RATEREDUCEPER, SRN_ACTRATEOPERATION and SRC_RATEENTERED
                    ' follow; the last gets the RateEntryCompleted argument rather than a DTO
                    ' field.
                    SqlStr += ",'" & .RescheduleStatus & "'," & .SRN_RATEREDUCEPER & "," & .SRN_ACTRATEOPERATION & ",'" & RateEntryCompleted & "' "

                    SqlStr += ", '" & .OperTaxcode & "'," & .OperTaxPer & "," & .OperTotTax & "," & .OperTotTaxCH & " , " & .OperTotTaxCR & " "
                    SqlStr += ", '" & .TheterTaxcode & "'," & .TheterTaxPer & "," & .TheterTotTax & "," & .TheterTotTaxCH & " , " & .TheterTotTaxCR & " "
                    SqlStr += ", '" & .TaxOnNet & "' "
                    SqlStr += ", " & .OperCgst & "," & .OperSgst & "," & .OperCgstCH & "," & .OperSgstCH & ", " & .OperCgstCR & " "
                    SqlStr += ", " & .OperSgstCr & "," & .OperSpliPer & "," & .TheatCgst & "," & .TheatSgst & " , " & .TheatCgstCH & " "
                    SqlStr += ", " & .TheatSgstCH & "," & .TheatCgstCR & "," & .TheatSgstCR & "," & .TheatSplitPer & " ) "

                    ' Parameters are added in placeholder order, and SRC_TYPE receives IPOP.
                    ' Appending "" turns a Nothing string into an empty one so no parameter is
                    ' bound to Nothing, except OuCode, which is trimmed first and throws if it is
                    ' Nothing.
                    cmd.CommandText = SqlStr
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", .IpNo & "")
                    cmd.Parameters.AddWithValue("?", .RoomCatCode & "")
                    cmd.Parameters.AddWithValue("?", .BedCode & "")
                    cmd.Parameters.AddWithValue("?", .SurgeryCode & "")
                    cmd.Parameters.AddWithValue("?", .UserCode & "")
                    cmd.Parameters.AddWithValue("?", .TheatreCode & "")
                    cmd.Parameters.AddWithValue("?", .OuCode.Trim() & "")
                    cmd.Parameters.AddWithValue("?", .AnesthesiaType & "")
                    cmd.Parameters.AddWithValue("?", .TbSlNo & "")
                    cmd.Parameters.AddWithValue("?", .IPOP & "")
                    cmd.Parameters.AddWithValue("?", .PatientNo & "")
                    cmd.Parameters.AddWithValue("?", .Visitkey & "")
                    cmd.Parameters.AddWithValue("?", .InsSlno & "")
                    cmd.Parameters.AddWithValue("?", .ScCode & "")
                    ' Remarks gets an explicitly VarChar-typed parameter instead of AddWithValue.
                    ' Trim is called on it directly, so a Nothing Remarks throws here and the
                    ' whole save rolls back.
                    Dim RemarksParam As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    RemarksParam.Value = .Remarks.Trim
                    cmd.Parameters.Add(RemarksParam)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()



                    ' Charge lines of a new entry: each line with Gross above zero becomes a
                    ' patsurdetl row keyed by the new serial, with the surgery date and hospital
                    ' code, and lines of zero or negative gross are not written. Inside this inner
                    ' With, fields of the entry itself are reached through SurgeryEntryList
                    ' because the dot prefix now refers to the charge line.
                    For Each ObjOd As SurgeryEntryOperationChargesDTO In .ListOperationChargesDTO
                        With ObjOd
                            If .Gross > 0 Then
                                SqlStr = " INSERT INTO patsurdetl( "
                                SqlStr += "  SR_SLNO  , "
                                SqlStr += "  SRD_DATE , "
                                SqlStr += "  PC_CODE,"
                                SqlStr += "  SRN_AMOUNT,"
                                SqlStr += "  SRN_DISCOUNT,"
                                SqlStr += "  PDC_MHCODE,"
                                SqlStr += "  RPN_COPAYMENTPER,"
                                SqlStr += "    RPN_COPAYMENT,RPC_SCHEME,SDC_PKCODE,SDC_PACKAGE,DA_CODE , PSN_TOTTAX , PSN_TOTTAXCH , PSN_TOTTAXCR , "
                                SqlStr += "    PSN_TOTTAXSPLIT1,PSN_TOTTAXSPLIT2,PSN_TAXSPLIT1CH,PSN_TAXSPLIT2CH,PSN_TAXSPLIT1CR , PSN_TAXSPLIT2CR ) "
                                SqlStr += " values("
                                SqlStr += "'" & SurgeryEntryList.SR_SLNO.Trim & "',"
                                SqlStr += " to_date('" & SurgeryEntryList.SurgeryDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM') ,"
                                SqlStr += " '" & .PCcode.Trim() & "', "
                                SqlStr += " " & .Gross & ", "
                                SqlStr += " " & .DsicAmnt & ", "
                                SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "', "
                                SqlStr += " " & .CopayPercent & ", "
                                SqlStr += " " & .CopayAmnt & ",'" & .UnderInsurence & "','" & .PkCode & "','" & .UnderPackage & "','" & .DisAuthorityCode.Trim & "' , "
                                SqlStr += " '" & .TotalTaxAmount & "','" & .TotalTaxAmountCash & "','" & .TotalTaxAmountCredit & "' , "
                                SqlStr += " '" & .OperChargeCgst & "','" & .OperChargeSgst & "','" & .OperChargeCgstCH & "' , "
                                SqlStr += " '" & .OperChargeSgstCH & "','" & .OperChargeCgstCR & "','" & .OperChargeSgstCR & "') "
                                cmd.CommandText = SqlStr
                                cmd.ExecuteNonQuery()
                            End If
                        End With
                    Next

                    ' DISC_CHECK runs only when a discount patient number is given and no
                    ' insurance serial is set. VB's And evaluates both sides, so both
                    ' DiscPatientNo and InsSlno must be non-Nothing. The previous and current
                    ' discount amounts are rounded to two places and passed with the surgery date
                    ' as dd/MM/yyyy; an error raised inside the block fails ExecuteNonQuery and
                    ' rolls back the save.
                    If .DiscPatientNo.Trim.Length > 0 And .InsSlno.Trim.Length <= 0 Then
                        SqlStr = " declare"
                        SqlStr += "  result number;"
                        SqlStr += "  begin"
                        SqlStr += "  result := DISC_CHECK('" & .DiscPatientNo & "','" & Math.Round(.PrevDiscountAmount, 2) & "','" & Math.Round(.CurrentDiscAmount, 2) & "',to_date('" & New ClassDbFunctions().GetDateString(.SurgeryDate, "dd/MM/yyyy") & "','dd/MM/yyyy'));"
                        SqlStr += "  end;"
                        cmd.CommandText = SqlStr
                        Dim Diresult As String = cmd.ExecuteNonQuery
                    End If
                Else


                    ' Edit branch. The stored operation, theatre, discount and tax totals are read
                    ' first so that the discount bill linked to this surgery is flagged only when
                    ' one of them changes.
                    Dim OpAlreadySum As Double = 0
                    Dim OpDidAmt As Double = 0
                    Dim ThAlreadySum As Double = 0
                    Dim ThDidAmt As Double = 0
                    Dim DiscountBillSlNo As String = ""
                    Dim TotTaxAmt As Double = 0
                    Dim TotTherTaxAmt As Double = 0

                    Dim dts As New DataTable
                    SqlStr = "Select Nvl(Srn_Operation,0) Srn_Operation,"
                    SqlStr = SqlStr & "Nvl(Srn_Theater,0) Srn_Theater, "
                    SqlStr = SqlStr & "Nvl(Srn_Operdis,0) Srn_Operdis,"
                    SqlStr = SqlStr & "Nvl(Srn_Theardis,0) Srn_Theardis, "
                    SqlStr = SqlStr & "Nvl(Srn_Opertottax,0) Srn_Opertottax,"
                    SqlStr = SqlStr & "Nvl(Srn_Theattottax,0) Srn_Theattottax,"
                    SqlStr = SqlStr & "Dmc_Slno From Patsurgery "
                    SqlStr = SqlStr & "Where Sr_Slno = '" & .SR_SLNO & "' "
                    SqlStr = SqlStr & " "
                    cmd.CommandText = SqlStr
                    Using Drd As OleDbDataReader = cmd.ExecuteReader
                        dts.Load(Drd)
                    End Using
                    ' With no PATSURGERY row for SR_SLNO, the stored values stay 0 and
                    ' DiscountBillSlNo stays empty, so no bill is flagged. A NULL Dmc_Slno also
                    ' gives an empty string through ToString.
                    If dts.Rows.Count > 0 Then
                        DiscountBillSlNo = dts.Rows(0)("Dmc_Slno").ToString
                        OpDidAmt = Val(dts.Rows(0)("Srn_Theater"))
                        OpAlreadySum = Val(dts.Rows(0)("Srn_Operation"))
                        ThAlreadySum = Val(dts.Rows(0)("Srn_Operdis"))
                        ThDidAmt = Val(dts.Rows(0)("Srn_Theardis"))
                        TotTaxAmt = Val(dts.Rows(0)("Srn_Opertottax"))
                        TotTherTaxAmt = Val(dts.Rows(0)("Srn_Theattottax"))
                    End If
                    If DiscountBillSlNo <> "" Then
                        ' Each stored value is compared with the value about to be written to the
                        ' same column: Srn_Operation with OperationRate, Srn_Theater with
                        ' TheterGrossAmount, Srn_Operdis with OperationDiscountAmount,
                        ' Srn_Theardis with TheterDiscAmount, and the two tax totals with
                        ' OperTotTax and TheterTotTax. For example, a stored 5000 against a new
                        ' OperationRate of 5500 flags the bill, while identical values leave it
                        ' untouched.
                        If (OpAlreadySum <> Val(.OperationRate)) Or (OpDidAmt <> Val(.TheterGrossAmount)) Or (ThAlreadySum <> Val(.OperationDiscountAmount)) Or (ThDidAmt <> Val(.TheterDiscAmount)) Or (TotTaxAmt <> Val(.OperTotTax)) Or (TotTherTaxAmt <> Val(.TheterTotTax)) Then
                            SqlStr = "Update Disbillmast Set Dmc_Edituscode = '" & System.Web.HttpContext.Current.Session("UserCode") & "',"
                            SqlStr = SqlStr & "Dmc_Detmodified = 'Y' Where Dmc_Slno = '" & DiscountBillSlNo & "'"
                            cmd.CommandText = SqlStr
                            cmd.ExecuteNonQuery()
                        End If
                    End If

                    ' The UPDATE uses the same fifteen placeholders in the same order as the
                    ' insert, with PSC_REMARKS last. SRD_DATE and Dmc_Slno are not in the SET
                    ' list, so an edit keeps the stored surgery date and discount bill link.
                    SqlStr = " update patsurgery set                            "
                    SqlStr = SqlStr & " IP_NO                    = ? ,  "
                    SqlStr = SqlStr & " SRN_HOURS                = " & .Surghours & " ,  "
                    SqlStr = SqlStr & " RC_CODE                  = ? ,  "
                    SqlStr = SqlStr & " BD_CODE                  = ? ,  "
                    SqlStr = SqlStr & " SR_CODE                  = ? ,  "
                    SqlStr = SqlStr & " US_CODE                  = ? ,  "
                    SqlStr = SqlStr & " TH_CODE                  = ? ,  "
                    SqlStr = SqlStr & " OU_CODE                  = ? ,  "
                    SqlStr = SqlStr & " AN_CODE                  = ? ,  "
                    SqlStr = SqlStr & " SRN_OPERATION            = " & .OperationRate & " ,  "
                    SqlStr = SqlStr & " SRN_THEATER              = " & .TheterGrossAmount & " ,  "
                    SqlStr = SqlStr & " SRN_OPERDIS              = " & .OperationDiscountAmount & ",  "
                    SqlStr = SqlStr & " SRN_THEARDIS             = " & .TheterDiscAmount & " ,  "
                    SqlStr = SqlStr & " TB_SLNO                  = ? ,  "
                    SqlStr = SqlStr & " SRC_TYPE                 = ? ,   "
                    SqlStr = SqlStr & " PT_NO                    = ? ,   "
                    SqlStr = SqlStr & " VSC_SLNO                 = ? ,   "
                    SqlStr = SqlStr & " INS_SLNO                 = ? ,  "
                    SqlStr = SqlStr & " SC_CODE                  = ? ,  "
                    SqlStr = SqlStr & " SRN_OPERCOPAYPER         = " & .OperCoPayPercent & " ,  "
                    SqlStr = SqlStr & " SRN_OPERCOPAYAMT         = " & .OperCoPayAmount & " ,  "
                    SqlStr = SqlStr & " SRN_THERCOPAYPER         = " & .TheterCopayPercent & " ,  "
                    SqlStr = SqlStr & " SRN_THERCOPAYAMT         = " & .TheterCopayAmount & " ,  "
                    SqlStr = SqlStr & " SRN_OPERSCHEME           = '" & .OperInsured & "' ,  "
                    SqlStr = SqlStr & " SRN_THERSCHEME           = '" & .Theterinsured & "' ,  "
                    SqlStr = SqlStr & " SRN_OPERDISPER           = " & .OperationDiscountPercent & " ,  "
                    SqlStr = SqlStr & " SRN_THEARDISPER          = " & .TheterDiscPercent & " ,  "
                    SqlStr = SqlStr & " PTC_MHCODE               = '" & .MultiHospitalCode & "' ,   "
                    SqlStr = SqlStr & " SRN_HOSRATEOPERATION       = '" & .HosOperationRate & "' ,   "
                    SqlStr = SqlStr & " SRN_HOSRATETHEATER       = " & .HosThaterRate & " ,   "
                    SqlStr = SqlStr & " SRN_HOSRATEANTEST        = " & .HosAnesthRate & ","
                    SqlStr = SqlStr & "  SRN_CHIEFSCHEME  = '" & .SurgeonChiefInsured & "', "
                    SqlStr = SqlStr & " SRN_CHIEFCOPAYPER = " & .SurgeonChiefCopayPercent & "  , "
                    SqlStr = SqlStr & " SRN_CHIEFCOPAYAMT = " & .SurgeonChiefCopayAmount & " ,  "
                    SqlStr = SqlStr & " SRN_1STASCHEME    = '" & .Surgeon1stAssistInsured & "' ,  "
                    SqlStr = SqlStr & " SRN_1STACOPAYPER  = " & .Surgeon1stAssistCopayPercent & " ,  "
                    SqlStr = SqlStr & " SRN_1STACOPAYAMT  = " & .Surgeon1stAssistCopayAmount & ",   "
                    SqlStr = SqlStr & " SRN_2NDASCHEME    = '" & .Surgeon2ndAssistInsured & "' ,  "
                    SqlStr = SqlStr & " SRN_2NDACOPAYPER  = " & .Surgeon2ndCopayPercent & "  , "
                    SqlStr = SqlStr & " SRN_2NDACOPAYAMT  = " & .Surgeon2ndAssistCopayAmount & " ,  "
                    SqlStr = SqlStr & " SRN_3RDASCHEME    = '" & .Surgeon3rdAssistInsured & "'  , "
                    SqlStr = SqlStr & " SRN_3RDACOPAYPER  = " & .Surgeon3rdCopayPercent & " ,  "
                    SqlStr = SqlStr & " SRN_3RDAOPAYAMT   = " & .Surgeon3rdAssistCopayAmount & " ,  "
                    SqlStr = SqlStr & " SRN_GUESTSCHEME   = '" & .SurgeonGuestInsured & "'  , "
                    SqlStr = SqlStr & " SRN_GUESTCOPAYPER = " & .SurgeonGuestCopayPercent & "  , "
                    SqlStr = SqlStr & " SRN_GUESTOPAYAMT  = " & .SurgeonGuestAssistCopayAmount & " ,  "
                    SqlStr = SqlStr & " SRN_ANT1SCHEME    = '" & .Anesth1stInsured & "'  , "
                    SqlStr = SqlStr & " SRN_ANT1COPAYPER  = " & .Anesth1stCopayPercent & " ,  "
                    SqlStr = SqlStr & " SRN_ANT1OPAYAMT   = " & .Anesth1stCopayAmount & "  , "
                    SqlStr = SqlStr & " SRN_ANT2SCHEME    = '" & .Anesth2ndInsured & "' ,  "
                    SqlStr = SqlStr & " SRN_ANT2COPAYPER  = " & .Anesth2ndCopayPercent & " ,  "
                    SqlStr = SqlStr & " SRN_ANT2OPAYAMT   = " & .Anesth2ndAssistCopayAmount & " ,  "
                    SqlStr = SqlStr & " SRC_RATEENTERED   = '" & RateEntryCompleted & "' ,  "
                    SqlStr = SqlStr & " SRN_1STASST   = " & .AS_OneSum & " ,  "
                    SqlStr = SqlStr & " SRN_2NDASST   = " & .AS_TwoSum & " ,  "
                    SqlStr = SqlStr & " SRN_3RDASST   = " & .AS_ThreeSum & " ,  "
                    SqlStr = SqlStr & " SRN_GUEST   = " & .GS_sum & " ,  "
                    SqlStr = SqlStr & " SRN_CHIEF   = " & .CS_sum & " ,  "
                    SqlStr = SqlStr & " SRN_ANTEST   = " & .Anst_one & " ,  "
                    SqlStr = SqlStr & " SRN_ANTEST2   = " & .Anst_two & " ,  "
                    SqlStr = SqlStr & " srn_antdisper    = " & .Anst_DiscountPercent & " ,  "
                    SqlStr = SqlStr & " srn_antdis    = " & .Anst_DiscountAmount & " ,  "
                    SqlStr = SqlStr & " PSC_REMARKS   = ? ,SRC_CHDOCODE='" & .ChiefSurgeon.Trim & "'  "
                    ' When PackageBased is not "Y", SRC_PACKAGE and SRC_PKCODE are left out of the
                    ' SET list, so an edit leaves any package already stored on the row as it was.
                    If .PackageBased = "Y" Then
                        SqlStr = SqlStr & "  ,SRC_PACKAGE='" & .PackageBased & "',"
                        SqlStr = SqlStr & "  SRC_PKCODE='" & .PkCode & "' "
                    End If
                    SqlStr = SqlStr & "   ,SRC_SURGPLANTYPE = '" & .SurgeryPlanType & "',SRC_RESCHEDULE='" & .RescheduleStatus & "',SRN_RATEREDUCEPER=" & .SRN_RATEREDUCEPER & ""
                    SqlStr = SqlStr & "   ,SRN_ACTRATEOPERATION = '" & .SRN_ACTRATEOPERATION & "' ,"
                    SqlStr = SqlStr & "    SRC_OPERTAXCODE  = '" & .OperTaxcode & "' ,"
                    SqlStr = SqlStr & " SRN_OPERTAXPER = " & .OperTaxPer & " ,"
                    SqlStr = SqlStr & " SRN_OPERTOTTAX = " & .OperTotTax & " ,"
                    SqlStr = SqlStr & "        SRN_OPERTOTTAXCH = " & .OperTotTaxCH & " ,"
                    SqlStr = SqlStr & " SRN_OPERTOTTAXCR =  " & .OperTotTaxCR & " ,"
                    SqlStr = SqlStr & " SRC_THEATTAXCODE  = '" & .TheterTaxcode & "' ,"
                    SqlStr = SqlStr & " SRN_THEATTAXPER = " & .TheterTaxPer & " ,"
                    SqlStr = SqlStr & "      SRN_THEATTOTTAX =  " & .TheterTotTax & ","
                    SqlStr = SqlStr & "       SRN_THEATTOTTAXCH = " & .TheterTotTaxCH & ","
                    SqlStr = SqlStr & " SRN_THEATTOTTAXCR = " & .TheterTotTaxCR & ","
                    SqlStr = SqlStr & "      SRC_TAXONNET = '" & .TaxOnNet & "' , "

                    SqlStr = SqlStr & "      SRN_OPERTAXSPLIT1 = '" & .OperCgst & "' , "
                    SqlStr = SqlStr & "      SRN_OPERTAXSPLIT2 = '" & .OperSgst & "' , "
                    SqlStr = SqlStr & "      SRN_OPERTAXSPLIT1CH = '" & .OperCgstCH & "' , "
                    SqlStr = SqlStr & "      SRN_OPERTAXSPLIT2CH = '" & .OperSgstCH & "' , "
                    SqlStr = SqlStr & "      SRN_OPERTAXSPLIT1CR = '" & .OperCgstCR & "' , "
                    SqlStr = SqlStr & "      SRN_OPERTAXSPLIT2CR = '" & .OperSgstCr & "' , "
                    SqlStr = SqlStr & "      SRN_OPERTAXSPLITPER = '" & .OperSpliPer & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLIT1 = '" & .TheatCgst & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLIT2 = '" & .TheatSgst & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLIT1CH = '" & .TheatCgstCH & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLIT2CH = '" & .TheatSgstCH & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLIT1CR = '" & .TheatCgstCR & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLIT2CR = '" & .TheatSgstCR & "' , "
                    SqlStr = SqlStr & "      SRN_THEATTAXSPLITPER = '" & .TheatSplitPer & "'   "

                    SqlStr = SqlStr & " WHERE SR_SLNO            = '" & .SR_SLNO & "'  "
                    cmd.CommandText = SqlStr
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", .IpNo & "")
                    cmd.Parameters.AddWithValue("?", .RoomCatCode & "")
                    cmd.Parameters.AddWithValue("?", .BedCode & "")
                    cmd.Parameters.AddWithValue("?", .SurgeryCode & "")
                    cmd.Parameters.AddWithValue("?", .UserCode & "")
                    cmd.Parameters.AddWithValue("?", .TheatreCode & "")
                    cmd.Parameters.AddWithValue("?", .OutletCode & "")
                    cmd.Parameters.AddWithValue("?", .AnesthesiaType & "")
                    cmd.Parameters.AddWithValue("?", .TbSlNo & "")
                    cmd.Parameters.AddWithValue("?", .IPOP & "")
                    cmd.Parameters.AddWithValue("?", .PatientNo & "")
                    cmd.Parameters.AddWithValue("?", .Visitkey & "")
                    cmd.Parameters.AddWithValue("?", .InsSlno & "")
                    cmd.Parameters.AddWithValue("?", .ScCode & "")
                    Dim RemarksParam As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    RemarksParam.Value = .Remarks.Trim
                    cmd.Parameters.Add(RemarksParam)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                    ' Charge lines of an edited entry are matched on serial, PC_CODE and hospital
                    ' code. A matched row is updated whatever its new Gross, even 0, while an
                    ' unmatched line is inserted only when Gross is above zero. Stored rows whose
                    ' PC_CODE is not in the list are left as they are, since nothing here deletes
                    ' from patsurdetl.
                    For Each ObjOd As SurgeryEntryOperationChargesDTO In .ListOperationChargesDTO
                        With ObjOd
                            Dim RowCnt As Integer
                            SqlStr = "select count(*) from patsurdetl  where SR_SLNO='" & SurgeryEntryList.SR_SLNO.Trim & "' and PC_CODE='" & .PCcode.Trim & "' and PDC_MHCODE='" & SurgeryEntryList.MultiHospitalCode.Trim & "'"
                            cmd.CommandText = SqlStr
                            RowCnt = cmd.ExecuteScalar
                            ' Before a matched row is updated, its stored amount, discount and tax
                            ' are read so they can be compared with the new Gross, DsicAmnt and
                            ' TotalTaxAmount.
                            If RowCnt > 0 Then
                                Dim OdDt As New DataTable
                                Dim OdAlreadySum As Double = 0
                                Dim OdDidAmt As Double = 0
                                Dim OdTotTaxAmt As Double = 0
                                SqlStr = "Select Nvl(Srn_Amount,0) Srn_Amount,"
                                SqlStr = SqlStr & "Nvl(Srn_Discount,0) Srn_Discount,"
                                SqlStr = SqlStr & "Nvl(Psn_Tottax,0) Tottax "
                                SqlStr = SqlStr & "From Patsurdetl "
                                SqlStr = SqlStr & "Where Sr_Slno = '" & SurgeryEntryList.SR_SLNO.Trim & "' "
                                SqlStr = SqlStr & "And Pc_Code  = '" & .PCcode.Trim & "' "
                                SqlStr = SqlStr & "And Pdc_Mhcode = '" & SurgeryEntryList.MultiHospitalCode.Trim & "'"
                                cmd.CommandText = SqlStr
                                Using OdDrd As OleDbDataReader = cmd.ExecuteReader
                                    OdDt.Load(OdDrd)
                                End Using
                                If OdDt.Rows.Count > 0 Then
                                    OdAlreadySum = Val(OdDt.Rows(0)("Srn_Amount"))
                                    OdDidAmt = Val(OdDt.Rows(0)("Srn_Discount"))
                                    OdTotTaxAmt = Val(OdDt.Rows(0)("Tottax"))
                                End If
                                ' DiscountBillSlNo here is the Dmc_Slno read from the surgery
                                ' header before its update, not the Disbillmast lookup by IP_NO
                                ' used for a new entry. When it is empty, charge-line changes flag
                                ' nothing.
                                If DiscountBillSlNo <> "" Then
                                    If (OdAlreadySum <> Val(.Gross)) Or (OdDidAmt <> Val(.DsicAmnt)) Or (OdTotTaxAmt <> Val(.TotalTaxAmount)) Then
                                        SqlStr = "Update Disbillmast Set Dmc_Edituscode = '" & System.Web.HttpContext.Current.Session("UserCode") & "',"
                                        SqlStr = SqlStr & "Dmc_Detmodified = 'Y' Where Dmc_Slno = '" & DiscountBillSlNo & "'"
                                        cmd.CommandText = SqlStr
                                        cmd.ExecuteNonQuery()
                                    End If
                                End If
                                SqlStr = " update patsurdetl set "
                                SqlStr = SqlStr & "  SRN_AMOUNT=" & .Gross & ","
                                SqlStr = SqlStr & "  SRN_DISCOUNT=" & .DsicAmnt & ","
                                SqlStr = SqlStr & "  RPN_COPAYMENTPER=" & .CopayPercent & ","
                                SqlStr = SqlStr & "    RPN_COPAYMENT=" & .CopayAmnt & ""
                                SqlStr = SqlStr & " ,RPC_SCHEME='" & .UnderInsurence & "',SDC_PKCODE='" & .PkCode & "',SDC_PACKAGE='" & .UnderPackage & "',DA_CODE='" & .DisAuthorityCode.Trim & "' , "
                                SqlStr = SqlStr & " PSN_TOTTAX  = " & .TotalTaxAmount & " , PSN_TOTTAXCH = " & .TotalTaxAmountCash & " , PSN_TOTTAXCR = " & .TotalTaxAmountCredit & " , "
                                SqlStr = SqlStr & " PSN_TOTTAXSPLIT1  = " & .OperChargeCgst & " , PSN_TOTTAXSPLIT2 = " & .OperChargeSgst & " , PSN_TAXSPLIT1CH = " & .OperChargeCgstCH & " , "
                                SqlStr = SqlStr & " PSN_TAXSPLIT2CH  = " & .OperChargeSgstCH & " , PSN_TAXSPLIT1CR = " & .OperChargeCgstCR & " , PSN_TAXSPLIT2CR = " & .OperChargeSgstCR & "  "
                                SqlStr = SqlStr & "  where SR_SLNO='" & SurgeryEntryList.SR_SLNO.Trim & "' "
                                SqlStr = SqlStr & " and PC_CODE='" & .PCcode.Trim & "'"
                                SqlStr = SqlStr & " and PDC_MHCODE='" & SurgeryEntryList.MultiHospitalCode.Trim & "'"

                                cmd.CommandText = SqlStr
                                cmd.ExecuteNonQuery()
                            Else
                                If .Gross > 0 Then
                                    SqlStr = "INSERT INTO patsurdetl( "
                                    SqlStr += "  SR_SLNO  , "
                                    SqlStr += "  SRD_DATE , "
                                    SqlStr += "  PC_CODE,"
                                    SqlStr += "  SRN_AMOUNT,"
                                    SqlStr += "  SRN_DISCOUNT,"
                                    SqlStr += "  PDC_MHCODE,"
                                    SqlStr += "  RPN_COPAYMENTPER,"
                                    SqlStr += "    RPN_COPAYMENT,RPC_SCHEME,SDC_PKCODE,SDC_PACKAGE,DA_CODE , PSN_TOTTAX , PSN_TOTTAXCH , PSN_TOTTAXCR , "
                                    SqlStr += "    PSN_TOTTAXSPLIT1,PSN_TOTTAXSPLIT2,PSN_TAXSPLIT1CH,PSN_TAXSPLIT2CH,PSN_TAXSPLIT1CR , PSN_TAXSPLIT2CR ) "
                                    SqlStr += " values("
                                    SqlStr += "'" & SurgeryEntryList.SR_SLNO.Trim & "',"
                                    SqlStr += " to_date('" & SurgeryEntryList.SurgeryDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM') ,"
                                    SqlStr += " '" & .PCcode.Trim() & "', "
                                    SqlStr += " " & .Gross & ", "
                                    SqlStr += " " & .DsicAmnt & ", "
                                    SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "', "
                                    SqlStr += " " & .CopayPercent & ", "
                                    SqlStr += " " & .CopayAmnt & ",'" & .UnderInsurence & "','" & .PkCode & "','" & .UnderPackage & "','" & .DisAuthorityCode.Trim & "', "
                                    SqlStr += " '" & .TotalTaxAmount & "' , '" & .TotalTaxAmountCash & "' , '" & .TotalTaxAmountCredit & "' , "
                                    SqlStr += " '" & .OperChargeCgst & "','" & .OperChargeSgst & "','" & .OperChargeCgstCH & "' , "
                                    SqlStr += " '" & .OperChargeSgstCH & "','" & .OperChargeCgstCR & "','" & .OperChargeSgstCR & "') "
                                    cmd.CommandText = SqlStr
                                    cmd.ExecuteNonQuery()
                                End If
                            End If
                        End With
                    Next

                    ' Same DISC_CHECK call and condition as for a new entry.
                    If .DiscPatientNo.Trim.Length > 0 And .InsSlno.Trim.Length <= 0 Then
                        SqlStr = " declare"
                        SqlStr += "  result number;"
                        SqlStr += "  begin"
                        SqlStr += "  result := DISC_CHECK('" & .DiscPatientNo & "','" & Math.Round(.PrevDiscountAmount, 2) & "','" & Math.Round(.CurrentDiscAmount, 2) & "',to_date('" & New ClassDbFunctions().GetDateString(.SurgeryDate, "dd/MM/yyyy") & "','dd/MM/yyyy'));"
                        SqlStr += "  end;"
                        cmd.CommandText = SqlStr
                        Dim Diresult As String = cmd.ExecuteNonQuery
                    End If

                    ' A transblcklog row is written only for edits with FromConsBillEdit = "Y". It
                    ' carries opcslno, CurMachine, the session's user code and web session ID, and
                    ' the OS account name of the process running this code. trn_orasid is the SID
                    ' column of the first row from GetSessionDetails, or empty when it returns no
                    ' rows, and trn_oraserial is written as ''.
                    If FromConsBillEdit = "Y" Then
                        Dim CurOsUser As String = System.Environment.UserName
                        Dim CurSessionDt As DataTable = New OPBillDAL().GetSessionDetails()
                        Dim CurSessionNo As String = ""
                        If CurSessionDt.Rows.Count > 0 Then
                            CurSessionNo = CurSessionDt.Rows(0)("SID").ToString
                        End If
                        SqlStr = "INSERT "
                        SqlStr += "INTO transblcklog "
                        SqlStr += "  ( "
                        SqlStr += "    trc_module, "
                        SqlStr += "    trc_screen, "
                        SqlStr += "    trc_pkslno, "
                        SqlStr += "    trc_MACHINE, "
                        SqlStr += "    trc_OSUSER, "
                        SqlStr += "    trc_EDUSCODE, "
                        SqlStr += "    trd_date, "
                        SqlStr += "    trn_orasid, "
                        SqlStr += "    trn_oraserial, "
                        SqlStr += "    TRC_WEBSESSIONID "
                        SqlStr += "  ) "
                        SqlStr += "  VALUES "
                        SqlStr += "  ( "
                        SqlStr += "    'OP', "
                        SqlStr += "    'CBSR', "
                        SqlStr += "    '" & opcslno & "', "
                        SqlStr += "    '" & CurMachine & "', "
                        SqlStr += "    '" & CurOsUser & "', "
                        SqlStr += "    '" & System.Web.HttpContext.Current.Session("UserCode") & "', "
                        SqlStr += "    sysdate, "
                        SqlStr += "    '" & CurSessionNo & "', "
                        SqlStr += "    '', "
                        SqlStr += "    '" & System.Web.HttpContext.Current.Session.SessionID & "'"
                        SqlStr += "  )"
                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End If

                End If

                ' Resource rows are replaced by type: the stored rows of one SRC_TYPE for this
                ' serial and hospital are deleted, then the matching list is inserted. The delete
                ' must come before its inserts or the new rows would be removed with the old ones,
                ' and an empty list leaves that type with no rows. Each delete filters on its own
                ' SRC_TYPE, so the types do not disturb one another.
                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSURGERYRESOURCESDETL "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "' and SRC_TYPE='SR' "
                    SqlStr = SqlStr & "and MH_CODE='" & SurgeryEntryList.MultiHospitalCode & "' "
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()

                End If

                ' 'SR' rows come from ListSurgeonDto. Each records the entering user's code and
                ' SYSDATE, plus SRC_STERNALCLOSURE, which the other resource types do not write.
                For Each obSS As SurgeryEntrySurgeonDTO In .ListSurgeonDto
                    With obSS
                        SqlStr = "Insert into PATSURGERYRESOURCESDETL(SR_SLNO, SRC_STERNALCLOSURE, "
                        SqlStr += "  SRC_TYPE          , "
                        SqlStr += "  DO_CODE           , "
                        SqlStr += "  US_CODE           , "
                        SqlStr += "  SRD_CREATEDDATE   , "
                        SqlStr += "  MH_CODE           , "
                        SqlStr += "  SRC_RESOURCETYPE  ,"
                        SqlStr += "  SRN_OPPER         ,"
                        SqlStr += "  SRN_NETAMOUNT     ,"
                        SqlStr += "  SRN_COPAYPER      ,"
                        SqlStr += "  SRN_COPAYAMT   ,SRN_GROSS,SRN_INCENTPER,SRN_DISPER,SRN_DISCOUNT,SRC_INSURED,"
                        SqlStr += " SRC_TAXCODE , "
                        SqlStr += "  SRN_TAXPER  ,"
                        SqlStr += "  SRN_TOTTAX  ,"
                        SqlStr += "  SRN_TOTTAXCH  ,"
                        SqlStr += "  SRN_TOTTAXCR   ,   "
                        SqlStr += "  SRN_TAXSPLIT1 , "
                        SqlStr += "  SRN_TAXSPLIT2  ,"
                        SqlStr += "  SRN_TAXSPLIT1CH  ,"
                        SqlStr += "  SRN_TAXSPLIT2CH  ,"
                        SqlStr += "  SRN_TAXSPLIT1CR   ,   "
                        SqlStr += "  SRN_TAXSPLIT2CR , "
                        SqlStr += "  SRN_TAXSPLITPER   )   "

                        SqlStr += " VALUES('" & SurgeryEntryList.SR_SLNO & "' , '" & .SternalClosure & "' ,"
                        SqlStr += " 'SR' , "
                        SqlStr += "  '" & .Docode.Trim & "' , "
                        SqlStr += "    '" & SurgeryEntryList.UserCode & "'  ,  "
                        SqlStr += "  sysdate , "
                        SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "' , "
                        SqlStr += " '" & .SurgeonType.Trim & "' , "
                        SqlStr += "   " & .OperPercent & " , "
                        SqlStr += "  " & .NetAmount & ","
                        SqlStr += " " & .CoPayPercent & ","
                        ' The values follow this statement's own column order: copay amount,
                        ' gross, incentive, discount percent, discount, then the insured flag.
                        SqlStr += " " & .CopayAmount & " ," & .GrossAmount & "," & .Insentive & "," & .DiscountPercent & "," & .Discount & ",'" & .insured & "',"

                        SqlStr += " '" & .SurgTaxCode & "' , "
                        SqlStr += "  ' " & .SurgTaxPer & "' , "
                        SqlStr += "  '" & .SurgTaxAmount & "',"
                        SqlStr += " '" & .SurgTotTaxCH & "',"
                        SqlStr += " '" & .SurgTotTaxCR & "' , "
                        SqlStr += " '" & .SurgCgst & "' , "
                        SqlStr += "  ' " & .SurgSgst & "' , "
                        SqlStr += " '" & .SurgCgstCH & "' , "
                        SqlStr += "  ' " & .SurgSgstCH & "' , "
                        SqlStr += "  '" & .SurgCgstCR & "',"
                        SqlStr += " '" & .SurgSgstCR & "',"
                        SqlStr += " '" & .SurgSplitPer & "' )"

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End With
                Next

                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSURGERYRESOURCESDETL "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "' and SRC_TYPE='AN' "
                    SqlStr = SqlStr & "and MH_CODE='" & SurgeryEntryList.MultiHospitalCode & "' "
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()
                End If

                ' 'AN' rows come from ListAnesthetiologistDTO, with the same amount and tax
                ' columns as the surgeon rows.
                For Each obSS As SurgeryEntryAnesthetiologistDTO In .ListAnesthetiologistDTO
                    With obSS
                        SqlStr = "Insert into PATSURGERYRESOURCESDETL(SR_SLNO,"
                        SqlStr += "  SRC_TYPE , "
                        SqlStr += "  DO_CODE , "
                        SqlStr += "  US_CODE , "
                        SqlStr += " SRD_CREATEDDATE , "
                        SqlStr += " MH_CODE , "
                        SqlStr += " SRC_RESOURCETYPE,"
                        SqlStr += "  SRN_OPPER,"
                        SqlStr += "  SRN_NETAMOUNT,"
                        SqlStr += "  SRN_COPAYPER,"
                        ' This column list puts SRN_DISPER and SRN_DISCOUNT before SRN_INCENTPER,
                        ' the reverse of the surgeon insert, and the values below follow this
                        ' order; copying a value line between the two statements would shift these
                        ' columns.
                        SqlStr += "  SRN_COPAYAMT,SRN_GROSS,SRN_DISPER,SRN_DISCOUNT,SRN_INCENTPER,SRC_INSURED, "
                        SqlStr += "     SRC_TAXCODE , "
                        SqlStr += "  SRN_TAXPER  ,"
                        SqlStr += "  SRN_TOTTAX  ,"
                        SqlStr += "  SRN_TOTTAXCH  ,"
                        SqlStr += "  SRN_TOTTAXCR   ,   "
                        SqlStr += "  SRN_TAXSPLIT1 , "
                        SqlStr += "  SRN_TAXSPLIT2  ,"
                        SqlStr += "  SRN_TAXSPLIT1CH  ,"
                        SqlStr += "  SRN_TAXSPLIT2CH  ,"
                        SqlStr += "  SRN_TAXSPLIT1CR   ,   "
                        SqlStr += "  SRN_TAXSPLIT2CR , "
                        SqlStr += "  SRN_TAXSPLITPER   )   "
                        SqlStr += " VALUES('" & SurgeryEntryList.SR_SLNO & "' , "
                        SqlStr += " 'AN' , "
                        SqlStr += "  '" & .Docode.Trim & "' , "
                        SqlStr += "    '" & SurgeryEntryList.UserCode & "'  ,  "
                        SqlStr += "  sysdate , "
                        SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "' , "
                        SqlStr += " '" & .AnesthetiologistType.Trim & "' , "
                        SqlStr += "   " & .OperPercent & " , "
                        SqlStr += "  " & .NetAmount & ","
                        SqlStr += " " & .CoPayPercent & ","
                        SqlStr += " " & .CopayAmount & "," & .GrossAmount & "," & .DiscPercent & "," & .DiscAmount & "," & .Insentive & ",'" & .insured & "' , "

                        SqlStr += " '" & .AnesthTaxCode & "' , "
                        SqlStr += "  ' " & .AnesthTaxPer & "' , "
                        SqlStr += "  '" & .AnesthTaxAmount & "',"
                        SqlStr += " '" & .AnesthTotTaxCH & "',"
                        SqlStr += " '" & .AnesthTotTaxCR & "' , "
                        SqlStr += " '" & .AnesthCgst & "' , "
                        SqlStr += "  ' " & .AnesthSgst & "' , "
                        SqlStr += " '" & .AnesthCgstCH & "' , "
                        SqlStr += "  ' " & .AnesthSgstCH & "' , "
                        SqlStr += "  '" & .AnesthCgstCR & "',"
                        SqlStr += " '" & .AnesthSgstCR & "',"
                        SqlStr += " '" & .AnesthSplitPer & "' )"

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End With
                Next

                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSURGERYRESOURCESDETL "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "' and SRC_TYPE='SN' "
                    SqlStr = SqlStr & "and MH_CODE='" & SurgeryEntryList.MultiHospitalCode & "' "
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()
                End If

                ' 'SN' rows from ListScrubNurseDTO, and the 'CN' rows below from ListCircNurseDTO,
                ' store the nurse code in NR_SLNO and no amounts.
                For Each obSS As SurgeryEntryScrubNurseDTO In .ListScrubNurseDTO
                    With obSS
                        SqlStr = "Insert into PATSURGERYRESOURCESDETL(SR_SLNO,"
                        SqlStr += "  SRC_TYPE , "
                        SqlStr += "  NR_SLNO , "
                        SqlStr += "  US_CODE , "
                        SqlStr += " SRD_CREATEDDATE , "
                        SqlStr += " MH_CODE ) "
                        SqlStr += " VALUES('" & SurgeryEntryList.SR_SLNO & "' , "
                        SqlStr += " 'SN' , "
                        SqlStr += "  '" & .NsCode.Trim & "' , "
                        SqlStr += "    '" & SurgeryEntryList.UserCode & "'  ,  "
                        SqlStr += "  sysdate , "
                        SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "'  "
                        SqlStr += ")"

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End With
                Next

                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSURGERYRESOURCESDETL "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "' and SRC_TYPE='CN' "
                    SqlStr = SqlStr & "and MH_CODE='" & SurgeryEntryList.MultiHospitalCode & "' "
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()
                End If

                For Each obSS As SurgeryEntryCirculatoryNurseDTO In .ListCircNurseDTO
                    With obSS
                        SqlStr = "Insert into PATSURGERYRESOURCESDETL(SR_SLNO,"
                        SqlStr += "  SRC_TYPE , "
                        SqlStr += "  NR_SLNO , "
                        SqlStr += "  US_CODE , "
                        SqlStr += " SRD_CREATEDDATE , "
                        SqlStr += " MH_CODE ) "
                        SqlStr += " VALUES('" & SurgeryEntryList.SR_SLNO & "' , "
                        SqlStr += " 'CN' , "
                        SqlStr += "  '" & .NsCode.Trim & "' , "
                        SqlStr += "    '" & SurgeryEntryList.UserCode & "'  ,  "
                        SqlStr += "  sysdate , "
                        SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "'  "
                        SqlStr += ")"

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End With
                Next

                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSURGERYRESOURCESDETL "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "' and SRC_TYPE='OT' "
                    SqlStr = SqlStr & "and MH_CODE='" & SurgeryEntryList.MultiHospitalCode & "' "
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()
                End If

                ' 'OT' rows from ListOtherStaffDTO store the employee code in OT_USCODE.
                For Each obSS As SurgeryEntryOtherStaffDTO In .ListOtherStaffDTO
                    With obSS
                        SqlStr = "Insert into PATSURGERYRESOURCESDETL(SR_SLNO,"
                        SqlStr += "  SRC_TYPE , "
                        SqlStr += "  OT_USCODE , "
                        SqlStr += "  US_CODE , "
                        SqlStr += " SRD_CREATEDDATE , "
                        SqlStr += " MH_CODE ) "
                        SqlStr += " VALUES('" & SurgeryEntryList.SR_SLNO & "' , "
                        SqlStr += " 'OT' , "
                        SqlStr += "  '" & .Empcode.Trim & "' , "
                        SqlStr += "    '" & SurgeryEntryList.UserCode & "'  ,  "
                        SqlStr += "  sysdate , "
                        SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "' "
                        SqlStr += ")"

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End With
                Next

                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSURGERYRESOURCESDETL "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "' and SRC_TYPE='EQ' "
                    SqlStr = SqlStr & "and MH_CODE='" & SurgeryEntryList.MultiHospitalCode & "' "
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()
                End If


                ' 'EQ' rows from ListEquipmentDTO store the equipment code, and EqDur as
                ' SRN_ENGAGEDHOURS.
                For Each obSS As SurgeryEntryEquipmentDTO In .ListEquipmentDTO
                    With obSS
                        SqlStr = "Insert into PATSURGERYRESOURCESDETL(SR_SLNO,"
                        SqlStr += "  SRC_TYPE , "
                        SqlStr += "  EQ_CODE , "
                        SqlStr += "  US_CODE , "
                        SqlStr += " SRD_CREATEDDATE ,SRN_ENGAGEDHOURS ,"
                        SqlStr += " MH_CODE ) "
                        SqlStr += " VALUES('" & SurgeryEntryList.SR_SLNO & "' , "
                        SqlStr += " 'EQ' , "
                        SqlStr += "  '" & .EqCode.Trim & "' , "
                        SqlStr += "    '" & SurgeryEntryList.UserCode & "'  ,  "
                        SqlStr += "  sysdate , '" & .EqDur & "',"
                        SqlStr += " '" & SurgeryEntryList.MultiHospitalCode & "'  "
                        SqlStr += ")"

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End With
                Next

                ' Other procedures are replaced in the same delete-then-insert way, but this
                ' delete matches on SR_SLNO alone, with no hospital or type filter.
                If SurgeryEntryList.SR_SLNO.Trim.Length > 0 Then
                    SqlStr = "DELETE FROM PATSUROTHER "
                    SqlStr = SqlStr & "WHERE SR_SLNO = '" & SurgeryEntryList.SR_SLNO & "'"
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()
                End If

                For Each objOp As SurgeryEntryOtherProcedureDTO In .ListOtherProceudureDTO
                    With objOp

                        ' OpPer ends up in SRN_HOSARATE. It is either a percentage of the entered
                        ' OperationRate, rounded to two places, or a flat amount taken from the
                        ' first positive source in the fallback chain.
                        Dim OpPer As Double = 0

                        If SurgeryEntryList.IPOP = "I" Then
                            Dim SurPer As Double = 0
                            ' Inpatient chain: the ipSURothr percentage for room category,
                            ' surgery, procedure and hospital; else PRDESCDETL's amount for
                            ' procedure and room category; else prodescription's rate; else the
                            ' line's own Rate. For example, OperationRate 8000 with srn_operper
                            ' 12.5 gives 1000. A missing row makes ExecuteScalar return Nothing,
                            ' which becomes 0 and moves on to the next source.
                            SqlStr = "SELECT nvl(srn_operper,0)  FROM ipSURothr 	WHERE   RC_CODE='" & SurgeryEntryList.RoomCatCode & "' and  ipSURothr.SR_CODE = '" & SurgeryEntryList.SurgeryCode.Trim & "' and pd_code = '" & .PdCode.Trim & "' and src_mhcode ='" & SurgeryEntryList.MultiHospitalCode & "'  "
                            cmd.CommandText = SqlStr
                            SurPer = cmd.ExecuteScalar
                            If Val(SurPer) > 0 Then
                                OpPer = Math.Round(((CDec(SurgeryEntryList.OperationRate)) * (CDec(SurPer))) / 100, 2)
                            Else
                                Dim AnSminAmount As Double = 0
                                SqlStr = "select nvl(pdn_amount,0) from PRDESCDETL where pd_Code = '" & .PdCode & "' and RC_CODE='" & SurgeryEntryList.RoomCatCode & "'"
                                cmd.CommandText = SqlStr
                                AnSminAmount = cmd.ExecuteScalar
                                If AnSminAmount > 0 Then
                                    OpPer = AnSminAmount
                                Else

                                    SqlStr = "select nvl(pdn_rate,0)  from prodescription where pd_Code ='" & .PdCode & "'"
                                    cmd.CommandText = SqlStr
                                    AnSminAmount = cmd.ExecuteScalar
                                    If AnSminAmount > 0 Then
                                        OpPer = AnSminAmount
                                    Else
                                        OpPer = .Rate
                                    End If
                                End If

                            End If

                        Else

                            Dim SurPer As Double = 0
                            ' Outpatient chain: the SURothr percentage without room category, then
                            ' OPPRDESCDETL's amount by procedure alone, then prodescription's
                            ' rate, then the line's Rate.
                            SqlStr = "SELECT nvl(srn_operper,0)  FROM SURothr 	WHERE    SURothr.SR_CODE = '" & SurgeryEntryList.SurgeryCode.Trim & "' and pd_code = '" & .PdCode.Trim & "' and src_mhcode ='" & SurgeryEntryList.MultiHospitalCode & "'  "
                            cmd.CommandText = SqlStr
                            SurPer = cmd.ExecuteScalar
                            If Val(SurPer) > 0 Then
                                OpPer = Math.Round(((CDec(SurgeryEntryList.OperationRate)) * (CDec(SurPer))) / 100, 2)
                            Else
                                Dim AnSminAmount As Double = 0
                                SqlStr = "select nvl(pdn_amount,0) from OPPRDESCDETL where pd_Code = '" & .PdCode & "'"
                                cmd.CommandText = SqlStr
                                AnSminAmount = cmd.ExecuteScalar
                                If AnSminAmount > 0 Then
                                    OpPer = AnSminAmount
                                Else

                                    SqlStr = "select nvl(pdn_rate,0)  from prodescription where pd_Code ='" & .PdCode & "'"
                                    cmd.CommandText = SqlStr
                                    AnSminAmount = cmd.ExecuteScalar
                                    If AnSminAmount > 0 Then
                                        OpPer = AnSminAmount
                                    Else
                                        OpPer = .Rate
                                    End If
                                End If

                            End If

                        End If

                        SqlStr = "INSERT INTO ""PATSUROTHER"" (""PD_CODE"", "
                        ' The PD_USED_FROM and PD_USED_TO columns, and their TO_DATE values below,
                        ' are added only when the value differs from Nothing. The same test is
                        ' used in both lists so the column and value counts stay aligned.
                        If .PD_USED_FROM <> Nothing Then
                            SqlStr += "                           ""PD_USED_FROM"", "
                        End If
                        If .PD_USED_TO <> Nothing Then
                            SqlStr += "                           ""PD_USED_TO"", "
                        End If
                        SqlStr += "                           ""SRN_QTY"", "
                        SqlStr += "                           ""SRN_RATE"", "
                        SqlStr += "                           ""PDN_AMOUNT"", "
                        SqlStr += "                           ""SRN_DISCOUNT"", "
                        SqlStr += "                           ""POC_MHCODE"", "
                        SqlStr += "                           ""PDC_HOUR"", "
                        SqlStr += "                           ""PDN_HOURRATE"", "
                        SqlStr += "                           ""SR_SLNO"", "
                        SqlStr += "                           ""SRD_DATE"", "
                        SqlStr += "                           ""SRC_CANCEL"", "
                        SqlStr += "                           ""RPN_COPAYMENTPER"", "
                        SqlStr += "                           ""RPN_COPAYMENT"", "
                        SqlStr += "                           ""RPC_SCHEME"", "
                        SqlStr += "                           ""PTN_OPERPER"", "
                        SqlStr += "                           ""PSC_TAXCODE"", "
                        SqlStr += "                           ""PSN_TAXPER"", "
                        SqlStr += "                           ""PSN_TAXSPLITPER"", "
                        SqlStr += "                           ""PSN_TOTTAX"", "
                        SqlStr += "                           ""PSN_TOTTAXCH"", "
                        SqlStr += "                           ""PSN_TOTTAXCR"", "
                        SqlStr += "                           ""PSN_TAXSPLIT1"", "
                        SqlStr += "                           ""PSN_TAXSPLIT2"", "
                        SqlStr += "                           ""PSN_TAXSPLIT1CH"", "
                        SqlStr += "                           ""PSN_TAXSPLIT2CH"", "
                        SqlStr += "                           ""PSN_TAXSPLIT1CR"", "
                        SqlStr += "                           ""PSN_TAXSPLIT2CR"", "
                        ' The package columns are added under the same header test as their values
                        ' further down, using the entry's PackageBased and PkCode rather than a
                        ' per-line value.
                        If SurgeryEntryList.PackageBased = "Y" Then
                            SqlStr += " SOC_PACKAGE,"
                            SqlStr += " SOC_PKCODE ,"
                        End If
                        SqlStr += "                           ""SRN_HOSARATE"") "
                        SqlStr += "     VALUES ('" & .PdCode & "', "
                        If .PD_USED_FROM <> Nothing Then
                            SqlStr += "             TO_DATE ('" & New ClassDbFunctions().GetDateString(.PD_USED_FROM, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), "
                        End If
                        If .PD_USED_TO <> Nothing Then
                            SqlStr += "             TO_DATE ('" & New ClassDbFunctions().GetDateString(.PD_USED_TO, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), "
                        End If
                        ' SRN_QTY takes Hours for an hourly line and Qty otherwise; the Hourly
                        ' flag itself goes to PDC_HOUR and HourlyRate to PDN_HOURRATE.
                        If .Hourly = "Y" Then
                            SqlStr += "             '" & .Hours & "', "
                        Else
                            SqlStr += "             '" & .Qty & "', "
                        End If
                        SqlStr += "             '" & .Rate & "', "
                        SqlStr += "             '" & .Amount & "', "
                        SqlStr += "             '" & .DiscountAmount & "', "
                        SqlStr += "             '" & SurgeryEntryList.MultiHospitalCode & "', "
                        SqlStr += "             '" & .Hourly & "', "
                        SqlStr += "             '" & .HourlyRate & "', "
                        SqlStr += "             '" & SurgeryEntryList.SR_SLNO.Trim & "', "
                        SqlStr += "            TO_DATE ('" & New ClassDbFunctions().GetDateString(SurgeryEntryList.SurgeryDate, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), "
                        ' SRC_CANCEL is written as 'N' for every inserted procedure.
                        SqlStr += "             'N', "
                        SqlStr += "             '" & .CoPayPercent & "', "
                        SqlStr += "             '" & .CoPayAmount & "', "
                        SqlStr += "             '" & .Scheme & "', "
                        SqlStr += "            ' " & .OperPercent & "', "
                        SqlStr += "            '" & .taxcode & "', "
                        SqlStr += "             '" & .taxper & "', "
                        SqlStr += "             '" & .SplitPer & "', "
                        SqlStr += "            '" & .tottax & "', "
                        SqlStr += "           '" & .tottaxch & "', "
                        SqlStr += "            '" & .tottaxcr & "', "
                        SqlStr += "            '" & .Cgst & "', "
                        SqlStr += "            '" & .Sgst & "', "
                        SqlStr += "            '" & .CgstCH & "', "
                        SqlStr += "            '" & .SgstCH & "', "
                        SqlStr += "            '" & .CgstCR & "', "
                        SqlStr += "            '" & .SgstCR & "', "
                        If SurgeryEntryList.PackageBased = "Y" Then
                            SqlStr += "'" & SurgeryEntryList.PackageBased & "',"
                            SqlStr += "'" & SurgeryEntryList.PkCode & "',"
                        End If
                        SqlStr += "             '" & OpPer & "') "

                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()

                    End With
                Next
                'Surgery Appointment update
                If .TbSlNo.Trim.Length > 0 Then
                    ' When the entry is linked to a theatre booking, the booking gets bk_status
                    ' 'Y' and TBC_STATUS 'SRC' whether or not it is cancelled. The booking's own
                    ' SR_SLNO is then read from non-cancelled bookings only, and when present, the
                    ' PATSURREQMAST row with that serial gets RQ_STATUS 'P'.
                    SqlStr = "update theatbook set bk_status ='Y' , TBC_STATUS='SRC' WHERE TB_SLNO='" & .TbSlNo.Trim & "'"
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()

                    SqlStr = "select SR_SLNO from  theatbook where TB_SLNO='" & .TbSlNo.Trim & "' and nvl(TB_CANCEL,'N')='N'"
                    cmd.CommandText = SqlStr
                    Dim SrnNo As String = ""
                    SrnNo = cmd.ExecuteScalar & ""
                    If SrnNo.Trim.Length > 0 Then
                        SqlStr = "update PATSURREQMAST set RQ_STATUS ='P'  WHERE SR_SLNO='" & SrnNo.Trim & "'"
                        cmd.CommandText = SqlStr
                        cmd.ExecuteNonQuery()
                    End If
                End If

            End With
            ' The commit comes after every write above, so the header, charge, resource, procedure
            ' and booking changes are kept or lost together. The returned DTO carries the
            ' generated SR_SLNO and the computed hospital rates.
            transaction.Commit()
            cn.Close()
            Return SurgeryEntryList
        Catch ex As Exception
            ' Any exception rolls back every statement of this call, logs the message and request
            ' URL through SaveTextToFile, and returns Nothing, so callers must test for Nothing
            ' before using the result. The Finally disposal runs on both paths.
            transaction.Rollback()
            CS.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try


    End Function


End Class
