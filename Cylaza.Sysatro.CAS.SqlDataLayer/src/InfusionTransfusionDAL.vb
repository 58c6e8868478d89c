' Stores and reads infusion and transfusion records, each kept as a header row in
' InfusionTransfusion with child rows in InfusionTransfusionDet, using Oracle SQL over OleDb. Each
' public method opens its own connection from AppSettings and builds SQL text with positional "?"
' placeholders. It binds values through AddParameter in the same order as the placeholders appear.
' The three write methods each run in one transaction: they commit and return True, or they log
' the error, roll back and return False. The three read methods return a filled DataTable, or
' Nothing after logging a failure, and all of them hide rows whose ITN_CANCEL flag is set.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

''' <summary>
''' The class holds no fields, so calls share no state. The only things that carry over are the
''' database and the values written back into the passed DTO.
''' </summary>
Public Class InfusionTransfusionDAL

    ''' <summary>
    ''' OleDb matches parameters to "?" marks by position, not by name, so each call must come right
    ''' after the placeholder it fills. Every value is typed VarChar, so dates travel as text and
    ''' are turned back into dates by to_date in the SQL. A Nothing value is stored as DBNull, so
    ''' the column is written as NULL.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        Dim Param As New OleDbParameter("", OleDbType.VarChar)
        If value Is Nothing Then
            Param.Value = DBNull.Value
        Else
            Param.Value = value
        End If
        cmd.Parameters.Add(Param)
    End Sub

    ''' <summary>
    ''' Inserts one header and all its detail rows in a single transaction. It assigns the header
    ''' serial itself and stores it in the DTO's ITN_SLNO, so the caller can read it afterwards.
    ''' </summary>
    Public Function Insert_InTrans_Fusion(ByVal _InfustionTransfustionDto As InfusionTransfusionDto) As Boolean
        Dim cmd As New OleDbCommand
        Dim Transaction As OleDbTransaction = Nothing
        Dim Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Query As String
        Dim indx As Integer
        Try
            With Connection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = Connection
                Transaction = Connection.BeginTransaction()
                .Transaction = Transaction
                ' The exclusive lock lasts until Commit or Rollback. This stops two concurrent
                ' inserts from reading the same MAX below and producing the same serial. It must
                ' run inside the transaction and before the SELECT.
                .CommandText = "LOCK TABLE InfusionTransfusion IN EXCLUSIVE MODE"
                .ExecuteNonQuery()
                ' The next serial is one past the current maximum, and nvl supplies 1 when the
                ' table is empty. No rows gives 1; a maximum of 41 gives 42.
                Query = "SELECT nvl(MAX(itn_slno)+1,1) FROM InfusionTransfusion"
                .CommandText = Query
                ' The scalar result is turned into a string to fit the text binding used for every
                ' parameter.
                _InfustionTransfustionDto.ITN_SLNO = CStr(.ExecuteScalar)
                'Insert InfusionTransfusion Info
                .Parameters.Clear()
                ' Nine columns are listed but only eight values are bound, because EDT_DATE takes
                ' sysdate directly in the SQL text.
                Query = "INSERT INTO InfusionTransfusion ( ITN_SLNO,PT_NO,IP_NO,ITD_DATE,ITC_DOCODE,"
                Query &= "US_CODE,EDT_DATE,ITD_STARTTIME,ITD_ENDTIME) VALUES ("
                Query &= "?,"
                AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                Query &= "?,"
                AddParameter(cmd, _InfustionTransfustionDto.PT_NO)
                Query &= "?,"
                AddParameter(cmd, _InfustionTransfustionDto.IP_NO)
                Query &= "to_date(?,'dd/MM/yyyy'),"
                ' The date is formatted with the invariant culture so the text always matches the
                ' 'dd/MM/yyyy' mask, whatever the server's regional settings. Only the date part
                ' is sent.
                AddParameter(cmd, _InfustionTransfustionDto.ITD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                Query &= "?,"
                AddParameter(cmd, _InfustionTransfustionDto.ITC_DOCODE)
                Query &= "?,"
                AddParameter(cmd, _InfustionTransfustionDto.US_CODE)
                Query &= "sysdate,"
                ' The .NET format "hh:mm tt" and the Oracle mask "HH12:MI AM" describe the same
                ' 12-hour layout. For example, 14:05 is sent as "02:05 PM" and read back as 14:05.
                ' The invariant culture keeps the AM/PM marker in English.
                Query &= "to_date(?,'dd/MM/yyyy HH12:MI AM'),"
                AddParameter(cmd, _InfustionTransfustionDto.ITD_STARTTIME.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                Query &= "to_date(?,'dd/MM/yyyy HH12:MI AM')"
                AddParameter(cmd, _InfustionTransfustionDto.ITD_ENDTIME.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                Query &= ")"
                .CommandText = Query
                .ExecuteNonQuery()
                indx = 0
                ' Each item becomes one detail row tied to the new serial. An empty list inserts
                ' only the header.
                For Each _InfusionTransfusionItem As InfusionTransfusionItem In _InfustionTransfustionDto.InTransItem
                    indx += 1

                    'Insert InfusionTransfusionDet Info
                    .Parameters.Clear()
                    Query = "INSERT INTO InfusionTransfusionDet(ITN_SLNO,IT_NO,ITN_QTY,ITC_REMARKS,US_CODE,"
                    Query &= "ITN_ORDER,EDT_DATE,ITC_DOUBLEVERIFIED,ITC_DOUBLEVERIFYUSCODE"
                    ' The verification time is a date value, so comparing it with Nothing tests it
                    ' against the default date. An unset time leaves the column out entirely. The
                    ' matching test below must stay in step so that columns and placeholders line
                    ' up.
                    If _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME <> Nothing Then
                        Query &= ",ITD_DOUBLEVERIFYTIME"
                    End If
                    Query &= " ) VALUES ("

                    Query &= "?,"
                    ' Links the detail row to the header serial assigned earlier in the same
                    ' transaction.
                    AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                    Query &= "?,"
                    AddParameter(cmd, _InfusionTransfusionItem.IT_NO)
                    Query &= "?,"
                    ' Quantity is converted to text to fit the VarChar binding.
                    AddParameter(cmd, CStr(_InfusionTransfusionItem.ITN_QTY))
                    Query &= "?,"
                    ' Remarks are bound directly instead of through AddParameter, so the value is
                    ' passed as it stands, with no Nothing-to-DBNull swap.
                    Dim ITC_REMARKS = New OleDbParameter("", OleDbType.VarChar)
                    ITC_REMARKS.Value = _InfusionTransfusionItem.ITC_REMARKS
                    .Parameters.Add(ITC_REMARKS)
                    Query &= "?,"
                    AddParameter(cmd, _InfustionTransfustionDto.US_CODE)
                    Query &= "?,"
                    ' The order number comes from the item as supplied; this method does not
                    ' number detail rows itself.
                    AddParameter(cmd, _InfusionTransfusionItem.ITN_ORDER)
                    Query &= "to_date(?,'dd/MM/yyyy'),"
                    AddParameter(cmd, _InfusionTransfusionItem.EDT_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    Query &= "?,"
                    AddParameter(cmd, _InfusionTransfusionItem.ITC_DOUBLEVERIFIED)
                    Query &= "?"
                    AddParameter(cmd, _InfusionTransfusionItem.ITC_DOUBLEVERIFYUSCODE)
                    If _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME <> Nothing Then
                        Query &= ",to_date(?,'dd/MM/yyyy hh24:mi:ss')"
                        ' Uses a 24-hour format to match the 'hh24:mi:ss' mask, unlike the 12-hour
                        ' header times.
                        AddParameter(cmd, _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    End If

                    Query &= ")"
                    .CommandText = Query
                    .ExecuteNonQuery()
                Next
                ' Commit releases the table lock and makes the header and its details visible
                ' together.
                Transaction.Commit()
                Return True
            End With
        Catch ex As Exception
            ' Writes the class and method names, the error message and the current web request's
            ' URL to the log.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Transaction is still Nothing when opening the connection failed, and then there is
            ' nothing to roll back.
            If Transaction IsNot Nothing Then
                If Transaction IsNot Nothing Then Transaction.Rollback()
            End If
            Return False
        Finally
            ' Runs after the Return on either path; disposing the connection also closes it.
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates the header's times and doctor, then matches each supplied item against the detail
    ''' table, all in one transaction. Depending on its fields, an item is cancelled, updated in
    ''' place, or inserted.
    ''' </summary>
    Public Function Update_InTrans_Fusion(ByVal _InfustionTransfustionDto As InfusionTransfusionDto) As Boolean
        Dim cmd As New OleDbCommand
        Dim Transaction As OleDbTransaction = Nothing
        Dim Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Query As String
        Try
            With Connection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = Connection
                Transaction = Connection.BeginTransaction()
                .Transaction = Transaction
                'Update InfusionTransfusion Info
                .Parameters.Clear()
                ' The header is matched on both serial and IP_NO. A serial paired with a different
                ' IP_NO updates no row, and no error is raised.
                Query = "UPDATE InfusionTransfusion SET "
                Query &= "ITD_STARTTIME=to_date(?,'dd/MM/yyyy HH12:MI AM'),"
                AddParameter(cmd, _InfustionTransfustionDto.ITD_STARTTIME.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                Query &= "ITD_ENDTIME=to_date(?,'dd/MM/yyyy HH12:MI AM'),"
                AddParameter(cmd, _InfustionTransfustionDto.ITD_ENDTIME.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                Query &= " EDT_DATE=sysdate,"
                Query &= "ITC_DOCODE=?"
                AddParameter(cmd, _InfustionTransfustionDto.ITC_DOCODE)
                Query &= " WHERE ITN_SLNO=?"
                AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                Query &= " AND InfusionTransfusion.ip_no=?"
                AddParameter(cmd, _InfustionTransfustionDto.IP_NO)
                .CommandText = Query
                .ExecuteNonQuery()

                ' Branch order matters. The cancel flag is checked first, then an explicit order
                ' number, and only items with neither are matched by item number.
                For Each _InfusionTransfusionItem As InfusionTransfusionItem In _InfustionTransfustionDto.InTransItem

                    ' Sets ITN_CANCEL to 'Y' on every detail row of this header with the same
                    ' IT_NO. The rows stay in the table, and the reads then hide them.
                    If _InfusionTransfusionItem.ITN_CANCEL = "C" Then
                        .Parameters.Clear()
                        Query = "UPDATE InfusionTransfusionDet SET"
                        Query &= " ITN_CANCEL='Y'"
                        Query &= " WHERE ITN_SLNO=?"
                        AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                        Query &= " AND IT_NO=?"
                        AddParameter(cmd, _InfusionTransfusionItem.IT_NO)
                        .CommandText = Query
                        .ExecuteNonQuery()
                    ElseIf _InfusionTransfusionItem.ITN_ORDER.Trim.Length > 0 Then
                        .Parameters.Clear()
                        Query = "UPDATE InfusionTransfusionDet SET"
                        Query &= " IT_NO=?,"
                        AddParameter(cmd, _InfusionTransfusionItem.IT_NO)
                        Query &= " ITN_QTY=?,"
                        AddParameter(cmd, CStr(_InfusionTransfusionItem.ITN_QTY))
                        Query &= " ITC_REMARKS=?,"
                        Dim ITC_REMARKS = New OleDbParameter("", OleDbType.VarChar)
                        ITC_REMARKS.Value = _InfusionTransfusionItem.ITC_REMARKS
                        .Parameters.Add(ITC_REMARKS)
                        Query &= " EDT_DATE=sysdate,"
                        Query &= " ITC_DOUBLEVERIFIED=?,"
                        AddParameter(cmd, _InfusionTransfusionItem.ITC_DOUBLEVERIFIED)
                        Query &= " ITC_DOUBLEVERIFYUSCODE=?,"
                        AddParameter(cmd, _InfusionTransfusionItem.ITC_DOUBLEVERIFYUSCODE)
                        ' Uses the same default-date test as the insert. When the time is unset,
                        ' the column gets the literal '' instead of a bound value, so no parameter
                        ' is added for it.
                        If _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME <> Nothing Then
                            Query &= "ITD_DOUBLEVERIFYTIME=to_date(?,'dd/MM/yyyy hh24:mi:ss')"
                            AddParameter(cmd, _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        Else
                            Query &= "ITD_DOUBLEVERIFYTIME=''"
                        End If
                        ' The WHERE values are bound last because their placeholders come last in
                        ' the text.
                        Query &= " WHERE ITN_SLNO=?"
                        AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                        Query &= " AND ITN_ORDER=?"
                        AddParameter(cmd, _InfusionTransfusionItem.ITN_ORDER)
                        .CommandText = Query
                        .ExecuteNonQuery()
                    Else
                        .Parameters.Clear()
                        ' With no order number, the item is looked up by header serial and item
                        ' number to choose between update and insert.
                        Query = "SELECT * FROM InfusionTransfusionDet where ITN_SLNO=? and  IT_NO=?"
                        AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                        AddParameter(cmd, _InfusionTransfusionItem.IT_NO)
                        .CommandText = Query
                        Dim DT As DataTable = New DataTable
                        ' The Using block closes the reader, which must happen before the same
                        ' command and connection run the next statement.
                        Using DR As OleDbDataReader = .ExecuteReader
                            DT.Load(DR)
                        End Using
                        ' When several rows share the item number, only the first row returned is
                        ' updated, picked out by its stored ITN_ORDER.
                        If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                            .Parameters.Clear()
                            Query = "UPDATE InfusionTransfusionDet SET"
                            Query &= " IT_NO=?,"
                            AddParameter(cmd, _InfusionTransfusionItem.IT_NO)
                            Query &= " ITN_QTY=?,"
                            AddParameter(cmd, CStr(_InfusionTransfusionItem.ITN_QTY))
                            Query &= " ITC_REMARKS=?,"
                            Dim ITC_REMARKS = New OleDbParameter("", OleDbType.VarChar)
                            ITC_REMARKS.Value = _InfusionTransfusionItem.ITC_REMARKS
                            .Parameters.Add(ITC_REMARKS)
                            Query &= " EDT_DATE=sysdate,"
                            Query &= " ITC_DOUBLEVERIFIED=?,"
                            AddParameter(cmd, _InfusionTransfusionItem.ITC_DOUBLEVERIFIED)
                            Query &= " ITC_DOUBLEVERIFYUSCODE=?,"
                            AddParameter(cmd, _InfusionTransfusionItem.ITC_DOUBLEVERIFYUSCODE)
                            If _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME <> Nothing Then
                                Query &= "ITD_DOUBLEVERIFYTIME=to_date(?,'dd/MM/yyyy hh24:mi:ss')"
                                AddParameter(cmd, _InfusionTransfusionItem.ITD_DOUBLEVERIFYTIME.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            Else
                                Query &= "ITD_DOUBLEVERIFYTIME=''"
                            End If
                            Query &= " WHERE ITN_SLNO=?"
                            AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                            Query &= " AND ITN_ORDER=?"
                            ' Takes the order number from the found row, so the update hits that
                            ' row even though the item carried no order.
                            AddParameter(cmd, DT.Rows(0)("ITN_ORDER").ToString())
                            .CommandText = Query
                            .ExecuteNonQuery()
                        Else
                            .Parameters.Clear()
                            ' Order numbers count up separately for each header. A header with
                            ' orders 1 to 3 gives 4, and one with no details gives 1.
                            Query = "SELECT nvl(MAX(ITN_ORDER)+1,1) FROM InfusionTransfusionDet WHERE ITN_SLNO=?"
                            AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                            .CommandText = Query
                            ' Writes the assigned order back into the item, so the caller's DTO
                            ' shows which row was added.
                            _InfusionTransfusionItem.ITN_ORDER = CStr(.ExecuteScalar)
                            'Insert InfusionTransfusionDet Info
                            .Parameters.Clear()
                            ' Rows added here set only the basic columns and no
                            ' double-verification fields, unlike rows from Insert_InTrans_Fusion.
                            Query = "INSERT INTO InfusionTransfusionDet(ITN_SLNO,IT_NO,ITN_QTY,ITC_REMARKS,US_CODE,"
                            Query &= "ITN_ORDER,EDT_DATE) VALUES ("
                            Query &= "?,"
                            AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                            Query &= "?,"
                            AddParameter(cmd, _InfusionTransfusionItem.IT_NO)
                            Query &= "?,"
                            AddParameter(cmd, CStr(_InfusionTransfusionItem.ITN_QTY))
                            Query &= "?,"
                            Dim ITC_REMARKS = New OleDbParameter("", OleDbType.VarChar)
                            ITC_REMARKS.Value = _InfusionTransfusionItem.ITC_REMARKS
                            .Parameters.Add(ITC_REMARKS)
                            Query &= "?,"
                            AddParameter(cmd, _InfustionTransfustionDto.US_CODE)
                            Query &= "?,"
                            AddParameter(cmd, _InfusionTransfusionItem.ITN_ORDER)
                            Query &= "to_date(?,'dd/MM/yyyy')"
                            AddParameter(cmd, _InfusionTransfusionItem.EDT_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                            Query &= ")"
                            .CommandText = Query
                            .ExecuteNonQuery()
                        End If
                    End If
                Next
                ' One commit covers the header update and every item change together.
                Transaction.Commit()
                Return True
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Transaction IsNot Nothing Then
                If Transaction IsNot Nothing Then Transaction.Rollback()
            End If
            Return False
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one header as cancelled by setting ITN_CANCEL to 'Y', matched on serial and PT_NO;
    ''' detail rows are left unchanged. It returns True even when no row matched, because the
    ''' affected row count is not read.
    ''' </summary>
    Public Function Cancel_InTrans_Fusion(ByVal _InfustionTransfustionDto As InfusionTransfusionDto) As Boolean
        Dim cmd As New OleDbCommand
        Dim Transaction As OleDbTransaction = Nothing
        Dim Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Query As String
        Try
            With Connection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = Connection
                Transaction = Connection.BeginTransaction()
                .Transaction = Transaction
                .Parameters.Clear()
                Query = "UPDATE InfusionTransfusion SET"
                Query &= " ITN_CANCEL='Y' "
                Query &= " WHERE ITN_SLNO=? "
                AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                Query &= " AND PT_NO=? "
                AddParameter(cmd, _InfustionTransfustionDto.PT_NO)
                .CommandText = Query
                .ExecuteNonQuery()
                Transaction.Commit()
                Return True
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Transaction IsNot Nothing Then
                If Transaction IsNot Nothing Then Transaction.Rollback()
            End If
            Return False
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns headers that are not cancelled, with the doctor's name, newest serial first,
    ''' optionally narrowed to one IP_NO and/or one serial. Nothing means the query failed; an empty
    ''' table means no rows matched.
    ''' </summary>
    Public Function GetInfusionTransfusionHistory(ByVal _InfustionTransfustionDto As InfusionTransfusionDto) As DataTable
        Dim cmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Query As String = ""
        Dim DT As New DataTable
        Try
            With Connection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = Connection
                .Parameters.Clear()
                Query = "SELECT "
                ' RowSlno counts from 1 in descending serial order, so the newest header is row 1.
                Query &= " ROW_NUMBER() OVER(ORDER BY  InfusionTransfusion.itn_slno DESC) as RowSlno,"
                Query &= "InfusionTransfusion.itn_slno,"
                Query &= "InfusionTransfusion.pt_no,"
                Query &= "InfusionTransfusion.ip_no,"
                Query &= "InfusionTransfusion.itd_date,"
                Query &= "InfusionTransfusion.itc_Docode,"
                Query &= "Doctor.DOC_NAME,"
                ' The start time is returned twice as text, once date-only and once as full
                ' 12-hour time with seconds, not as date values.
                Query &= "to_char(InfusionTransfusion.itd_Starttime,'dd/MM/yyyy') as itd_Startdate,"
                Query &= "to_char(InfusionTransfusion.itd_Starttime,'dd/MM/yyyy HH12:MI:SS AM') as itd_Starttime,"
                Query &= "to_char(InfusionTransfusion.itd_endtime,'dd/MM/yyyy HH12:MI:SS AM') as itd_endtime,"
                Query &= "InfusionTransfusion.us_code,"
                Query &= "InfusionTransfusion.edt_date "
                Query &= " FROM InfusionTransfusion,Doctor "
                ' nvl treats a NULL flag as 'N', so rows never cancelled are included and any
                ' other flag value excludes the row.
                Query &= " WHERE nvl(InfusionTransfusion.ITN_CANCEL,'N')='N'"
                ' The (+) makes this an Oracle outer join. A header with no matching doctor is
                ' still returned, with an empty DOC_NAME.
                Query &= " AND InfusionTransfusion.itc_Docode=Doctor.DO_CODE(+)"
                ' A blank or all-space IP_NO skips this filter. A Nothing IP_NO throws at Trim,
                ' and the method then returns Nothing.
                If _InfustionTransfustionDto.IP_NO.Trim.Length > 0 Then
                    Query &= " AND InfusionTransfusion.ip_no=?"
                    AddParameter(cmd, _InfustionTransfustionDto.IP_NO)
                End If
                ' Unlike IP_NO, the serial is not trimmed before the length check. A value made of
                ' spaces still adds a filter and is bound as given.
                If _InfustionTransfustionDto.ITN_SLNO.Length > 0 Then
                    Query &= " AND InfusionTransfusion.itn_slno=? "
                    AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO)
                End If
                Query &= " ORDER BY InfusionTransfusion.itn_slno DESC"
                .CommandText = Query
                Using DR As OleDbDataReader = .ExecuteReader
                    DT.Load(DR)
                End Using
                Return DT
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns detail rows that are not cancelled, with the item name and the verifier's name; a
    ''' blank serial returns the details of every header. Only each detail's own flag is tested, so
    ''' details under a cancelled header are still returned.
    ''' </summary>
    Public Function GetInfusionTransfusionDetails(ByVal _InfustionTransfustionDto As InfusionTransfusionDto) As DataTable
        Dim cmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Query As String = ""
        Dim DT As New DataTable
        Try
            With Connection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = Connection
                .Parameters.Clear()
                Query = "SELECT "
                ' Both numbers are ordered by serial only. Rows of the same header tie, so their
                ' numbering among themselves follows whatever order the database produces.
                Query &= " ROW_NUMBER() OVER(ORDER BY  InfusionTransfusionDet.itn_slno DESC) as RowSlno,"
                Query &= " ROW_NUMBER() OVER(ORDER BY  InfusionTransfusionDet.itn_slno DESC) as Indx,"
                Query &= "InfusionTransfusionDet.ITN_SLNO,"
                Query &= "InfusionTransfusionDet.IT_NO,"
                Query &= "INOUTITEM.ITEM,"
                Query &= "InfusionTransfusionDet.ITN_QTY,"
                Query &= "InfusionTransfusionDet.ITC_REMARKS,"
                Query &= "InfusionTransfusionDet.US_CODE,"
                Query &= "InfusionTransfusionDet.ITN_ORDER,"
                Query &= "InfusionTransfusionDet.ITN_CANCEL,"
                ' decode returns the string 'True' for 'Y' and 'False' for anything else, NULL
                ' included.
                Query &= "decode(nvl(InfusionTransfusionDet.ITC_DOUBLEVERIFIED,'N'),'Y','True','False') Verified,"
                Query &= "InfusionTransfusionDet.ITC_DOUBLEVERIFYUSCODE,"
                Query &= "InfusionTransfusionDet.ITD_DOUBLEVERIFYTIME,"
                Query &= "InfusionTransfusionDet.EDT_DATE,USERS.USC_NAME"

                Query &= " FROM InfusionTransfusionDet,INOUTITEM,users"
                Query &= " WHERE nvl(InfusionTransfusionDet.ITN_CANCEL,'N')='N'"
                Query &= " AND InfusionTransfusionDet.IT_NO=INOUTITEM.IT_NO(+)"
                ' The verifier is outer-joined on ITC_DOUBLEVERIFYUSCODE, so unverified rows still
                ' appear, with an empty USC_NAME.
                Query &= "  and USERS.US_CODE(+)=InfusionTransfusionDet.ITC_DOUBLEVERIFYUSCODE"
                If _InfustionTransfustionDto.ITN_SLNO.Trim.Length > 0 Then
                    Query &= " AND InfusionTransfusionDet.ITN_SLNO=?"
                    ' The serial is trimmed before binding, so spaces around it in the DTO do not
                    ' prevent a match.
                    AddParameter(cmd, _InfustionTransfustionDto.ITN_SLNO.Trim)
                End If
                .CommandText = Query
                Using DR As OleDbDataReader = .ExecuteReader
                    DT.Load(DR)
                End Using
                Return DT
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns headers that are not cancelled, with the doctor's and the entering user's names,
    ''' latest start time first, optionally for one IP_NO.
    ''' </summary>
    Public Function GetInfusionTransfusionSummary(ByVal _InfustionTransfustionDto As InfusionTransfusionDto) As DataTable
        Dim cmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Query As String = ""
        Dim DT As New DataTable
        Try
            With Connection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = Connection
                .Parameters.Clear()
                Query = "SELECT "
                Query &= "InfusionTransfusion.itn_slno,"
                Query &= "InfusionTransfusion.pt_no,"
                Query &= "InfusionTransfusion.ip_no,"
                ' itd_date here is taken from the start time, not from the stored ITD_DATE column.
                ' itd_Starttime and itd_endtime are time-only text such as "02:05 pm", while
                ' start_date and end_date hold the full date and time.
                Query &= "to_char(InfusionTransfusion.itd_Starttime,'dd/MM/yyyy') as itd_date,"
                Query &= "InfusionTransfusion.itc_Docode,"
                Query &= "Doctor.DOC_NAME,"
                Query &= "to_char(InfusionTransfusion.itd_Starttime,'dd/MM/yyyy HH12:MI:SS AM') as start_date,"
                Query &= "to_char(InfusionTransfusion.itd_Starttime,'hh12:mi am') as itd_Starttime,"
                Query &= "to_char(InfusionTransfusion.itd_endtime,'dd/MM/yyyy HH12:MI:SS AM') as end_date,"
                Query &= "to_char(InfusionTransfusion.itd_endtime,'hh12:mi am') as itd_endtime, "
                Query &= "InfusionTransfusion.us_code,"
                Query &= "InfusionTransfusion.edt_date, "
                ' Shows the user's real name when one is set, otherwise the login name, in a
                ' single USC_NAME column.
                Query &= " NVL(USERS.USC_REALNAME,USERS.USC_NAME) USC_NAME"
                Query &= " FROM InfusionTransfusion,Doctor,USERS "
                Query &= " WHERE nvl(InfusionTransfusion.ITN_CANCEL,'N')='N'"
                Query &= " AND InfusionTransfusion.itc_Docode=Doctor.DO_CODE(+)"
                Query &= " AND InfusionTransfusion.us_code=USERS.us_code(+)"
                If _InfustionTransfustionDto.IP_NO.Trim.Length > 0 Then
                    Query &= " AND InfusionTransfusion.ip_no=?"
                    AddParameter(cmd, _InfustionTransfustionDto.IP_NO)
                End If
                ' Sorts on the stored date value rather than the formatted text, so the order is
                ' chronological.
                Query &= " ORDER BY InfusionTransfusion.itd_Starttime desc"
                .CommandText = Query
                Using DR As OleDbDataReader = .ExecuteReader
                    DT.Load(DR)
                End Using
                Return DT
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

End Class
