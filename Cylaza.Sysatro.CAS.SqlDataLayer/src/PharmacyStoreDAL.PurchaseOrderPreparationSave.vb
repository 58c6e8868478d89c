' Saves a purchase-order preparation batch and reads the list of active generic combinations.
' SavePOprep runs in one OLE DB transaction. It takes header fields from the first list entry,
' gets an indent number and a serial from database functions, and writes one INDENTMAST header. It
' then writes one INDENTDETL row per entry and, when asked, one ORDERPREP row per entry, all
' linked by that serial. Any exception rolls the work back, logs it and returns False.
' GetGenericDetails uses the class-level connection, command and settings fields instead of
' locals, and disposes them when it finishes.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Utitlities
Imports System.Data.OleDb
Partial Public Class PharmacyStoreDAL
#Region "Common Variables Declaration - Members of CLASS"

#End Region
    ''' <summary>
    ''' Returns True and sets _sIndent to the generated indent number only after the commit; on
    ''' failure it returns False and leaves _sIndent as it was. With an empty list neither loop
    ''' runs, no rows are written, the empty transaction commits, and _sIndent becomes "".
    ''' </summary>
    Public Function SavePOprep(PList As List(Of POprepIndentPODto), _SaveAsPO As Boolean, ByRef _sIndent As String) As Boolean
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim TransactionOleDb As OleDbTransaction = Nothing
        Dim objDbFunctions As New ClassDbFunctions
        Dim l_iRowsAffected As Integer = 0, sql As String = "", RowIndex As Integer = 0, sSlno As String = "", nOrderNo As Decimal = 0
        Dim nOrderSlno As Integer = 0, sOrderDate As String = ""
        Dim sIndentNoDefault As String = "", sIndentNo As String = "", sIndentSerial As String = ""
        Dim sDetailSerial As String = "", sOrderSerial As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' OleDb rejects a command run on a connection with a pending local transaction unless
            ' the command's Transaction is set, so the transaction is attached once here and
            ' reused by every statement below.
            TransactionOleDb = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = TransactionOleDb

            Dim RowIdx As Integer = 0
            sIndentNo = ""
            sIndentNoDefault = "" : sIndentSerial = "" : sDetailSerial = "" : sOrderSerial = ""
            ' The RowIdx guard together with Exit For means this loop only handles the first
            ' entry, so the header's store, dates, user and other fields come from PList(0) alone.
            For Each ITEM As POprepIndentPODto In PList
                If RowIdx = 0 Then
                    RowIdx = RowIdx + 1

                    Dim sIndentNoString As Object = New Object
                    ' The store code decides which indent number the database function produces;
                    ' that value is later stored in both INDENTMAST.IN_NO and ORDERPREP.IN_NO.
                    sql = "SELECT GEN_INDENTNO(?) FROM DUAL"
                    _OleDbCommand.CommandText = sql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMstore))
                    sIndentNoString = _OleDbCommand.ExecuteScalar

                    ' This throws when no row comes back or when the function result is NULL, which
                    ' arrives as DBNull.
                    If IsNothing(sIndentNoString) OrElse IsDBNull(sIndentNoString) Then Throw New Exception("Indent number generation failed")

                    sIndentNo = Trim(sIndentNoString.ToString())
                    sIndentNoDefault = Trim(sIndentNoString.ToString())

                    sIndentNoString = New Object
                    ' The year comes from the server clock and is put into the SQL text, while the
                    ' mhcode is bound; a Nothing mhcode is sent as "".
                    sql = "SELECT FB_LAST_INDSLNO(" & Now.Year & ",?) FROM DUAL"
                    _OleDbCommand.CommandText = sql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(ITEM.INMmhcode, ""))
                    sIndentNoString = _OleDbCommand.ExecuteScalar

                    If IsNothing(sIndentNoString) OrElse IsDBNull(sIndentNoString) Then Throw New Exception("Indent serial generation failed")

                    ' One serial value feeds the header, every detail row and every order row, so
                    ' all of them share the same INC_SLNO and can be joined on it.
                    sIndentSerial = Trim(sIndentNoString.ToString())
                    sDetailSerial = Trim(sIndentNoString.ToString())
                    sOrderSerial = Trim(sIndentNoString.ToString())

                    sql = " INSERT INTO INDENTMAST (INC_SLNO, "
                    sql += "IN_NO, "
                    sql += "IND_DATE, "
                    sql += "OU_CODE, "
                    sql += "INC_TYPE, "
                    sql += "INC_REMARK, "
                    sql += "INC_CANCEL, "
                    sql += "US_CODE, "
                    sql += "ST_CODE, "
                    sql += "INC_MARK, "
                    sql += "IND_FINYEAR, "
                    sql += "INC_MHCODE) "
                    sql += "VALUES (?, "
                    sql += "?, "
                    ' This TO_DATE mask matches the .NET "dd/MM/yyyy HH:mm:ss" format that
                    ' GetDateString is given below; changing one without the other breaks the date
                    ' conversion.
                    sql += "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss'), "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?) "

                    _OleDbCommand.CommandText = sql
                    _OleDbCommand.Parameters.Clear()
                    ' OleDb placeholders are positional and the "?" names are ignored, so these 12
                    ' AddWithValue calls must stay in exactly the column order above.
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(sIndentSerial))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(sIndentNo))
                    ' If GetDateString returns Nothing, an empty string is bound in its place.
                    _OleDbCommand.Parameters.AddWithValue("?", If(objDbFunctions.GetDateString(ITEM.INMdate, "dd/MM/yyyy HH:mm:ss"), ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMoucode))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMtype))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMremarks))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMcancel))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMuser))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMstore))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMmark))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMfinyear))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INMmhcode))
                    _OleDbCommand.ExecuteNonQuery()

                    Exit For
                End If
            Next
            '**************** Indent Items
            For Each ITEM As POprepIndentPODto In PList
                ' Every entry gets a detail row, including the first, which also supplied the
                ' header.
                sql = " INSERT INTO INDENTDETL (INC_SLNO, "
                sql += "IT_CODE, "
                sql += "INN_QTY, "
                sql += "IND_DATE, "
                sql += "ST_CODE, "
                sql += "INC_MARK, "
                sql += "SU_CODE, "
                sql += "INN_RATE, "
                sql += "INN_ORDQTY, "
                sql += "ITN_SLNO, "
                sql += "INC_MARK_LV2, "
                sql += "INC_MHCODE) "
                sql += "VALUES (?, "
                sql += "?, "
                sql += "?, "
                ' Detail rows take the header date (INMdate) and not a date of their own.
                sql += "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss'), "
                sql += "?, "
                sql += "?, "
                sql += "?, "
                ' Rate, ordered quantity and ITN_SLNO are written into the SQL as literals, not
                ' bound. Val reads only the leading numeric part and gives 0 for blank or
                ' non-numeric text; for example Val("12.5kg") is 12.5 and Val("3,5") is 3.
                ' Formatting with the invariant culture keeps the decimal point as "." whatever
                ' the server locale. This leaves 9 placeholders for the 12 columns.
                sql += "" & Val(Trim(ITEM.INDrate)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                sql += "" & Val(Trim(ITEM.INDordQty)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                sql += "" & Val(Trim(ITEM.INDitnslno)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                sql += "?, "
                sql += "?) "

                _OleDbCommand.CommandText = sql
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", Trim(sDetailSerial))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INDitem))
                _OleDbCommand.Parameters.AddWithValue("?", ITEM.INDqty)
                _OleDbCommand.Parameters.AddWithValue("?", If(objDbFunctions.GetDateString(ITEM.INMdate, "dd/MM/yyyy HH:mm:ss"), ""))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INDstore))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INDmark))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INDsupplier))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INDmarkLevel))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.INDmhcode))
                _OleDbCommand.ExecuteNonQuery()
                ' Order-preparation rows are written only when _SaveAsPO is True; otherwise just
                ' the indent is saved.
                If _SaveAsPO Then
                    sql = " INSERT INTO ORDERPREP (OR_DATE, "
                    sql += "IT_CODE, "
                    sql += "PDN_RATE, "
                    sql += "ORN_QOH, "
                    sql += "ORN_PHQOH, "
                    sql += "ORN_MEDIUM, "
                    sql += "ORN_MINIMUM, "
                    sql += "ORN_MAXIMUM, "
                    sql += "ORN_REORDER, "
                    sql += "ORN_MANUAL, "
                    sql += "ORN_FREE, "
                    sql += "SU_CODE, "
                    sql += "ST_CODE, "
                    sql += "IN_NO, "
                    sql += "IND_FINYEAR, "
                    sql += "INC_SLNO, "
                    sql += "ORC_MHCODE) "
                    sql += "VALUES (TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss'), "
                    sql += "?, "
                    sql += "" & Val(Trim(ITEM.ORrate)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & Val(Trim(ITEM.ORqoh)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & Val(Trim(ITEM.ORphqoh)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & Val(Trim(ITEM.ORmedium)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & Val(Trim(ITEM.ORminimum)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & Val(Trim(ITEM.ORmaximum)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & Val(Trim(ITEM.ORreorder)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    ' ORmanual and ORfree are formatted directly, without Val and Trim, so
                    ' whatever their ToString gives with the invariant culture goes into the SQL
                    ' as is.
                    sql += "" & ITEM.ORmanual.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "" & ITEM.ORfree.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?, "
                    sql += "?) "

                    _OleDbCommand.CommandText = sql
                    _OleDbCommand.Parameters.Clear()
                    ' Six parameters, bound in the order of the six remaining placeholders: date,
                    ' item, supplier, store, indent number, financial year, serial and mhcode map
                    ' to OR_DATE, IT_CODE, SU_CODE, ST_CODE, IN_NO, IND_FINYEAR, INC_SLNO and
                    ' ORC_MHCODE.
                    _OleDbCommand.Parameters.AddWithValue("?", If(objDbFunctions.GetDateString(ITEM.ORdate, "dd/MM/yyyy HH:mm:ss"), ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.ORitem))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.ORsupplier))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.ORstore))
                    ' This uses the indent number generated for the header, which ties each order
                    ' row back to the indent saved in the same call.
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(sIndentNoDefault))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.ORfinyear))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(sOrderSerial))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(ITEM.ORmhcode))
                    _OleDbCommand.ExecuteNonQuery()
                End If
            Next
            ' The commit comes only after every header, detail and order insert has succeeded, so
            ' a batch is saved entirely or not at all.
            TransactionOleDb.Commit()

            _sqlCon.Close()
            _sIndent = sIndentNo
            Return True
        Catch ex As Exception
            ' TransactionOleDb is still Nothing if the connection failed to open, so the rollback
            ' is skipped in that case.
            If TransactionOleDb IsNot Nothing Then TransactionOleDb.Rollback()
            ' The log entry records the declaring type, the method name, the exception message and
            ' the raw URL of the current web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' These run on both the success and the failure path; disposing the connection also
            ' closes it if the catch path left it open.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataTable with CM_CODE and CMC_DESC for active combinations, sorted by
    ''' description, or Nothing if anything fails.
    ''' </summary>
    Public Function GetGenericDetails(Optional ByVal _filter As String = "") As DataTable
        Dim _sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            ' This opens the class-level connection instead of creating a new one, so it depends
            ' on that field holding a usable connection when the call starts.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _sqlQuery = "  SELECT ""MEDGENCOMB"".""CM_CODE"", ""MEDGENCOMB"".""CMC_DESC"" "
            _sqlQuery += "    FROM ""MEDGENCOMB"" "
            ' Only rows whose status is 'Y' are returned.
            _sqlQuery += "   WHERE cmc_status = 'Y' "
            _sqlQuery += "ORDER BY ""MEDGENCOMB"".""CMC_DESC"" "
            _OleDbCommand.CommandText = _sqlQuery
            ' The Using block closes the reader once DataTable.Load has copied every row, before
            ' the connection is disposed.
            Using _Reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(_Reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This disposes the class-level command and connection on both the success path and
            ' the failure path.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
