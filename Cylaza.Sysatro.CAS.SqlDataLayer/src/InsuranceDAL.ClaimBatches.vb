' Stores and reads e-claim submission batches in the ins_eclaimsub table, and fetches and records
' the batch number kept in INS_PARAM. Each method opens its own OLE DB connection from
' AppSettings, runs one statement, and disposes the command and connection in Finally, so no two
' calls share a connection or a transaction. Values go in as positional ? parameters, added in the
' same order as their markers appear in the text, while dates are written into the text as
' dd/MM/yyyy literals that to_date reads back. On any exception a method logs through
' SaveTextToFile and returns Nothing or False, and several methods read the hospital code or date
' mode from the web session.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class InsuranceDAL

#Region "ECLAIM Batch"

    ''' <summary>
    ''' Returns the batch number produced by the database function for the given hospital code, or
    ''' Nothing if anything fails.
    ''' </summary>
    Public Function GetBatchNo(ByVal HospitalCode As String) As String
        Dim _AppSett As New AppSettings
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _sqlCmd As New OleDb.OleDbCommand
        Dim _dtClaim As New DataTable
        Dim _strQuery As String = ""
        Dim _strBatchNo As String = ""
        Try
            _sqlConn.ConnectionString = _AppSett.GetConnectionString()
            _sqlConn.Open()

            _sqlCmd.Connection = _sqlConn

            ' dual is the one-row table, so the query yields a single value: the function's result
            ' for the one bound argument.
            _strQuery = "select gen_inssubmisstionno(?) from dual"

            _sqlCmd.CommandText = _strQuery
            ' A Nothing hospital code is bound as an empty string, so the function is still called
            ' rather than the binding failing.
            _sqlCmd.Parameters.AddWithValue("?", If(HospitalCode, ""))

            ' ExecuteScalar gives the first column of the first row, which is converted to String
            ' on assignment.
            _strBatchNo = _sqlCmd.ExecuteScalar

            _sqlConn.Close()

            Return _strBatchNo

        Catch ex As Exception

            ' Building this message reads HttpContext.Current.Request, so logging needs an active
            ' web request.
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes batchNo into INS_SUBNO for the INS_PARAM row of the given hospital code. Returns True
    ''' after commit, and on failure rolls back and reaches End Function, so the result is the
    ''' Boolean default False.
    ''' </summary>
    Public Function IncrementBatchNo(ByVal batchNo As String, ByVal MhCode As String) As Boolean
        Dim _AppSett As New AppSettings
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _sqlCmd As New OleDb.OleDbCommand
        Dim _sqlTran As OleDbTransaction
        Dim _strQuery As String = ""
        Dim _strBatchNo As String = ""
        Try
            _sqlConn.ConnectionString = _AppSett.GetConnectionString()
            _sqlConn.Open()
            _sqlCmd.Connection = _sqlConn
            ' The transaction must be attached to the command before ExecuteNonQuery, because OLE
            ' DB refuses to run a command on a connection with a pending transaction unless it
            ' carries that transaction.
            _sqlTran = _sqlConn.BeginTransaction
            _sqlCmd.Transaction = _sqlTran
            _strQuery = "UPDATE INS_PARAM SET INS_SUBNO=? " & _
                        " where INC_MHCODE=? "
            _sqlCmd.CommandText = _strQuery
            ' The first ? is the new number and the second is the hospital code, so these two
            ' lines must stay in this order.
            _sqlCmd.Parameters.AddWithValue("?", If(batchNo, ""))
            _sqlCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            _sqlCmd.ExecuteNonQuery()
            _sqlTran.Commit()
            _sqlConn.Close()
            Return True
        Catch ex As Exception
            ' _sqlTran is still Nothing if opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If _sqlTran IsNot Nothing Then _sqlTran.Rollback()
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _sqlCmd.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one batch row and returns True after commit, or False after rollback and logging.
    ''' The hospital code comes from the session entry HoCode, not from the DTO.
    ''' </summary>
    Public Function InsertBatchDetails(ByVal _insBatchDto As InsuranceClaimBatchDto) As Boolean
        Dim _AppSett As New AppSettings
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _sqlCmd As New OleDb.OleDbCommand
        Dim _sqlTran As OleDbTransaction
        Dim _strQuery As String = ""
        Dim _strBatchNo As String = ""
        Try
            _sqlConn.ConnectionString = _AppSett.GetConnectionString()
            _sqlConn.Open()
            _sqlCmd.Connection = _sqlConn
            _sqlTran = _sqlConn.BeginTransaction
            _sqlCmd.Transaction = _sqlTran

            ' Each parameter is added right after the text holding its marker, so the binding
            ' order follows the text: batch number, TPA, customer, insurance code, then hospital
            ' code.
            _strQuery = " INSERT INTO ins_eclaimsub (INN_SUBNO, "
            _strQuery += "                           IND_SUBFROM, "
            _strQuery += "                           IND_SUBTO, "
            _strQuery += "                           INC_TPCODE,INC_CUCODE, "
            _strQuery += "                           INC_INCODE,INS_SUBDTE,MH_CODE) "
            _strQuery += "     VALUES (?, "
            ' CStr turns BatchNo into a string first, and If then swaps a Nothing result for an
            ' empty string.
            _sqlCmd.Parameters.AddWithValue("?", If(CStr(_insBatchDto.BatchNo), ""))
            ' The date range is written into the text, not bound, so it adds no parameter. A
            ' FromDate of day 5, month 3 becomes '05/03/' followed by the four-digit year, and the
            ' invariant culture keeps the separator a slash whatever the server culture.
            _strQuery += "  to_date('" & _insBatchDto.FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
            _strQuery += "  to_date('" & _insBatchDto.ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
            _strQuery += "             ?,?, "
            _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.TPACode, ""))
            _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.CustomerCode, ""))
            ' INS_SUBDTE takes the database clock through sysdate, which is the column the BC date
            ' mode in the read methods filters on.
            _strQuery += "             ? ,sysdate, ?) "
            _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.InsuranceCode, ""))
            ' If the session has no HoCode entry, ToString throws, the insert never runs, and the
            ' method rolls back and returns False.
            _sqlCmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString().Trim)
            _sqlCmd.CommandText = _strQuery
            _sqlCmd.ExecuteNonQuery()
            _sqlTran.Commit()
            _sqlConn.Close()
            Return True
        Catch ex As Exception
            ' A rollback also happens when the failure came after ExecuteNonQuery, so a
            ' half-finished call leaves no row.
            If _sqlTran IsNot Nothing Then _sqlTran.Rollback()

            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _sqlCmd.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates one batch found by INN_SUBNO. Flag picks which column group is set: Cover, Send or
    ''' Ack. INS_DESP_STATUS is always set, so with an empty or other Flag that is the only column
    ''' changed. Returns True after commit and False after rollback.
    ''' </summary>
    Public Function UpdateBatchDetails(ByVal _insBatchDto As InsuranceClaimBatchDto, Optional ByVal Flag As String = "") As Boolean
        Dim _AppSett As New AppSettings
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _sqlCmd As New OleDb.OleDbCommand
        Dim _sqlTran As OleDbTransaction
        Dim _strQuery As String = ""
        Dim _strBatchNo As String = ""
        Try
            _sqlConn.ConnectionString = _AppSett.GetConnectionString()
            _sqlConn.Open()
            _sqlCmd.Connection = _sqlConn
            _sqlTran = _sqlConn.BeginTransaction
            _sqlCmd.Transaction = _sqlTran

            _strQuery = " UPDATE  ins_eclaimsub SET "
            ' Every group ends its last assignment with a comma, because the INS_DESP_STATUS
            ' assignment added afterwards always finishes the SET list.
            If Flag = "Cover" Then
                _strQuery += " INS_COVPRO_US_CODE= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.CoverProUser, ""))
                _strQuery += " INS_COVPRO_DTE= "
                _strQuery += "to_date('" & _insBatchDto.CoverProdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , "
            End If
            ' For Send the markers are bound as remark, user, send mode, courier name, consignment
            ' number and file name; the send date is written into the text and takes no parameter.
            If Flag = "Send" Then

                _strQuery += " INS_SEND_REMARK= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.SendRemarks, ""))
                _strQuery += " INS_SEND_DTE= "
                _strQuery += "to_date('" & _insBatchDto.SendDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ,'dd/MM/yyyy'), "
                _strQuery += " INS_SEND_US_CODE= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.SendUser, ""))
                _strQuery += " INS_SEND_BY= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.SendMode, ""))
                _strQuery += " INS_COURIERNAME= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.CourierName, ""))

                _strQuery += " Ins_ConsitmentNo= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.CositementNo, ""))

                _strQuery += " Inc_Filename= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.Filename, ""))

            End If
            ' With Flag Ack the command holds four markers, bound in order as remark, user code,
            ' status and batch number.
            If Flag = "Ack" Then
                _strQuery += " INS_ACKN_REMARK= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.AckRemarks, ""))
                _strQuery += " INS_ACKN_EUS_CODE= "
                _strQuery += "? , "
                _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.AckUserCode, ""))
                _strQuery += " INS_ACKN_EDATE= "
                _strQuery += "to_date('" & _insBatchDto.AckDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , "
            End If
            ' The status and batch number are added last because their markers come last in the
            ' text, after whichever group Flag added.
            _strQuery += " INS_DESP_STATUS= "
            _strQuery += "?  "
            _sqlCmd.Parameters.AddWithValue("?", If(_insBatchDto.DespStatus, ""))
            _strQuery += " WHERE INN_SUBNO=?"
            _sqlCmd.Parameters.AddWithValue("?", If(CStr(_insBatchDto.BatchNo), ""))

            _sqlCmd.CommandText = _strQuery
            _sqlCmd.ExecuteNonQuery()
            _sqlTran.Commit()
            _sqlConn.Close()
            Return True
        Catch ex As Exception
            If _sqlTran IsNot Nothing Then _sqlTran.Rollback()

            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _sqlCmd.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists batches with their status labels, claim counts and TPA, customer and insurance names,
    ''' newest batch number first. Empty optional codes add no condition. Returns Nothing on error.
    ''' </summary>
    Public Function GetBatchDetails(ByVal FromDate As Date, ByVal Toadate As Date, Optional ByVal TPA As String = "", Optional ByVal InsCode As String = "", Optional ByVal BatchNo As String = "", Optional ByVal Flag As String = "filter", Optional ByVal _sfliter As String = "", Optional ByVal custcode As String = "") As DataTable
        Dim _AppSett As New AppSettings
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _sqlCmd As New OleDb.OleDbCommand
        Dim _dtClaim As New DataTable
        Dim _sqlTran As OleDbTransaction
        Dim _strQuery As String = ""
        Dim _strBatchNo As String = ""
        Try
            _sqlConn.ConnectionString = _AppSett.GetConnectionString()
            _sqlConn.Open()
            _sqlCmd.Connection = _sqlConn
            _sqlTran = _sqlConn.BeginTransaction
            _sqlCmd.Transaction = _sqlTran
            ' The two DECODEs map the status codes N, S and A to a label in Status and a second
            ' text in class. Any other code gives null in both.
            _strQuery = " SELECT INS_ECLAIMSUB.INN_SUBNO,DECODE(INS_ECLAIMSUB.INS_DESP_STATUS,'N','Pending','S','Sent','A','Acknowledged') Status," _
                              & "DECODE(INS_ECLAIMSUB.INS_DESP_STATUS,'N','Completed RowLegend','S','Consulted Legend','A','Arrived Legend ') class , "

            _strQuery += "      INS_ECLAIMSUB.INS_SEND_BY, TO_CHAR (INS_ECLAIMSUB.INS_SEND_DTE, 'dd/mm/yyyy') INS_SEND_DTE,INS_ECLAIMSUB.INS_SEND_REMARK,INS_ECLAIMSUB.INS_COURIERNAME, "
            ' COUNT is the number of ins_claimstatus rows whose INS_SUBNO equals this batch
            ' number. A batch with none shows 0.
            _strQuery += "       (SELECT COUNT (*)   FROM ins_claimstatus WHERE INS_CLAIMSTATUS.INS_SUBNO = INS_ECLAIMSUB.INN_SUBNO) "
            _strQuery += "          COUNT,TO_CHAR (INS_ECLAIMSUB.INS_ACKN_EDATE, 'dd/mm/yyyy') INS_ACKN_EDATE,INS_ECLAIMSUB.INS_ACKN_REMARK, "
            _strQuery += "        TO_CHAR (INS_ECLAIMSUB.IND_SUBFROM, 'dd/mm/yyyy') IND_SUBFROM, "
            _strQuery += "        TO_CHAR (INS_ECLAIMSUB.IND_SUBTO, 'dd/mm/yyyy') IND_SUBTO, "
            _strQuery += "       INS_ECLAIMSUB.INC_TPCODE, INS_ECLAIMSUB.INC_FILENAME,"
            _strQuery += "       initcap(TPAMASTER.TPA_NAME) TPA_NAME, "
            _strQuery += "       initcap(customer.cuc_name) CUC_CUST, "
            _strQuery += "       customer.cu_code, "
            _strQuery += "       INS_ECLAIMSUB.INC_INCODE, TO_CHAR (INS_ECLAIMSUB.INS_SUBDTE, 'dd/mm/yyyy') INS_SUBDTE, "
            _strQuery += "       initcap(INSURANCEMASTER.INC_DESC)INC_DESC ,INSURANCEMASTER.INC_ADD1,INSURANCEMASTER.INC_ADD2,TPAMASTER.TPA_ADD1,TPAMASTER.TPA_ADD3,INS_CONSITMENTNO  "
            _strQuery += "  FROM ins_eclaimsub, insurancemaster, tpamaster,customer "
            ' The (+) marks make these Oracle outer joins, so a batch whose insurance, TPA or
            ' customer code has no match is still listed, with nulls in the joined columns.
            _strQuery += " WHERE INS_ECLAIMSUB.INC_INCODE = INSURANCEMASTER.IN_CODE(+) "
            _strQuery += "       AND INS_ECLAIMSUB.INC_TPCODE = TPAMASTER.TP_CODE(+) "
            _strQuery += "       AND INS_ECLAIMSUB.INC_CUCODE = customer.CU_CODE(+) "
            ' Only the default Flag value filter applies a date range. Any other Flag ignores
            ' FromDate and Toadate.
            If Flag = "filter" Then
                ' The date column depends on the session entry datemodeval. Any value other than
                ' BL or BC adds no date condition.
                Select Case HttpContext.Current.Session.Item("datemodeval")
                    Case "BL"
                        ' BL needs the whole batch period to lie inside the range: the start must
                        ' be on or after FromDate at 00:00:00 and the end on or before Toadate at
                        ' 23:59:59, so the last day counts in full.
                        _strQuery += " AND INS_ECLAIMSUB.IND_SUBFROM >=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND INS_ECLAIMSUB.IND_SUBTO <=to_date('" & Toadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    Case "BC"
                        ' BC filters on INS_SUBDTE, which the insert sets with sysdate, and the
                        ' 23:59:59 upper bound keeps rows created late on the last day.
                        _strQuery += " AND INS_ECLAIMSUB.INS_SUBDTE >=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND INS_ECLAIMSUB.INS_SUBDTE <=to_date('" & Toadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End Select

            End If
            ' The four optional conditions are added in a fixed order with their parameters added
            ' alongside, so the ? markers and values always line up whichever ones are present.
            If TPA <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INC_TPCODE =? "
                _sqlCmd.Parameters.AddWithValue("?", TPA)
            End If
            If InsCode <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INC_INCODE =? "
                _sqlCmd.Parameters.AddWithValue("?", InsCode)
            End If
            If custcode <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INC_CUCODE =? "
                _sqlCmd.Parameters.AddWithValue("?", custcode)
            End If
            If BatchNo <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INN_SUBNO =? "
                _sqlCmd.Parameters.AddWithValue("?", BatchNo)
            End If

            ' _sfliter is appended as raw SQL after the other conditions, with no parameters of
            ' its own, so it has to be a complete fragment starting with a connective such as AND
            ' and holding no ? markers.
            If _sfliter <> "" Then
                _strQuery += _sfliter
            End If

            ' The sort is on INN_SUBNO, so "newest first" holds only as far as that column's own
            ' ordering does.
            _strQuery += "   ORDER BY INS_ECLAIMSUB.INN_SUBNO DESC "


            _sqlCmd.CommandText = _strQuery
            ' Load reads all rows into the table before the reader is closed by the Using block.
            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader
                _dtClaim.Load(_dr)
            End Using
            _sqlConn.Close()
            Return _dtClaim
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

#End Region


#Region "Cust_ECLAIM Batch"

    ''' <summary>
    ''' Builds the same batch list as GetBatchDetails, with the same filters and status labels, but
    ''' without the INS_CONSITMENTNO column. Its customer code comes fifth in the argument list,
    ''' before BatchNo, while in GetBatchDetails it is last, so positional callers must not swap one
    ''' method for the other.
    ''' </summary>
    Public Function GetCust_BatchDetails(ByVal FromDate As Date, ByVal Toadate As Date, Optional ByVal TPA As String = "", Optional ByVal InsCode As String = "", Optional ByVal custCode As String = "", Optional ByVal BatchNo As String = "", Optional ByVal Flag As String = "filter", Optional ByVal _sfliter As String = "") As DataTable
        Dim _AppSett As New AppSettings
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _sqlCmd As New OleDb.OleDbCommand
        Dim _dtClaim As New DataTable
        Dim _sqlTran As OleDbTransaction
        Dim _strQuery As String = ""
        Dim _strBatchNo As String = ""
        Try
            _sqlConn.ConnectionString = _AppSett.GetConnectionString()
            _sqlConn.Open()
            _sqlCmd.Connection = _sqlConn
            _sqlTran = _sqlConn.BeginTransaction
            _sqlCmd.Transaction = _sqlTran
            _strQuery = " SELECT INS_ECLAIMSUB.INN_SUBNO,DECODE(INS_ECLAIMSUB.INS_DESP_STATUS,'N','Pending','S','Sent','A','Acknowledged') Status," _
                              & "DECODE(INS_ECLAIMSUB.INS_DESP_STATUS,'N','Completed RowLegend','S','Consulted Legend','A','Arrived Legend ') class , "

            _strQuery += "      INS_ECLAIMSUB.INS_SEND_BY, TO_CHAR (INS_ECLAIMSUB.INS_SEND_DTE, 'dd/mm/yyyy') INS_SEND_DTE,INS_ECLAIMSUB.INS_SEND_REMARK,INS_ECLAIMSUB.INS_COURIERNAME, "
            _strQuery += "       (SELECT COUNT (*)   FROM ins_claimstatus WHERE INS_CLAIMSTATUS.INS_SUBNO = INS_ECLAIMSUB.INN_SUBNO) "
            _strQuery += "          COUNT,TO_CHAR (INS_ECLAIMSUB.INS_ACKN_EDATE, 'dd/mm/yyyy') INS_ACKN_EDATE,INS_ECLAIMSUB.INS_ACKN_REMARK, "
            _strQuery += "        TO_CHAR (INS_ECLAIMSUB.IND_SUBFROM, 'dd/mm/yyyy') IND_SUBFROM, "
            _strQuery += "        TO_CHAR (INS_ECLAIMSUB.IND_SUBTO, 'dd/mm/yyyy') IND_SUBTO, "
            _strQuery += "       INS_ECLAIMSUB.INC_TPCODE, INS_ECLAIMSUB.INC_FILENAME,"
            _strQuery += "       initcap(TPAMASTER.TPA_NAME) TPA_NAME, "
            _strQuery += "       initcap(customer.cuc_name) CUC_CUST, "
            _strQuery += "       customer.cu_code, "
            _strQuery += "       INS_ECLAIMSUB.INC_INCODE, TO_CHAR (INS_ECLAIMSUB.INS_SUBDTE, 'dd/mm/yyyy') INS_SUBDTE, "
            ' The select list ends here with TPA_ADD3, so the result has no consignment number
            ' column.
            _strQuery += "       initcap(INSURANCEMASTER.INC_DESC)INC_DESC ,INSURANCEMASTER.INC_ADD1,INSURANCEMASTER.INC_ADD2,TPAMASTER.TPA_ADD1,TPAMASTER.TPA_ADD3  "
            _strQuery += "  FROM ins_eclaimsub, insurancemaster, tpamaster,customer "
            _strQuery += " WHERE INS_ECLAIMSUB.INC_INCODE = INSURANCEMASTER.IN_CODE(+) "
            _strQuery += "       AND INS_ECLAIMSUB.INC_TPCODE = TPAMASTER.TP_CODE(+) "
            _strQuery += "       AND INS_ECLAIMSUB.INC_CUCODE = customer.CU_CODE(+) "
            If Flag = "filter" Then
                Select Case HttpContext.Current.Session.Item("datemodeval")
                    Case "BL"
                        _strQuery += " AND INS_ECLAIMSUB.IND_SUBFROM >=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND INS_ECLAIMSUB.IND_SUBTO <=to_date('" & Toadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    Case "BC"
                        _strQuery += " AND INS_ECLAIMSUB.INS_SUBDTE >=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND INS_ECLAIMSUB.INS_SUBDTE <=to_date('" & Toadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End Select

            End If
            If TPA <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INC_TPCODE =? "
                _sqlCmd.Parameters.AddWithValue("?", TPA)
            End If
            If InsCode <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INC_INCODE =? "
                _sqlCmd.Parameters.AddWithValue("?", InsCode)
            End If
            ' The customer condition is added before the batch number condition, matching the
            ' order in GetBatchDetails, so the parameter binding is the same in both methods.
            If custCode <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INC_CUCODE =? "
                _sqlCmd.Parameters.AddWithValue("?", custCode)
            End If

            If BatchNo <> "" Then
                _strQuery += " AND INS_ECLAIMSUB.INN_SUBNO =? "
                _sqlCmd.Parameters.AddWithValue("?", BatchNo)
            End If

            If _sfliter <> "" Then
                _strQuery += _sfliter
            End If

            _strQuery += "   ORDER BY INS_ECLAIMSUB.INN_SUBNO DESC "


            _sqlCmd.CommandText = _strQuery
            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader
                _dtClaim.Load(_dr)
            End Using
            _sqlConn.Close()
            Return _dtClaim
        Catch ex As Exception
            ' As in the other methods, the log line reads the current request's RawUrl, and the
            ' caller gets Nothing instead of a table.
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function


#End Region


End Class
