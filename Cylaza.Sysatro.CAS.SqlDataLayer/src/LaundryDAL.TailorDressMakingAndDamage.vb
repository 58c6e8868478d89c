' Reads and writes tailor, tailoring-rate, damage-entry and dress-making request data over OLE DB
' for the laundry data layer. Each method builds its own connection from
' AppSettings.GetConnectionString, runs its commands, and disposes the command and connection in
' Finally. Errors inside the Try are logged through SaveTextToFile with the method name and
' request URL, and the method returns Nothing, 0.0 or False instead of throwing. Several queries
' scope rows to the HoCode session value, and the error logging reads the current request, so
' callers need a live HttpContext. The two damage methods run their statements in one transaction
' that is committed only after every statement has run.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LaundryDAL

    ''' <summary>
    ''' Returns active tailors (Status 'Y') of the session's HoCode, ordered by name. RPAD fits each
    ''' code to exactly four characters, padding on the right with '0' or cutting longer codes, so
    ''' 'AB' becomes 'AB00' and 'ABCDE' becomes 'ABCD'.
    ''' </summary>
    Public Function GetTailors(Optional ByVal sfilter As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim datatbl As New DataTable
        Dim cmd2 As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""
        Try
            conn.ConnectionString = _appSettings.GetConnectionString()
            conn.Open()
            cmd2.Connection = conn
            strSQL = "Select RPAD(TM.TAILORCODE,4, '0') TAILORCODE, TM.TAILORNAME TAILORNAME from LL_TAILORMASTER TM "
            strSQL = strSQL + "  where TM.Status='Y' and TM.MH_CODE=?"
            ' OLE DB binds '?' markers by position, so HoCode must be added before the optional
            ' name filter, matching their order in the SQL. Appending "" turns a missing session
            ' value into an empty string.
            cmd2.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            If sfilter.Length > 0 Then
                strSQL += "  and    upper(TM.TAILORNAME) like ? order by TM.TAILORNAME"
                ' This is a case-insensitive prefix match: a filter of "ab" binds "AB%", matching
                ' names that start with AB, not names that merely contain it.
                cmd2.Parameters.AddWithValue("?", sfilter.ToUpper & "%")
            Else
                strSQL += " order by TM.TAILORNAME "
            End If
            cmd2.CommandText = strSQL
            Using reader As OleDbDataReader = cmd2.ExecuteReader
                datatbl.Load(reader)
            End Using
            Return datatbl
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Callers get Nothing, not an empty table, on failure and must check for it.
            Return Nothing
        Finally
            cmd2.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up one tailoring rate. The "where 1=1" base lets each optional filter be appended with
    ''' AND whether or not the other one is present. If both arguments are empty, no filter is
    ''' applied and the first row of the whole rate table is used.
    ''' </summary>
    Public Function TailoringRateOFtailor(Optional ByVal TailorCode As String = "", Optional ByVal ItemCode As String = "") As Double
        Dim _appSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd2 As New OleDbCommand
        Dim strSQL As String = ""
        Dim nRate As Double = 0
        Try
            conn.ConnectionString = _appSettings.GetConnectionString()
            conn.Open()
            cmd2.Connection = conn
            strSQL = "select NVL(NRATE,0) TailoringRate from LL_TAILORRATES where 1=1"
            If TailorCode.Length > 0 Then
                ' The argument is trimmed and uppercased and the column is uppercased, so matching
                ' ignores case; the column side is not trimmed.
                strSQL = strSQL & " AND upper(TAILORCODE)=?"
                cmd2.Parameters.AddWithValue("?", TailorCode.Trim.ToUpper)
            End If
            If ItemCode.Length > 0 Then
                strSQL = strSQL & " AND upper(ITEMCODE)=?"
                cmd2.Parameters.AddWithValue("?", ItemCode.Trim.ToUpper)
            End If
            cmd2.CommandText = strSQL
            ' ExecuteScalar gives the first column of the first row; with no matching row it
            ' returns Nothing, which CDbl turns into 0, and NVL already maps a null rate to 0. A
            ' missing rate, a zero rate and a failure (the Catch returns 0.0) therefore all reach
            ' the caller as 0.
            nRate = CDbl(cmd2.ExecuteScalar())
            Return nRate
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return 0.0
        Finally
            cmd2.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves each entry of ItemList into LL_DAMAGE: entries with oldslno above 0 update that
    ''' existing row, entries with oldslno 0 are inserted under a new serial, and entries of Type
    ''' "D" also flag their source issue/receipt line. All statements share one transaction.
    ''' </summary>
    Public Function InsertDamageItmes(ByVal _laundrydto As LLDamageEntryDto, Optional ByVal ldn_slno As Int32 = 0) As Boolean
        Dim _appSettings As New AppSettings
        Dim strSQL As String = ""
        Dim conn As New OleDbConnection
        Dim cmd2 As New OleDbCommand
        Dim tran As OleDbTransaction
        Dim nSlno As Integer = 0

        ' The connection is opened and the transaction begun before the Try, so failures at this
        ' stage reach the caller as exceptions rather than a False result.
        conn.ConnectionString = _appSettings.GetConnectionString()
        conn.Open()
        cmd2.Connection = conn
        tran = conn.BeginTransaction()
        cmd2.Transaction = tran
        Try
            ' The exclusive lock is held until the transaction ends, so no other session can write
            ' LL_DAMAGE between reading the current maximum serial and inserting the rows numbered
            ' from it.
            cmd2.CommandText = "LOCK TABLE LL_DAMAGE IN EXCLUSIVE MODE"
            cmd2.ExecuteNonQuery()
            ' NVL makes an empty table yield 1, so the first row ever inserted gets serial 2; with
            ' a current maximum of 40 the next insert gets 41.
            strSQL = "select nvl(max(LDN_SLNO),1) from ll_damage "
            cmd2.CommandText = strSQL
            nSlno = cmd2.ExecuteScalar
            strSQL = ""
            With _laundrydto
                For Each c As LLDamageEntrylist In _laundrydto.ItemList
                    With c
                        ' An update leaves LDD_DDATE, MH_CODE and US_CODE unchanged and rewrites
                        ' only the item, quantity, remark and cancel flag.
                        If .oldslno > 0 Then
                            strSQL = "UPDATE LL_DAMAGE SET ITEMCODE=?,LDN_DQTY=?,LDC_REMARK=?,LDC_CANCEL=? WHERE LDN_SLNO=" & .oldslno & ""
                            cmd2.Parameters.Clear()
                            cmd2.Parameters.AddWithValue("?", .Itemcode & "")
                            cmd2.Parameters.AddWithValue("?", .Qty & "")
                            cmd2.Parameters.AddWithValue("?", .Remark & "")
                            cmd2.Parameters.AddWithValue("?", .LDCCancel & "")
                        ElseIf .oldslno = 0 Then
                            ' The serial advances only for inserted entries, so two new entries
                            ' after a maximum of 40 receive 41 and 42 while updated entries
                            ' consume none.
                            nSlno = nSlno + 1
                            strSQL = "insert into  LL_DAMAGE(LDD_DDATE,ITEMCODE,LDN_DQTY,LDC_REMARK,MH_CODE,US_CODE,LDC_CANCEL,LDN_SLNO) values("
                            ' The damage date is taken from the database clock, not from the DTO.
                            strSQL += "sysdate, "
                            strSQL = strSQL & "?, "
                            strSQL = strSQL & "?, "
                            strSQL = strSQL & "?, "
                            strSQL = strSQL & "?, "
                            strSQL = strSQL & "?, "
                            strSQL = strSQL & "?,"
                            strSQL = strSQL & "'" & nSlno & "')"
                            ' The same command object is reused for every statement, so parameters
                            ' are cleared first; otherwise earlier values would bind to this
                            ' statement's markers.
                            cmd2.Parameters.Clear()
                            cmd2.Parameters.AddWithValue("?", .Itemcode & "")
                            cmd2.Parameters.AddWithValue("?", .Qty)
                            cmd2.Parameters.AddWithValue("?", .Remark & "")
                            cmd2.Parameters.AddWithValue("?", .MHCode & "")
                            cmd2.Parameters.AddWithValue("?", .UserCode & "")
                            cmd2.Parameters.AddWithValue("?", .LDCCancel & "")
                        End If
                        cmd2.CommandText = strSQL
                        cmd2.ExecuteNonQuery()
                        ' Runs for both inserted and updated entries of Type "D", marking the
                        ' matching LL_ISSUERECEIPTDTL line (document serial, list serial and item
                        ' code) as having a damage entry, inside the same transaction.
                        If .Type = "D" Then
                            strSQL = " UPDATE LL_ISSUERECEIPTDTL   SET LL_ISSUERECEIPTDTL.IRC_DMENTERED = 'Y' "
                            strSQL = strSQL & " WHERE IRN_SERIAL = ?  AND IRN_LIST_SERIAL = ?  AND LL_ISSUERECEIPTDTL.IRC_ITEMCODE = ? "
                            cmd2.Parameters.Clear()
                            cmd2.Parameters.AddWithValue("?", .SlNo & "")
                            cmd2.Parameters.AddWithValue("?", .ItemSlNo & "")
                            cmd2.Parameters.AddWithValue("?", .Itemcode & "")
                            cmd2.CommandText = strSQL
                            cmd2.ExecuteNonQuery()
                        End If
                    End With
                Next
            End With
            ' Reached only after every entry has been written; any exception skips the commit and
            ' the method returns False.
            tran.Commit()
            conn.Close()
            Return True
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            cmd2.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels a damage row by setting LDC_CANCEL to 'Y'; the row itself stays in LL_DAMAGE.
    ''' </summary>
    Public Function CancelDamageItmes(Optional ByVal ldn_slno As Int32 = 0) As Boolean
        Dim _appSettings As New AppSettings
        Dim strSQL As String = ""
        Dim conn As New OleDbConnection
        Dim cmd2 As New OleDbCommand
        Dim tran As OleDbTransaction
        Dim nSlno As Integer = 0

        conn.ConnectionString = _appSettings.GetConnectionString()
        conn.Open()
        cmd2.Connection = conn
        tran = conn.BeginTransaction()
        cmd2.Transaction = tran
        Try

            ' With a serial of 0 or below no statement runs, yet the empty transaction is still
            ' committed and the method returns True.
            If ldn_slno > 0 Then
                strSQL = "UPDATE LL_DAMAGE SET LDC_CANCEL='Y' WHERE LDN_SLNO=" & ldn_slno & ""
                cmd2.CommandText = strSQL
                cmd2.ExecuteNonQuery()
            End If

            tran.Commit()
            conn.Close()
            Return True
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            cmd2.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Proposes the next dress-making request number as one above the highest DMRN_SERIAL. If the
    ''' table is empty, Max is null, null+1 stays null, and NVL yields 1. The query only reads;
    ''' nothing is inserted.
    ''' </summary>
    Public Function NextDocNoDressMakingRequestTailor(Optional ByVal numLength As Integer = 4) As String
        Dim _appSettings As New AppSettings
        Dim datatbl As New DataTable
        Dim cmd2 As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""
        Dim str As String
        str = ""
        Try
            conn.ConnectionString = _appSettings.GetConnectionString()
            conn.Open()
            cmd2.Connection = conn

            strSQL = "Select (NVL(Max(DMRN_SERIAL)+1,1)) NextDocNo from LL_DressMakingRequestHDR"
            cmd2.CommandText = strSQL
            ' The numeric scalar is converted implicitly to String, so a current maximum of 57
            ' returns "58".
            str = cmd2.ExecuteScalar()
            Return str
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd2.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one summary row per dress-making request of the session's HoCode. NoOFitems counts
    ''' distinct item codes, RequestedQty sums quantities, and Rate sums rate times quantity with a
    ''' missing rate counted as 0: items with quantity 3 at rate 10 and quantity 2 with no rate give
    ''' Rate 30, RequestedQty 5, NoOFitems 2. The (+) outer joins keep detail lines lacking an
    ''' item-master or rate row, while the tailor join is inner.
    ''' </summary>
    Public Function SearchGridDressMakingRequestTailor(ByVal Tailor As String, ByVal docno As Int32, Optional ByVal RefDate As Date = Nothing, Optional EntryDate As Date = Nothing) As DataTable
        Dim _appSettings As New AppSettings
        Dim datatbl As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""
        Try
            conn.ConnectionString = _appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSQL = "select  DTL.DMRN_SERIAL DocNo, TAILOR.TAILORNAME ,HDR.DMRN_CANCEL Cancel, count( distinct DTL.DMRC_ITEM_CODE) NoOFitems,sum(DTL.DMRN_ITEM_RQSTD_QTY) RequestedQty, sum(nvl(TailorRate.NRATE,0)*DTL.DMRN_ITEM_RQSTD_QTY) Rate,  to_char(DMRD_REFDATE,'dd/mm/yyyy')  ReferenceDate, to_char(DMRD_ENTDATE,'dd/mm/yyyy')   EntryDate  from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS, LL_DressMakingRequestHDR  HDR,  LL_TAILORMASTER Tailor where DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE and TAILOR.TAILORCODE=DTL.DMRC_TLR_CODE"

            ' An omitted Date argument is Nothing, i.e. Date.MinValue, and means "no filter";
            ' trunc drops the time so the whole day matches.
            If EntryDate = Nothing Then
            Else
                strSQL = strSQL & " AND "
                ' Formatting with the invariant culture keeps the '/' separators literal, so the
                ' text always fits the dd/MM/yyyy mask given to To_date.
                strSQL = strSQL & "trunc(HDR.DMRD_ENTDATE) = To_date('" & EntryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            If RefDate <> Nothing Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "trunc(HDR.DMRD_REFDATE) = To_date('" & RefDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            ' Unlike GetTailors this is a contains match: "ab" binds "%AB%".
            If Tailor <> "" Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "Upper(TAILOR.TAILORNAME) like ?"
                cmd.Parameters.AddWithValue("?", "%" & Tailor.ToUpper() & "%")
            End If

            If docno > 0 Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "HDR.DMRN_SERIAL = " & docno
            End If

            ' HoCode is added last because its marker is the last '?' in the statement, after the
            ' optional tailor marker.
            strSQL = strSQL & "  and HDR.MH_CODE =?"
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            ' The grouping lists every non-aggregated selected column, so each request yields
            ' exactly one row.
            strSQL += "  group by DTL.DMRN_SERIAL, HDR.DMRN_CANCEL,DMRD_REFDATE,DMRD_ENTDATE, TAILOR.TAILORNAME order by DTL.DMRN_SERIAL ASC"
            cmd.CommandText = strSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader
                datatbl.Load(reader)
            End Using
            Return datatbl
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per detail line of non-cancelled dress-making requests, with the tailor's
    ''' rate and the quantity already issued. The delivery table is outer-joined on request serial,
    ''' tailor and item, so a line without delivery shows ISSUEDQTY 0. Serial is a running number in
    ''' document order.
    ''' </summary>
    Public Function TailorDeliveryDressData(ByVal FRMdate As Date, ByVal TOdate As Date, ByVal Tailor As String, ByVal docno As Integer) As DataTable
        Dim _appSettings As New AppSettings
        Dim datatbl As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""
        Try
            conn.ConnectionString = _appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSQL = "select row_number() over (order by DTL.DMRN_SERIAL) as Serial,DTL.DMRN_SERIAL SLno,TAILOR.TAILORCODE,TAILOR.TAILORNAME, DTL.DMRC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.DMRN_ITEM_RQSTD_QTY RequiredQty, nvl(TailorRate.NRATE,0) TailoringRate,NVL(DDT.DDTN_ISSUED_QTY,0) ISSUEDQTY  ,to_char(DMRD_REFDATE,'dd/mm/yyyy')  ReferenceDate, to_char(DMRD_ENTDATE,'dd/mm/yyyy')   EntryDate   from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS, LL_DressMakingRequestHDR  HDR,  LL_TAILORMASTER Tailor, LL_DressDeliveryTailor DDT  where DDT.DDTC_ITEM_CODE(+)=DTL.DMRC_ITEM_CODE AND DDT.DDTC_TAILOR_CODE(+)=DTL.DMRC_TLR_CODE AND DDT.DDTN_SERIAL(+)=DTL.DMRN_SERIAL AND TAILOR.TAILORCODE=DTL.DMRC_TLR_CODE and DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE"

            ' The three date checks are mutually exclusive on the reference date: only a start
            ' date gives on-or-after, only an end date gives on-or-before, both give an inclusive
            ' range, and neither adds no date filter.
            If FRMdate <> Nothing And TOdate = Nothing Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "trunc(DMRD_REFDATE) >= To_date('" & FRMdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            If FRMdate = Nothing And TOdate <> Nothing Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "trunc(DMRD_REFDATE) <= To_date('" & TOdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            If FRMdate <> Nothing And TOdate <> Nothing Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "trunc(DMRD_REFDATE) between To_date('" & FRMdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and To_date('" & TOdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            If Tailor.Length > 0 Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "upper(TAILOR.TAILORNAME) like ?"
                cmd.Parameters.AddWithValue("?", "%" & Tailor.ToUpper & "%")
            End If

            If docno > 0 Then
                strSQL = strSQL & " AND "
                strSQL = strSQL & "DTL.DMRN_SERIAL=" & docno
            End If
            strSQL = strSQL & " AND "
            ' Cancelled requests are always excluded, whatever the other filters.
            strSQL = strSQL & " HDR.DMRN_CANCEL='N' "
            strSQL = strSQL & " order by DTL.DMRN_SERIAL"
            cmd.CommandText = strSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader
                datatbl.Load(reader)
            End Using
            Return datatbl
        Catch Ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Callers get Nothing on failure, not an empty table.
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
