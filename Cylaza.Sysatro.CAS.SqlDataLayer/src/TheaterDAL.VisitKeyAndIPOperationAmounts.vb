' Data-access methods on the partial TheaterDAL class read and write Oracle tables through OleDb.
' They cover visit keys, theatre bookings, the list of operating-theatre tables, and the operation
' and theatre charge rates used in billing. Each public method opens its own connection from
' AppSettings.GetConnectionString and builds SQL with positional "?" marks, so parameters must be
' added in exactly the order the marks appear in the final text. Each loads or writes rows, then
' closes and disposes in Finally. On any exception the method logs through
' AppSettings.SaveTextToFile, including the current request's RawUrl, and returns Nothing, so
' callers test for Nothing instead of catching. The booking lookup relies on the shared
' AddInListParameters helper, and the charge lookups pick a package, scheme or base-rate table by
' which optional codes are non-empty.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports FentaVo.Sysatro.CAS.Core
Imports System.Web.Mail
Imports System.Security.Cryptography
Partial Public Class TheaterDAL

#Region "Patient and Billing"
    ''' <summary>
    ''' Returns the patient's unbilled visit key for the given day and hospital code, creating one
    ''' when none exists. Vskey starts at "0", but every completed path overwrites it, and an error
    ''' returns Nothing. The count, the counter read and the insert share one transaction that is
    ''' committed only after all succeed, so a failed insert leaves no partial row.
    ''' </summary>
    Public Function VisitKey_UPD(ByVal v_date As DateTime, Optional ByVal v_ptno As String = "", Optional ByVal v_mhcode As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDbCommand, dt As DataTable, str As String
        Dim Con As OleDbConnection, Dr As OleDbDataReader, Trans As OleDbTransaction, Value As Integer
        Dim Vskey As String = "0"
        dt = New DataTable
        Con = New OleDbConnection
        str = ""

        Con.ConnectionString = objAppSettings.GetConnectionString()
        Con.Open()
        Cmd.Connection = Con
        ' The transaction must be begun before any command runs, because OleDb rejects a command
        ' on a connection with a pending transaction unless Cmd.Transaction is set.
        Trans = Con.BeginTransaction
        Cmd.Transaction = Trans
        Dim yr As String
        Try

            ' The day window runs from 00:00:00 to 23:59:59 of v_date, so stored visit times
            ' anywhere in that day match. The date is formatted with the invariant culture so its
            ' day/month order always matches the 'dd/MM/yyyy' mask given to to_date.
            str = "select count(VISITKEY.VSC_SLNO) from VISITKEY "
            str += "where (VISITKEY.VSD_DATE) between to_date('" & v_date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss') "
            str += " and to_date('" & v_date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            str += " and VISITKEY.pt_no=? and VISITKEY.VSD_BILLGENERATED='N'"
            str += "and VSC_MHCODE = ? "
            Cmd.CommandText = str
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("?", v_ptno)
            Cmd.Parameters.AddWithValue("?", v_mhcode)
            Value = Cmd.ExecuteScalar()

            ' With no unbilled visit that day, a new key is built as hospital code + last two
            ' digits of the year + the yearly counter plus one, padded to six digits. For example,
            ' code "AB", a year ending in 25 and a stored counter of 41 give "AB25000042". If no
            ' counter row exists, ExecuteScalar returns Nothing, which converts to 0 here, so the
            ' serial becomes 000001.
            If Value = 0 Then
                yr = Year(v_date)
                str = " select nvl(LAN_LASTSLNO,0) from LASTSLNOOPYEARLY where LNC_MODULE = 'OPB' and LNC_TRANS = 'VIK'  "
                str += "and la_year = ? and mh_code = ? "
                Cmd.CommandText = str
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("?", yr)
                Cmd.Parameters.AddWithValue("?", v_mhcode)
                Value = Cmd.ExecuteScalar()
                ' yr holds the four-digit year as a string, so Substring(2, 2) takes its third and
                ' fourth characters.
                Vskey = v_mhcode + yr.Substring(2, 2) & Format(Value + 1, "000000")
                str = " insert into VISITKEY (VISITKEY.VSC_SLNO,VISITKEY.VSD_DATE,VISITKEY.PT_NO,VSC_MHCODE) "
                ' Only the date part is inserted, so the new row's VSD_DATE is midnight of v_date
                ' and still falls inside the day window used by the lookups above.
                str += " values(?,to_date('" & v_date.ToString("dd/MM/yyyy", Globalization.DateTimeFormatInfo.InvariantInfo) & "','dd/MM/yyyy'),?,?) "
                Cmd.CommandText = str
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("?", Vskey)
                Cmd.Parameters.AddWithValue("?", v_ptno)
                Cmd.Parameters.AddWithValue("?", v_mhcode)
                Cmd.ExecuteNonQuery()
            Else
                ' Rows are sorted by VSC_SLNO descending, so row 0 is the highest key for that
                ' patient, day and hospital. The count above was non-zero, so at least one row is
                ' expected here.
                str = "   select VISITKEY.VSC_SLNO,VSD_BILLGENERATED "
                str += "        from VISITKEY where VISITKEY.VSD_BILLGENERATED='N' "
                str += " and VISITKEY.VSD_DATE between to_date('" & v_date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss') "
                str += " and to_date('" & v_date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                str += "        and VISITKEY.pt_no=? and VSC_MHCODE = ? order by VSC_SLNO desc "
                Cmd.CommandText = str
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("?", v_ptno)
                Cmd.Parameters.AddWithValue("?", v_mhcode)
                Dr = Cmd.ExecuteReader()
                Using Dr
                    dt.Load(Dr)
                End Using

                ' A "Y" flag on the newest row yields the marker "-1" instead of a key. Otherwise
                ' that row's VSC_SLNO is returned.
                If dt.Rows(0)("VSD_BILLGENERATED") = "Y" Then
                    Vskey = "-1"
                Else
                    Vskey = dt.Rows(0)("VSC_SLNO")
                End If
            End If

            Trans.Commit()
            Con.Close()
            Return Vskey
        Catch ex As Exception
            Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads theatre bookings with their surgery, theatre, diagnosis, table, anaesthesia and doctor
    ''' descriptions for one hospital code, leaving out cancelled bookings. Filters are appended
    ''' only for the non-empty arguments, and parameters are added in the same sequence as their
    ''' marks: booking numbers, then patient, then doctor, then hospital.
    ''' </summary>
    Public Function GetBookingDetailsWithTbslno(ByVal tbslno As String, ByVal Mh_Code As String, Optional ByVal ptno As String = "", Optional ByVal DoCode As String = "", Optional ByVal sSurgeryEntry As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim Con As New OleDbConnection, Cmd As New OleDbCommand, Str As String = "", Dt As New DataTable

        Try


            Con.ConnectionString = objAppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Str = "          SELECT THEATBOOK.SR_CODE SurgCode, THEATBOOK.PAT_TYPE,THEATBOOK.IP_NO, "
            Str += "       SRC_DESC SugeryName,"
            Str += "       SLNO Priority,"
            Str += "       THN_HOURS Duration,"
            Str += "       TB_SLNO,"
            Str += "       THEATBOOK.IC_CODE ICDCode,"
            Str += "       ICDSCODES.ICC_DESC Diagnosis ,"
            Str += "       ICDSCODES.IC_CODE DiagCode,"
            ' When PAT_TYPE is null it is treated as 'O', so this IP_NO column shows the inpatient
            ' number only for type 'I' and shows VSC_SLNOUNIQ in every other case.
            Str += "         decode(nvl(THEATBOOK.PAT_TYPE,'O'),'I',IP_NO,VSC_SLNOUNIQ ) IP_NO,VSC_SLNOUNIQ,"
            Str += "       SR_SLNO,"
            Str += "       PT_NO,"
            Str += "       BKD_DATE,"
            Str += "       theatbook.TH_CODE,"
            Str += "       THEATRE.THC_DESC,theatbook.TH_CODE thcode, THEATRE.THC_DESC TheatreName,TBC_MHCODE,"
            Str += "       TO_CHAR(TBD_DATE,'dd/MM/yyyy HH12:MI AM') ScheStrTime,TBD_DATE,"
            Str += "       TO_CHAR(TBD_ENDDATE,'dd/MM/yyyy HH12:MI AM') ScheEndTime,TBD_ENDDATE,"
            Str += "       theatbook.OT_CODE,"
            Str += "       OTTABLES.OTC_DESC,theatbook.OT_CODE tbcode,OTTABLES.OTC_DESC TableName,theatbook.VSC_SLNOUNIQ,"
            Str += "       DO_CODE,"
            ' Saved and Removed are constant 1 and 0 columns, and SurgeryFreeText is a constant
            ' empty column. They are returned with the data rather than read from any table.
            Str += "            1 Saved,"
            Str += "       0 Removed,TH_REMARK Remarks,NVL(TBC_STATUS,'BKD') TBC_STATUS,NVL(TBC_EMERGENCY,'N') Emergency,(select initcap(DOCTOR.DOC_NAME ) DOC_NAME from doctor where DOCTOR.DO_CODE=THEATBOOK.DO_CODE) DOC_NAME, "
            Str += " THEATBOOK.TBC_RESCHEDULE ,NVL(TBC_PACDONE,'N') PacDone,Theatbook.An_Code,Anc_Desc,EQUIPMENT, MAJOR_COMPLICTN ,DIAGNOSIS OtherDiagnosis,'' SurgeryFreeText,theatbook.TB_SLNOUQ tbSlnoUniq,nvl(theatbook.tbc_primary,'Y') PrimarySurgery "
            Str += "  FROM theatbook,"
            Str += "       surmast,"
            Str += "       THEATRE,"
            Str += "       ICDSCODES,"
            Str += "       ottables,"
            Str += "       Anestype "
            Str += " WHERE     THEATBOOK.SR_CODE = surmast.sr_code"
            ' ICDSCODES and OTTABLES are outer joined with (+), so bookings without a diagnosis or
            ' table still appear. SURMAST, THEATRE and ANESTYPE are inner joins, so a booking with
            ' no matching row in any of those three is dropped.
            Str += "       AND THEATBOOK.IC_CODE = ICDSCODES.IC_CODE(+)"
            Str += "       AND THEATBOOK.TH_CODE = THEATRE.TH_CODE"
            Str += "       AND THEATBOOK.OT_CODE = OTTABLES.OT_CODE(+)"
            Str += "       AND THEATBOOK.AN_CODE = Anestype.AN_CODE"

            ' tbslno is a comma-separated list of booking numbers. With sSurgeryEntry "Y" it
            ' matches the raw TB_SLNO. Otherwise it matches TB_SLNOUQ, falling back to TB_SLNO
            ' when TB_SLNOUQ is null.
            If tbslno.Trim <> "" Then
                If sSurgeryEntry = "Y" Then
                    Str += " and THEATBOOK.TB_SLNO in (" & AddInListParameters(Cmd, tbslno.Trim) & ") "
                Else
                    Str += " and NVL(THEATBOOK.TB_SLNOUQ ,THEATBOOK.TB_SLNO) in (" & AddInListParameters(Cmd, tbslno.Trim) & ") "
                End If
            End If
            ' A patient filter also limits results to bookings whose end time is no earlier than
            ' one day before the database's current time.
            If ptno <> "" Then
                Str += " and THEATBOOK.PT_NO =?"
                Cmd.Parameters.AddWithValue("?", ptno)
                Str += " AND TBD_ENDDATE>=sysdate-1 "
            End If
            If DoCode <> "" Then
                Str += " and THEATBOOK.DO_CODE =?"
                Cmd.Parameters.AddWithValue("?", DoCode)
            End If

            Str += " and NVL(TB_CANCEL,'N')<>'Y' "
            ' The hospital-code mark is always last in the text, so its parameter must be added
            ' after every optional filter's parameter.
            Str += "  and theatbook.TBC_MHCODE=?"
            Cmd.Parameters.AddWithValue("?", Mh_Code.Trim())

            Cmd.CommandText = Str
            Using Dr As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(Dr)
            End Using
            Con.Close()
            GetBookingDetailsWithTbslno = Dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into one "?" mark per item, adding each item to cmd as a
    ''' parameter, and returns the marks joined by commas. Items are trimmed, and one pair of
    ''' surrounding single quotes is removed. For example, "'A1', B2" adds A1 and B2 and returns
    ''' "?,?". An empty item between two commas is added as an empty-string value.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal list As String) As String
        Dim marks As New System.Collections.Generic.List(Of String)
        For Each item As String In list.Split(","c)
            Dim v As String = item.Trim()
            ' The length check keeps a lone quote character from being stripped to a
            ' negative-length substring.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2)
            End If
            cmd.Parameters.AddWithValue("?", v)
            marks.Add("?")
        Next
        Return String.Join(",", marks.ToArray())
    End Function
#End Region


#Region "Theatre Side"
    ''' <summary>
    ''' Lists active operating tables with their theatres, optionally narrowed to one theatre code
    ''' and a case-insensitive name fragment. Results are sorted by theatre then table description.
    ''' </summary>
    Public Function GetTheatreTableDetails(Optional ByVal _filter As String = "", Optional ByVal thCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim Con As New OleDbConnection, Cmd As New OleDbCommand, Str As String = "", Dt As New DataTable

        Try


            Con.ConnectionString = objAppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            Dim sHo As Object
            ' ExecuteScalar reads the first row's HOC_CENTRALHOSPITAL. Convert.ToString turns a
            ' missing or null value into "", which leaves the hospital filter off.
            Dim sSql As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            Cmd.CommandText = sSql
            sHo = Convert.ToString(Cmd.ExecuteScalar)
            Str += "               SELECT OTTABLES.OTC_DESC,"
            Str += "         OTTABLES.OT_CODE,"
            Str += "         THEATRE.THC_DESC,"
            Str += "         THEATRE.TH_CODE"
            Str += "    FROM OTTABLES, THEATRE"
            Str += "   WHERE OTTABLES.TH_CODE = THEATRE.TH_CODE and OTTABLES.OTC_STATUS='Y'"

            If thCode.Trim.Length > 0 Then
                Str += " and OTTABLES.TH_CODE=?"
                Cmd.Parameters.AddWithValue("?", thCode.Trim)
            End If
            If _filter.Trim.Length > 0 Then
                ' The filter is upper-cased in code and compared with UPPER(OTC_DESC), so matching
                ' ignores case. It is a substring match because the value is wrapped in '%' by
                ' Oracle concatenation.
                Str += "         AND UPPER (OTTABLES.OTC_DESC) LIKE '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", _filter.Trim.ToUpper)
            End If
            ' When the central-hospital flag is "Y", theatres are restricted to the hospital code
            ' held in the session's "HOCODE" entry. This mark comes last, after the theatre and
            ' name filters.
            If sHo = "Y" Then
                Str += " AND THEATRE.mh_code=? "
                Cmd.Parameters.AddWithValue("?", Current.Session("HOCODE").ToString.Trim)
            End If
            Str += " order by thc_desc,otc_desc "
            Cmd.CommandText = Str
            Using Dr As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(Dr)
            End Using
            Con.Close()
            GetTheatreTableDetails = Dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the base operation amount and minimum rate for one room category, surgery code and
    ''' hospital code. Unlike the base branch of GetIPBasedoperationAmountDetails, it applies no
    ''' NVL, so null rates come back as DBNull.
    ''' </summary>
    Public Function GetIPBasedoperationAmountDetailsWithOutScheme(ByVal _SurgCode As String, ByVal IpNo As String, ByVal Mh_code As Object, ByVal RoomCat As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim Con As New OleDbConnection, Cmd As New OleDbCommand, Dr As OleDbDataReader, Str As String = "", Dt As New DataTable

        Try
            Con.ConnectionString = objAppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Str = "             SELECT SRN_AMOUNT, SRN_MINIMUMRATE"
            Str += "   FROM suroperation"
            Str += "  WHERE rc_code = ? AND sr_code = ? AND SRC_MHCODE = ?"
            Cmd.Parameters.AddWithValue("?", RoomCat.ToString.Trim)
            Cmd.Parameters.AddWithValue("?", _SurgCode.Trim)
            Cmd.Parameters.AddWithValue("?", Mh_code.ToString.Trim)

            Cmd.CommandText = Str
            Dr = Cmd.ExecuteReader
            Using Dr
                Dt.Load(Dr)
            End Using
            Con.Close()
            GetIPBasedoperationAmountDetailsWithOutScheme = Dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns operation rates using the first rule that applies: a package code reads the
    ''' inpatient package surcharge, a scheme code reads scheme rates, and otherwise base rates are
    ''' read. In every branch the minimum rate comes from SUROPERATION and defaults to 0.
    ''' </summary>
    Public Function GetIPBasedoperationAmountDetails(ByVal _SurgCode As String, ByVal IpNo As String, ByVal Mh_code As Object, ByVal RoomCat As String, ByVal Sc_Code As String, Optional ByVal PkCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim Con As New OleDbConnection, Cmd As New OleDbCommand, Dr As OleDbDataReader, Str As String = "", Dt As New DataTable

        Try
            Con.ConnectionString = objAppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' In the package branch the subquery's three marks come before the outer WHERE marks
            ' in the text. Parameters are therefore added in that order: room category, surgery
            ' and hospital first, then IP number, package and surgery.
            If PkCode.Trim.Length > 0 Then
                Str = "select nvl(PK_OPERATIONAMT,0) SRN_AMOUNT,"
                Str += "       nvl( (SELECT  SRN_MINIMUMRATE"
                Str += "   FROM suroperation"
                Str += "  WHERE suroperation.rc_code = ? AND suroperation.sr_code  = ? AND suroperation.SRC_MHCODE = ?),0) SRN_MINIMUMRATE"
                Str += " from TRNS_PKSURCHARGE where PKC_IPOP='I' and PK_OPUKSLNOORIPNO=? and PK_CODE=? and SR_CODE= ?"
                Cmd.Parameters.AddWithValue("?", RoomCat)
                Cmd.Parameters.AddWithValue("?", _SurgCode.Trim)
                Cmd.Parameters.AddWithValue("?", Mh_code.ToString.Trim)
                Cmd.Parameters.AddWithValue("?", IpNo.Trim)
                Cmd.Parameters.AddWithValue("?", PkCode.Trim)
                Cmd.Parameters.AddWithValue("?", _SurgCode.Trim)
            ElseIf Sc_Code.Trim.Length > 0 Then
                ' discAmount is the scheme amount times the discount percent over 100, with nulls
                ' treated as 0. For example, an amount of 5000 with 10 percent gives 500.
                Str = "             SELECT nvl(SRN_AMOUNT,0) SRN_AMOUNT, nvl(SRN_DISCOUNTPER,0) SRN_DISCOUNTPER,( NVL (SRN_AMOUNT, 0)*NVL (SRN_DISCOUNTPER, 0))/100 as discAmount,nvl(SRN_COPAYPER,0) SRN_COPAYPER,"
                Str += "       nvl( (SELECT  SRN_MINIMUMRATE"
                Str += "   FROM suroperation"
                ' The minimum-rate subquery takes its room category from the scheme row itself, so
                ' only its surgery and hospital marks are bound here. Those two come first,
                ' followed by the four outer WHERE values.
                Str += "  WHERE suroperation.rc_code = suroperationscheme.rc_code AND suroperation.sr_code  = ? AND suroperation.SRC_MHCODE = ?),0) SRN_MINIMUMRATE"
                Str += "   FROM suroperationscheme "
                Str += "  WHERE rc_code = ? AND sr_code = ? AND SRC_MHCODE = ? and SC_CODE=?"
                Cmd.Parameters.AddWithValue("?", _SurgCode.Trim)
                Cmd.Parameters.AddWithValue("?", Mh_code.ToString.Trim)
                Cmd.Parameters.AddWithValue("?", RoomCat.ToString.Trim)
                Cmd.Parameters.AddWithValue("?", _SurgCode.Trim)
                Cmd.Parameters.AddWithValue("?", Mh_code.ToString.Trim)
                Cmd.Parameters.AddWithValue("?", Sc_Code.Trim)
            Else
                Str = "             SELECT nvl(SRN_AMOUNT,0) SRN_AMOUNT, nvl(SRN_MINIMUMRATE,0) SRN_MINIMUMRATE"
                Str += "   FROM suroperation"
                Str += "  WHERE rc_code = ? AND sr_code = ? AND SRC_MHCODE = ?"
                Cmd.Parameters.AddWithValue("?", RoomCat.ToString.Trim)
                Cmd.Parameters.AddWithValue("?", _SurgCode.Trim)
                Cmd.Parameters.AddWithValue("?", Mh_code.ToString.Trim)
            End If
            Cmd.CommandText = Str
            Dr = Cmd.ExecuteReader
            Using Dr
                Dt.Load(Dr)
            End Using
            Con.Close()
            GetIPBasedoperationAmountDetails = Dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns theatre charges for a surgery, using the same order of rules as
    ''' GetIPBasedoperationAmountDetails: package surcharge first, then base SURTHEATER rates when
    ''' no scheme code is given, and scheme rates otherwise. Each branch returns SRN_PER and
    ''' SRN_AMOUNT.
    ''' </summary>
    Public Function GetIPBasedThaterAmountDetails(ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal RoomCat As String, Optional ByVal ScCode As String = "", Optional ByVal PkCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim Con As New OleDbConnection, Cmd As New OleDbCommand, Dr As OleDbDataReader, Str As String = "", Dt As New DataTable

        Try

            Con.ConnectionString = objAppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            If PkCode.Trim.Length > 0 Then
                ' Package rows are looked up by inpatient IP number, package code and surgery
                ' code, with the theatre percent and amount renamed to SRN_PER and SRN_AMOUNT.
                Str = "select nvl(PK_THEATERPER,0) SRN_PER, nvl(PK_THEATERANT,0) SRN_AMOUNT from TRNS_PKSURCHARGE where PKC_IPOP='I' and PK_OPUKSLNOORIPNO=? and PK_CODE=? and SR_CODE= ?"
                Cmd.Parameters.AddWithValue("?", IpNo.Trim)
                Cmd.Parameters.AddWithValue("?", PkCode.Trim)
                Cmd.Parameters.AddWithValue("?", SurgCode.Trim)
            ElseIf ScCode.Trim.Length <= 0 Then
                Str += "         SELECT nvl(SRN_PER,0) SRN_PER,nvl(SRN_AMOUNT,0) SRN_AMOUNT"
                Str += "    FROM surtheater"
                Str += "   WHERE rc_code = ? AND sr_code = ? AND SRC_MHCODE = ?"
                Cmd.Parameters.AddWithValue("?", RoomCat.ToString.Trim)
                Cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                Cmd.Parameters.AddWithValue("?", Mh_code.Trim)
            Else
                ' amountPercent is the scheme's fixed SRN_AMOUNT when SRN_PER is 0. Otherwise it
                ' is SRN_PER percent of the matching SUROPERATIONSCHEME amount. For example, 20
                ' percent of an operation amount of 10000 gives 2000, while a percent of 0 with an
                ' amount of 1500 gives 1500. If no matching operation scheme row exists, the
                ' subquery yields null and amountPercent is null.
                Str = "                SELECT NVL (SRN_AMOUNT, 0) SRN_AMOUNT,"
                Str += "        NVL (SRN_DISCOUNTPER, 0) SRN_DISCOUNTPER,"
                Str += "        NVL (SRN_COPAYPER, 0) SRN_COPAYPER,"
                Str += "        NVL (SRN_PER, 0) SRN_PER,"
                Str += "        DECODE ("
                Str += "           NVL (SRN_PER, 0),"
                Str += "           0, NVL (SRN_AMOUNT, 0),"
                Str += "           ( ( (SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                Str += "                  FROM SUROPERATIONSCHEME"
                Str += "                 WHERE SUROPERATIONSCHEME.RC_CODE = SURTHEATERSCHEME.RC_CODE"
                Str += "                       AND SUROPERATIONSCHEME.SC_CODE ="
                Str += "                              SURTHEATERSCHEME.SC_CODE"
                Str += "                       AND SUROPERATIONSCHEME.SR_CODE ="
                Str += "                              SURTHEATERSCHEME.SR_CODE"
                Str += "                       AND SUROPERATIONSCHEME.SRC_MHCODE ="
                Str += "                              SURTHEATERSCHEME.SRC_MHCODE)"
                Str += "              * NVL (SRN_PER, 0))"
                Str += "            / 100))"
                Str += "           AS amountPercent"
                Str += "   FROM surtheaterscheme"
                Str += "  WHERE SC_CODE = ? AND rc_code = ? AND SR_CODE = ? AND SRC_MHCODE = ?"
                ' The outer WHERE lists SC_CODE first, so the scheme code is bound before the room
                ' category, surgery and hospital.
                Cmd.Parameters.AddWithValue("?", ScCode.Trim)
                Cmd.Parameters.AddWithValue("?", RoomCat.Trim)
                Cmd.Parameters.AddWithValue("?", SurgCode.Trim)
                Cmd.Parameters.AddWithValue("?", Mh_code.Trim)

            End If
            Cmd.CommandText = Str
            Dr = Cmd.ExecuteReader
            Using Dr
                Dt.Load(Dr)
            End Using
            Con.Close()
            GetIPBasedThaterAmountDetails = Dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
#End Region


End Class
