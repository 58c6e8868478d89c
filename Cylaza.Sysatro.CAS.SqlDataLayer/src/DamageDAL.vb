' Reads and writes damage entries in an Oracle database through OleDb, using DUAL, to_date and
' nvl, with each public method opening its own connection from the AppSettings connection string
' and disposing it in Finally. All SQL uses positional "?" markers filled by AddParameter. Saving
' an entry first asks the database for a serial number, then writes one PHADAMAST master row, one
' PHADADETL row per item and an optional request link, all in a single transaction. Cancelling
' reads the detail rows through GetDamageEntryDetails, then flags master and details and runs a
' stored procedure in one transaction. Every method logs exceptions through SaveTextToFile and
' returns Nothing or False instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Public Class DamageDAL

    ''' <summary>
    ''' OleDb binds parameters by position and ignores the "?" name, so callers must add values in
    ''' the same order as the markers in the SQL text. A Nothing value is sent as DBNull.Value so
    ''' the column receives SQL NULL.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As OleDbCommand, ByVal value As Object)
        command.Parameters.AddWithValue("?", If(value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Returns the number produced by the database function GEN_PHADAM_NO for the trimmed outlet
    ''' code. A Nothing outletCode fails at Trim, and a DBNull result fails in CStr; both are
    ''' caught, so the caller gets Nothing in either case.
    ''' </summary>
    Public Function GetDamageSlno(ByVal outletCode As String) As String

        Dim Objappsetting As New AppSettings
        Dim dissettings As New DataTable
        Dim _dbCommand As New OleDbCommand
        Dim _dbConnection As New OleDbConnection
        Dim DamageNo As String
        Dim Temp As String = ""
        Dim sett1 As New SettingsDAL

        Try
            Dim _stkadjDAL As New SettingsDAL
            _dbConnection.ConnectionString = Objappsetting.GetConnectionString
            _dbConnection.Open()
            _dbCommand.Connection = _dbConnection

            ' DUAL is Oracle's one-row table, so ExecuteScalar gets exactly the single value the
            ' function returns.
            Temp = "select GEN_PHADAM_NO(?) from dual"
            _dbCommand.CommandText = Temp
            _dbCommand.Parameters.Clear()
            AddParameter(_dbCommand, outletCode.Trim)
            DamageNo = CStr(_dbCommand.ExecuteScalar())

            Return DamageNo
        Catch ex As Exception
            ' The log line holds the class and method names taken by reflection, the exception
            ' message and the raw URL of the current web request. The full exception is passed on
            ' as well.
            Objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so the command and connection are
            ' released on success and on failure.
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the commit. On any exception the transaction is rolled back and the
    ''' result is False. DamageReqSlNo is optional, and a blank value skips the request update.
    ''' </summary>
    Public Function InsertDamageEntryForOutLet(ByVal _damageDto As DamageDto, Optional ByVal DamageReqSlNo As String = "") As Boolean

        Dim _trans As OleDbTransaction
        Dim _dbCommand As New OleDbCommand
        Dim _dbConnection As New OleDbConnection
        Dim Temp As String
        Dim Objappsetting As New AppSettings
        Dim _settingsDAL As New SettingsDAL
        Try
            _dbConnection.ConnectionString = Objappsetting.GetConnectionString
            _dbConnection.Open()
            _dbCommand.Connection = _dbConnection
            ' The transaction starts before the serial number is generated, so the generation and
            ' every insert share one connection. OleDb requires the command's Transaction to be
            ' set while a transaction is pending on its connection.
            _trans = _dbConnection.BeginTransaction
            _dbCommand.Transaction = _trans


            ' Passes the four-digit year of DMD_DATE as text together with MH_CODE. The trimmed
            ' result is written back into the DTO, so the master row, every detail row and the
            ' request update all use the same DMC_SLNO, and the caller can read it afterwards. A
            ' null result fails at ToString, which aborts and rolls back the whole save.
            Temp = "SELECT  GEN_PHADAMAGE_SLNO(?,?) FROM DUAL"
            _dbCommand.CommandText = Temp
            _dbCommand.Parameters.Clear()
            AddParameter(_dbCommand, _damageDto.DMD_DATE.Year.ToString)
            AddParameter(_dbCommand, _damageDto.MH_CODE)
            _damageDto.DMC_SLNO = _dbCommand.ExecuteScalar().ToString.Trim

            ''Insert PHADAMAST

            _dbCommand.Parameters.Clear()
            ' Each "?," appended to Temp is followed right away by its AddParameter call. This
            ' keeps the ten markers and the ten values in the same order. Inserting a column means
            ' adding both at the same position.
            Temp = "INSERT INTO PHADAMAST"
            Temp += " (DMC_DESCRIPTION, OU_CODE, DM_NO, DMC_SLNO, DMD_DATE,"
            Temp += " DMN_AMOUNT, DMC_CANCEL, US_CODE, DMC_MHCODE,DMC_FINYEAR) VALUES ("
            Temp += "?,"
            AddParameter(_dbCommand, _damageDto.DMC_DESCRIPTION)
            Temp += "?,"
            AddParameter(_dbCommand, _damageDto.OU_CODE)
            Temp += "?,"
            AddParameter(_dbCommand, _damageDto.DM_NO)
            Temp += "?,"
            AddParameter(_dbCommand, _damageDto.DMC_SLNO)
            ' The date is formatted with the invariant culture in day/month/year order to match
            ' the to_date mask, so the fifth of March is sent as "05/03/" followed by the year,
            ' whatever the server's culture.
            Temp += "to_date(?,' dd/MM/yyyy ') ,"
            AddParameter(_dbCommand, _damageDto.DMD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Temp += "?,"
            AddParameter(_dbCommand, CStr(_damageDto.DMN_AMOUNT))
            Temp += "?,"
            AddParameter(_dbCommand, _damageDto.DMC_CANCEL)
            Temp += "?,"
            AddParameter(_dbCommand, _damageDto.US_CODE)
            Temp += "?,?)"
            AddParameter(_dbCommand, _damageDto.MH_CODE)
            ' The financial year comes from today's date, not from DMD_DATE, so an entry dated in
            ' an earlier period is stored under the current financial year.
            AddParameter(_dbCommand, New SettingsDAL().GetFinancialYear(Date.Now.Date))

            _dbCommand.CommandText = Temp
            _dbCommand.ExecuteNonQuery()

            '---Insert PHADADETL

            For Each _damageItemDto As DamageItemDto In _damageDto.DamageItem
                ' Parameters and SQL are rebuilt for every item because the number of markers can
                ' change from item to item, depending on OUC_STOCK.
                _dbCommand.Parameters.Clear()
                Temp = "INSERT INTO PHADADETL "
                Temp += "( ITC_BATCHNO, DAN_QTY, OU_CODE, IT_CODE, OUC_STOCK, "
                Temp += "DM_NO, DMC_SLNO, DMD_DATE, ITC_DOCNO, ITD_DOCDT, "
                Temp += "ITC_DOCTYPE, ITN_PRATE, ITC_PURTYPE, ITN_MRP, ITN_ACTMRP, "
                Temp += "ITC_MRPTYPE, ITN_STRIP, ITC_SLNO, MCC_STOCKABLE, MCC_BATCHRQD, "
                Temp += "ITD_EXPDATE, DAN_QOH, DAN_AMOUNT, DMC_CANCEL, SU_CODE, "
                Temp += "ITN_PACK, TX_CODE, TXN_SALPER,DDC_MHCODE) VALUES ("
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITC_BATCHNO)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.DAN_QTY)
                Temp += "?,"
                AddParameter(_dbCommand, _damageDto.OU_CODE)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.IT_CODE)
                ' A blank or whitespace OUC_STOCK writes a literal NULL and adds no parameter, so
                ' the statement has 28 markers instead of 29. A Nothing OUC_STOCK, like Nothing in
                ' any other field trimmed below, throws, and the entire entry is rolled back.
                If _damageItemDto.OUC_STOCK.Trim.Length > 0 Then
                    Temp += "?,"
                    AddParameter(_dbCommand, _damageItemDto.OUC_STOCK)
                Else
                    Temp += "NULL,"
                End If
                Temp += "?,"
                ' The header's DM_NO and DMC_SLNO are repeated on each detail row. This is what
                ' ties the rows to the master and lets GetDamageEntryDetails find them by
                ' DMC_SLNO.
                AddParameter(_dbCommand, _damageDto.DM_NO.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageDto.DMC_SLNO.Trim)
                ' Uses the item's own DMD_DATE rather than the header's. ITD_DOCDT and ITD_EXPDATE
                ' below are formatted the same way for their to_date masks.
                Temp += "to_date(?,' dd/MM/yyyy ') ,"
                AddParameter(_dbCommand, _damageItemDto.DMD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITC_DOCNO.Trim)
                Temp += "to_date(?,' dd/MM/yyyy ') ,"
                AddParameter(_dbCommand, _damageItemDto.ITD_DOCDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITC_DOCTYPE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITN_PRATE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITC_PURTYPE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITN_MRP.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITN_ACTMRP.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITC_MRPTYPE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITN_STRIP.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITC_SLNO.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.MCC_STOCKABLE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.MCC_BATCHRQD.Trim)
                Temp += "to_date(?,' dd/MM/yyyy ') ,"
                AddParameter(_dbCommand, _damageItemDto.ITD_EXPDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.DAN_QOH.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.DAN_AMOUNT.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.DMC_CANCEL.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.SU_CODE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.ITN_PACK.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.TX_CODE.Trim)
                Temp += "?,"
                AddParameter(_dbCommand, _damageItemDto.TXN_SALPER.Trim)
                Temp += "?)"
                AddParameter(_dbCommand, _damageDto.MH_CODE)
                _dbCommand.CommandText = Temp
                _dbCommand.ExecuteNonQuery()
            Next

            '' Damage request is closed
            If Not IsNothing(DamageReqSlNo.Trim) And DamageReqSlNo.Trim.Length > 0 Then
                ' Writes the new DMC_SLNO into the request row, matched on both the request number
                ' and MH_CODE. Parameter order follows the markers: new serial, request number,
                ' MH_CODE.
                Temp = " UPDATE PHADAREQMAST SET DMC_SLNO=? WHERE DRC_SLNO=? AND DRC_MHCODE=?"
                _dbCommand.CommandText = Temp
                _dbCommand.Parameters.Clear()
                AddParameter(_dbCommand, _damageDto.DMC_SLNO)
                AddParameter(_dbCommand, DamageReqSlNo.Trim)
                AddParameter(_dbCommand, _damageDto.MH_CODE)
                _dbCommand.ExecuteNonQuery()
            End If


            ' Nothing is committed until the master row, all detail rows and the optional request
            ' update have succeeded, so a failure in any item leaves no partial entry.
            _trans.Commit()
            Return True
        Catch ex As Exception
            Objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' _trans is still Nothing if opening the connection or starting the transaction
            ' failed. The guard skips Rollback in that case.
            If _trans IsNot Nothing Then _trans.Rollback()
            Return False
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns master rows that are not cancelled, where a NULL cancel flag counts as 'N', newest
    ''' DM_NO first, with RowSlno numbering them 1, 2, 3 in that order. A blank OU_CODE adds no
    ''' filter and returns every outlet, while a Nothing OU_CODE throws and yields Nothing.
    ''' </summary>
    Public Function GetDamageHistoryList(ByVal _damageDto As DamageDto) As DataTable
        Dim _dbCommand As New OleDbCommand
        Dim _dbConnection As New OleDbConnection
        Dim Objappsetting As New AppSettings
        Dim Temp As String = ""
        Dim _dtDamageEntryDetails As New DataTable
        Try
            _dbConnection.ConnectionString = Objappsetting.GetConnectionString
            _dbConnection.Open()
            _dbCommand.Connection = _dbConnection
            _dbCommand.Parameters.Clear()
            Temp = " SELECT "
            Temp += " ROW_NUMBER() OVER(ORDER BY  PHADAMAST.DM_NO DESC) as RowSlno,"
            Temp += " PHADAMAST.DMC_DESCRIPTION,"
            Temp += " PHADAMAST.OU_CODE,"
            Temp += " PHADAMAST.DM_NO,"
            Temp += " PHADAMAST.DMC_SLNO,"
            ' The date is returned as dd/mm/yyyy text, so the DMD_DATE column in the DataTable is
            ' a string, not a date.
            Temp += " to_char(PHADAMAST.DMD_DATE,'dd/mm/yyyy') as DMD_DATE ,"
            Temp += " PHADAMAST.DMN_AMOUNT,"
            ' This expression has no alias, so its DataTable column takes whatever name the
            ' provider reports for it.
            Temp += " nvl(PHADAMAST.DMC_CANCEL,'N') ,"
            Temp += " PHADAMAST.US_CODE,"
            Temp += " PHADAMAST.DMC_FINYEAR"
            Temp += " FROM PHADAMAST"
            Temp += " WHERE nvl(PHADAMAST.DMC_CANCEL,'N')='N' "

            If _damageDto.OU_CODE.Trim.Length > 0 Then
                Temp += " AND PHADAMAST.OU_CODE = ?"
                AddParameter(_dbCommand, _damageDto.OU_CODE.Trim)
            End If
            Temp += " ORDER BY  PHADAMAST.DM_NO DESC"
            _dbCommand.CommandText = Temp
            ' Load copies every row before the reader is disposed, so the returned table stays
            ' usable after the connection is disposed in Finally.
            Using _dataReader = _dbCommand.ExecuteReader()
                _dtDamageEntryDetails.Load(_dataReader)
            End Using
            Return _dtDamageEntryDetails
        Catch ex As Exception
            Objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all detail rows of one DMC_SLNO, cancelled ones included, with each item's MC_CODE
    ''' and itc_desc. The comma join with a WHERE match is an inner join, so detail rows whose
    ''' IT_CODE has no MEDDESC row are left out. On error it returns Nothing.
    ''' </summary>
    Public Function GetDamageEntryDetails(ByVal _damageDto As DamageDto) As DataTable
        Dim _dbCommand As New OleDbCommand
        Dim _dbConnection As New OleDbConnection
        Dim Objappsetting As New AppSettings
        Dim Temp As String = ""
        Dim _dtDamageEntryDetails As New DataTable
        Try
            _dbConnection.ConnectionString = Objappsetting.GetConnectionString
            _dbConnection.Open()
            _dbCommand.Connection = _dbConnection
            Temp = " SELECT "
            Temp += " ROW_NUMBER() OVER(ORDER BY  PHADADETL.DMC_SLNO DESC) as RowSlno,"
            Temp += " MEDDESC.MC_CODE,"
            Temp += " meddesc.itc_desc,"
            Temp += " PHADADETL.ITC_BATCHNO,"
            Temp += " PHADADETL.DAN_QTY,"
            Temp += " PHADADETL.OU_CODE,"
            Temp += " PHADADETL.IT_CODE,"
            Temp += " PHADADETL.OUC_STOCK,"
            Temp += " PHADADETL.DM_NO,"
            Temp += " PHADADETL.DMC_SLNO,"
            Temp += " PHADADETL.DMD_DATE,"
            Temp += " PHADADETL.ITC_DOCNO,"
            Temp += " PHADADETL.ITD_DOCDT,"
            Temp += " PHADADETL.ITC_DOCTYPE,"
            Temp += " PHADADETL.ITN_PRATE,"
            Temp += " PHADADETL.ITC_PURTYPE,"
            Temp += " PHADADETL.ITN_MRP,"
            Temp += " PHADADETL.ITN_ACTMRP,"
            Temp += " PHADADETL.ITC_MRPTYPE,"
            Temp += " PHADADETL.ITN_STRIP,"
            Temp += " PHADADETL.ITC_SLNO,"
            Temp += " PHADADETL.MCC_STOCKABLE,"
            Temp += " PHADADETL.MCC_BATCHRQD, "
            Temp += " PHADADETL.ITD_EXPDATE,"
            Temp += " PHADADETL.DAN_QOH,"
            Temp += " PHADADETL.DAN_AMOUNT, "
            Temp += " PHADADETL.DMC_CANCEL, "
            Temp += " PHADADETL.SU_CODE,"
            Temp += " PHADADETL.ITN_PACK, "
            Temp += " PHADADETL.TX_CODE, "
            Temp += " PHADADETL.TXN_SALPER"
            Temp += " FROM PHADADETL,MEDDESC "
            Temp += " WHERE MEDDESC.IT_CODE = PHADADETL.IT_CODE "

            Temp += " AND PHADADETL.DMC_SLNO = ? "
            _dbCommand.Parameters.Clear()
            ' A Nothing DMC_SLNO fails here, and the method returns Nothing.
            AddParameter(_dbCommand, _damageDto.DMC_SLNO.Trim)

            _dbCommand.CommandText = Temp
            Using _dataReader = _dbCommand.ExecuteReader()
                _dtDamageEntryDetails.Load(_dataReader)
            End Using
            Return _dtDamageEntryDetails
        Catch ex As Exception
            Objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True after committing the master update, the detail updates and the procedure call.
    ''' Otherwise it rolls back and returns False.
    ''' </summary>
    Public Function CancelDamageEntry(ByVal _damageDto As DamageDto) As Boolean
        Dim _trans As OleDbTransaction
        Dim _dbCommand As New OleDbCommand
        Dim _dbConnection As New OleDbConnection
        Dim Objappsetting As New AppSettings
        Try
            Dim Temp As String
            Dim _dtReader As DataTableReader
            _dbConnection.ConnectionString = Objappsetting.GetConnectionString
            _dbConnection.Open()
            _dbCommand.Connection = _dbConnection
            _trans = _dbConnection.BeginTransaction
            _dbCommand.Transaction = _trans
            ' The details are loaded before any update, through GetDamageEntryDetails on a
            ' separate connection outside this transaction. If that call returns Nothing,
            ' CreateDataReader throws and the cancel is rolled back. Detail rows with no MEDDESC
            ' match are not in this list and are not updated below.
            _dtReader = GetDamageEntryDetails(_damageDto).CreateDataReader

            'Updating main table
            Temp = "UPDATE PHADAMAST SET DMC_CANCEL = 'Y', US_CODE = ? WHERE DMC_SLNO = ?"
            ' The master row is matched by DMC_SLNO alone, and US_CODE is overwritten with the
            ' cancelling user.
            _dbCommand.CommandText = Temp
            _dbCommand.Parameters.Clear()
            AddParameter(_dbCommand, _damageDto.US_CODE.Trim)
            AddParameter(_dbCommand, _damageDto.DMC_SLNO.Trim)
            _dbCommand.ExecuteNonQuery()

            ' Each detail row is matched on IT_CODE, DMC_SLNO, ITC_DOCNO, ITC_DOCTYPE and
            ' ITC_SLNO, with values taken straight from the loaded row. The same command and
            ' transaction are reused for every row.
            While _dtReader.Read
                _dbCommand.Parameters.Clear()
                Temp = "UPDATE PHADADETL SET DMC_CANCEL = 'Y' "
                Temp += " WHERE IT_CODE = ?"
                AddParameter(_dbCommand, _dtReader("IT_CODE"))
                Temp += " AND DMC_SLNO = ?"
                AddParameter(_dbCommand, _dtReader("DMC_SLNO"))
                Temp += " AND ITC_DOCNO = ?"
                AddParameter(_dbCommand, _dtReader("ITC_DOCNO"))
                Temp += " AND ITC_DOCTYPE = ?"
                AddParameter(_dbCommand, _dtReader("ITC_DOCTYPE"))
                Temp += " AND ITC_SLNO = ?"
                AddParameter(_dbCommand, _dtReader("ITC_SLNO"))
                _dbCommand.CommandText = Temp
                _dbCommand.ExecuteNonQuery()
            End While

            'Process date execute for recalculating the stock
            Temp = "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?); END;"
            ' The anonymous PL/SQL block runs inside the open transaction after all cancel flags
            ' are set, so the procedure sees the cancelled rows, and a failure there undoes the
            ' flags as well.
            _dbCommand.CommandText = Temp
            _dbCommand.Parameters.Clear()
            AddParameter(_dbCommand, _damageDto.OU_CODE.Trim)
            _dbCommand.ExecuteNonQuery()

            ' The commit happens only after the procedure returns, so the flags and the
            ' procedure's work are kept or discarded together.
            _trans.Commit()
            Return True
        Catch ex As Exception
            Objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _trans IsNot Nothing Then _trans.Rollback()
            Return False
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function
End Class
