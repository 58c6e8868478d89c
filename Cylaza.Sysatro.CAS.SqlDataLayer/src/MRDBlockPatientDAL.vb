' Stores patient-number blocks in the BLOCKPATIENTNO table through OleDb, lists them, cancels
' them, and checks patient numbers against block ranges, visit records and hospital numbering
' parameters. Each public method opens its own connection from AppSettings.GetConnectionString and
' disposes the command and connection in its Finally block. Most queries are limited to the
' hospital code read from the web session; the release update is the exception. SaveBlockPatient
' does its own overlap count before inserting. SaveReleasePatient sets the cancel flag to 'Y', so
' cancelled rows drop out of the listing and the block overlap counts, which keep only rows whose
' flag is null or 'N'. Errors are logged through AppSettings.SaveTextToFile; every method except
' SaveReleasePatient then returns False or Nothing instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web

Public Class MRDBlockPatientDAL

    ''' <summary>
    ''' OleDb binds "?" placeholders by position, not by name, so callers must add parameters in the
    ''' same order the placeholders appear in the SQL. A Nothing value is sent as DBNull.Value,
    ''' which the provider passes as SQL NULL.
    ''' </summary>
    Private Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub

    ''' <summary>
    ''' Assigns the next block number, counts active blocks whose range already contains the
    ''' requested ending number, and inserts the new block only when that count is zero. Returns
    ''' True only after the insert is committed. An overlap or any exception returns False.
    ''' </summary>
    Public Function SaveBlockPatient(ByVal _MrdPatientBlock As MRDBlockPatientDto) As Boolean

        Dim _appset As New AppSettings
        Dim _CommandText As String = ""
        Dim GetblockNo As String
        Dim _Transaction As OleDbTransaction
        Dim sqlcmd As OleDbCommand
        Dim sqlConnection As OleDbConnection = New OleDbConnection
        sqlcmd = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim dblDbVal As Double
        Dim Checkdata As Integer
        Try


            sqlConnection.ConnectionString = _appset.GetConnectionString()
            sqlConnection.Open()
            sqlcmd.Connection = sqlConnection

            ' The block-number read, the overlap count and the insert all run on this one
            ' transaction, so the insert is kept only if Commit is reached.
            _Transaction = sqlConnection.BeginTransaction
            sqlcmd.Transaction = _Transaction

            ' NVL makes an empty table yield 0 + 1, so the first block gets number 1.
            _CommandText = "SELECT NVL(MAX(BLK_NO),0 ) + 1 BLK_NO  FROM BLOCKPATIENTNO"
            sqlcmd.CommandText = _CommandText

            GetblockNo = sqlcmd.ExecuteScalar()
            dblDbVal = Val(GetblockNo)
            ' The number is zero-padded to five characters: a maximum of 41 gives 42, stored as
            ' "00042". PadLeft never truncates, so 123456 stays six digits.
            GetblockNo = dblDbVal.ToString.PadLeft(5, "0"c)

            'check for exists
            _CommandText = "SELECT COUNT (*) FROM BLOCKPATIENTNO "
            ' Only the block's ending number is tested against existing ranges here; CheckstartID
            ' offers the start-number and containment tests.
            _CommandText = _CommandText & " WHERE     ? BETWEEN bpc_from AND bpc_to"
            _CommandText = _CommandText & "  AND NVL (BMC_CANCEL, 'N') = 'N'"
            _CommandText = _CommandText & " AND BPC_MHCODE = ? "

            sqlcmd.CommandText = _CommandText
            sqlcmd.Parameters.Clear()
            ' Trim is called on BPC_Ending directly, so a Nothing ending number throws here and
            ' the catch returns False.
            AddParameter(sqlcmd, _MrdPatientBlock.BPC_Ending.Trim)
            AddParameter(sqlcmd, HttpContext.Current.Session("hoCode"))

            Checkdata = sqlcmd.ExecuteScalar()
            ' The insert runs only when no active block for this hospital contains the ending
            ' number.
            If Checkdata = 0 Then


                'insert to blocknotbl
                _CommandText = "   INSERT INTO BLOCKPATIENTNO "
                _CommandText = _CommandText & " ( BPC_FROM, BPC_TO, OU_CODE, BLK_NO, BPD_DATE, US_CODE, BPC_TYPE,BPC_MHCODE ) "
                _CommandText = _CommandText & " VALUES ( ?, ?,  "
                _CommandText = _CommandText & " ?, ?, "
                _CommandText = _CommandText & "  TO_DATE (?, 'dd/MM/yyyy'), ?, "
                _CommandText = _CommandText & " ?,? )"
                sqlcmd.CommandText = _CommandText
                sqlcmd.Parameters.Clear()
                AddParameter(sqlcmd, _MrdPatientBlock.BPC_Starting)
                AddParameter(sqlcmd, _MrdPatientBlock.BPC_Ending)
                AddParameter(sqlcmd, _MrdPatientBlock.BPC_Outlet)
                AddParameter(sqlcmd, GetblockNo)
                ' The date is formatted with the invariant culture so the string always matches
                ' the 'dd/MM/yyyy' mask in TO_DATE, whatever the server culture is. For example, 5
                ' March of a year becomes "05/03/" followed by the four-digit year.
                AddParameter(sqlcmd, _MrdPatientBlock.BPC_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                ' The creating user is taken from the session value UserCode, not from the DTO.
                AddParameter(sqlcmd, HttpContext.Current.Session("UserCode"))
                AddParameter(sqlcmd, _MrdPatientBlock.BPC_Type)
                AddParameter(sqlcmd, HttpContext.Current.Session("hoCode"))
                sqlcmd.ExecuteNonQuery()

                _Transaction.Commit()
                sqlConnection.Close()
                Return True


            Else
                ' A nonzero count means an active block already covers the ending number; the
                ' method returns False without inserting anything.
                Return False
            End If


        Catch ex As Exception
            ' The log entry records the class name, the method name, the exception message and the
            ' requested URL; after logging, the caller gets False.
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            ' Finally runs on every path, including the early returns, so the command and
            ' connection are always released.
            sqlcmd.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the active blocks for the session's hospital, joined to OUTLET for the outlet
    ''' description, with the newest BPD_DATE first. On error it returns Nothing, which callers must
    ''' tell apart from an empty table.
    ''' </summary>
    Public Function GetBlockPatientforRelease() As DataTable
        Dim appSet As New AppSettings
        Dim sqlConnection As OleDbConnection = New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As DataTable = New DataTable

        Dim _CommandText As String = ""
        Try
            sqlConnection.ConnectionString = appSet.GetConnectionString()
            sqlConnection.Open()
            sqlCmd.Connection = sqlConnection

            _CommandText = " SELECT BLOCKPATIENTNO.BPC_FROM,BLOCKPATIENTNO.BPC_TO, "
            _CommandText = _CommandText + " BLOCKPATIENTNO.OU_CODE,BLOCKPATIENTNO.BLK_NO, "
            _CommandText = _CommandText + " BLOCKPATIENTNO.BPD_DATE,BLOCKPATIENTNO.US_CODE, "
            _CommandText = _CommandText + " BLOCKPATIENTNO.BMC_CANCEL,OUTLET.OUC_DESC "
            _CommandText = _CommandText + " FROM BLOCKPATIENTNO,OUTLET "
            _CommandText = _CommandText + " WHERE NVL (BLOCKPATIENTNO.BMC_CANCEL, 'N') = 'N' "
            _CommandText = _CommandText + " AND  BLOCKPATIENTNO.OU_CODE=OUTLET.OU_CODE "
            _CommandText = _CommandText & " AND BLOCKPATIENTNO.BPC_MHCODE= ? "
            _CommandText = _CommandText + " ORDER BY BLOCKPATIENTNO.BPD_DATE  DESC"

            sqlCmd.CommandText = _CommandText
            ' This is the only placeholder in the query, so it binds to BPC_MHCODE.
            AddParameter(sqlCmd, HttpContext.Current.Session("hoCode"))

            Using odrRead As OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(odrRead)
            End Using

            sqlConnection.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                   & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no active block for the session's hospital conflicts with the given
    ''' numbers. With both numbers, it counts blocks lying strictly inside the start-to-end range.
    ''' With one number, it counts blocks whose range contains that number. A False result means a
    ''' conflict or an exception.
    ''' </summary>
    Public Function CheckstartID(Optional ByVal startptno As String = "", Optional ByVal endptno As String = "") As Boolean
        Dim appSet As New AppSettings
        Dim sqlConnection As OleDbConnection = New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As DataTable = New DataTable

        Dim _CommandText As String = ""
        Dim Checkdata As Integer
        Try
            sqlConnection.ConnectionString = appSet.GetConnectionString()
            sqlConnection.Open()
            sqlCmd.Connection = sqlConnection

            _CommandText = "SELECT COUNT (*) FROM BLOCKPATIENTNO WHERE "
            ' Strict comparisons are used here: a block whose BPC_FROM equals the start number, or
            ' whose BPC_TO equals the end number, is not counted by this branch.
            If startptno <> "" And endptno <> "" Then
                _CommandText = _CommandText & "  ? < bpc_from and  bpc_to < ? "
                AddParameter(sqlCmd, startptno.Trim)
                AddParameter(sqlCmd, endptno.Trim)
            ElseIf startptno <> "" Then
                ' The start-only and end-only branches build the same clause; only the bound value
                ' differs.
                _CommandText = _CommandText & " ? BETWEEN bpc_from AND bpc_to "
                AddParameter(sqlCmd, startptno.Trim)
            ElseIf endptno <> "" Then
                _CommandText = _CommandText & "     ? BETWEEN bpc_from AND bpc_to "
                AddParameter(sqlCmd, endptno.Trim)
            End If
            _CommandText = _CommandText & "  AND NVL (BMC_CANCEL, 'N') = 'N'"
            _CommandText = _CommandText & " AND BPC_MHCODE = ? "
            ' The hospital code is added after the range parameters because its placeholder comes
            ' last in the finished SQL.
            AddParameter(sqlCmd, HttpContext.Current.Session("hoCode"))

            sqlCmd.CommandText = _CommandText

            Checkdata = sqlCmd.ExecuteScalar()
            ' A count of zero means no conflict, so it maps to True.
            If Checkdata = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                   & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            sqlCmd.Dispose()
            sqlConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Cancels every listed block by setting BMC_CANCEL to 'Y' for rows matching its block number,
    ''' outlet and date. All updates share one transaction: either every item is applied or, on
    ''' error, everything is rolled back. Unlike the other methods, this one logs the error and then
    ''' rethrows it.
    ''' </summary>
    Public Function SaveReleasePatient(ByVal _MrdRelease As List(Of MRDReleasePatientDto)) As Boolean
        Dim _appset As New AppSettings
        Dim _CommandText As String = ""
        Dim _Transaction As OleDbTransaction
        Dim sqlcmd As OleDbCommand
        Dim sqlConnection As OleDbConnection = New OleDbConnection
        Dim Releaseblock As MRDReleasePatientDto
        sqlcmd = New OleDbCommand
        Try


            sqlConnection.ConnectionString = _appset.GetConnectionString()
            sqlConnection.Open()
            sqlcmd.Connection = sqlConnection

            _Transaction = sqlConnection.BeginTransaction
            sqlcmd.Transaction = _Transaction

            ' Each item reuses the same command, so the text is reset and the parameters are
            ' cleared before each rebind.
            For Each Releaseblock In _MrdRelease

                _CommandText = "UPDATE BLOCKPATIENTNO    SET BMC_CANCEL = 'Y' "
                _CommandText = _CommandText & "   WHERE BLK_NO = ?    "
                _CommandText = _CommandText & "  AND OU_CODE = ?    "
                ' The date string is built with the same invariant 'dd/MM/yyyy' format that
                ' SaveBlockPatient stores. An update matches only when all three values equal the
                ' stored row.
                _CommandText = _CommandText & " AND   BPD_DATE =  TO_DATE (?, 'dd/MM/yyyy') "

                sqlcmd.CommandText = _CommandText
                sqlcmd.Parameters.Clear()
                AddParameter(sqlcmd, Releaseblock.BPC_BLNO)
                AddParameter(sqlcmd, Releaseblock.BPC_OUCODE)
                AddParameter(sqlcmd, Releaseblock.BPD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                sqlcmd.ExecuteNonQuery()
            Next
            _Transaction.Commit()
            sqlConnection.Close()
            Return True


        Catch ex As Exception
            ' If the failure happened before BeginTransaction, the transaction is Nothing and
            ' there is nothing to roll back.
            If _Transaction IsNot Nothing Then _Transaction.Rollback()
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
           & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so the caller can see the database
            ' error.
            Throw New Exception("Failed to Save ReleasePatient", ex)

        Finally
            sqlcmd.Dispose()
            sqlConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns True when no active visit for the session's hospital has a PT_NO between the two
    ''' numbers, inclusive at both ends. A False result means visits exist in that range or the
    ''' query failed.
    ''' </summary>
    Public Function CheckPatRegn(ByVal Strtptno As String, ByVal Endptno As String) As Boolean
        Dim appSet As New AppSettings
        Dim sqlConnection As OleDbConnection = New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim _CommandText As String = ""

        Dim Checkdata As Integer
        Try
            sqlConnection.ConnectionString = appSet.GetConnectionString()
            sqlConnection.Open()
            sqlCmd.Connection = sqlConnection

            _CommandText = "SELECT COUNT (*) FROM VISITDETL "
            _CommandText = _CommandText & " WHERE    PT_NO BETWEEN ? AND ?"
            _CommandText = _CommandText & "  AND NVL (VSC_CANCEL, 'N') = 'N'"
            _CommandText = _CommandText & " AND MH_CODE = ? "
            sqlCmd.CommandText = _CommandText
            AddParameter(sqlCmd, Strtptno)
            AddParameter(sqlCmd, Endptno)
            AddParameter(sqlCmd, HttpContext.Current.Session("hoCode"))

            Checkdata = sqlCmd.ExecuteScalar()
            If Checkdata = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            sqlCmd.Dispose()
            sqlConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Checks a patient number's format against the hospital's numbering settings in VW_OPPARAM; no
    ''' patient table is looked up. Any exception, including one caused by a missing parameter row,
    ''' gives False.
    ''' </summary>
    Public Function CheckPatientIDValidity(ByVal PatientNo As String) As Boolean
        Dim appSet As New AppSettings
        Dim sqlConnection As OleDbConnection = New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim Criteria As Criteria
        Dim hoDt As HospitalDto
        Dim hoDal As HospitalDAL
        Dim sql As String = ""

        Dim strOPC_Char As String
        Dim strOPC_PSCharB, strOPC_PSCharE As String

        Dim strOPC_Pat_No_ING_Mode As String = ""

        Criteria = New Criteria
        hoDt = New HospitalDto()
        hoDal = New HospitalDAL()


        Try
            sqlConnection.ConnectionString = appSet.GetConnectionString()
            sqlConnection.Open()
            sqlCmd.Connection = sqlConnection
            ' The first hospital returned by HospitalDAL is read before the parameter query. If
            ' that list is empty, indexing it throws and the method returns False.
            hoDt = hoDal.GetHospital(Criteria)(0)
            sql = "select nvl(VW_OPPARAM.opc_char,'N') opc_char,VW_OPPARAM.opc_First,VW_OPPARAM.OPC_PTNOSTARTCHAR,nvl(VW_OPPARAM.OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE "
            sql = sql & "from VW_OPPARAM where MH_CODE=?"
            sqlCmd.CommandText = sql
            AddParameter(sqlCmd, HttpContext.Current.Session("HoCode"))
            Using reader As OleDbDataReader = sqlCmd.ExecuteReader()

                ' The return value of Read is not checked. If the hospital has no VW_OPPARAM row,
                ' the GetString call below throws and the catch returns False.
                reader.Read()

                strOPC_Char = reader.GetString(0).ToUpper
                ' When opc_char is 'Y', patient numbers carry characters. The generation mode,
                ' which defaults to 'D' through NVL, decides how the numeric part is found.
                If strOPC_Char.Trim = "Y" Then
                    strOPC_Pat_No_ING_Mode = reader.GetString(3).ToUpper()
                    If strOPC_Pat_No_ING_Mode.Trim = "A" Then
                        Dim _intval As Long
                        ' In mode 'A', the nine characters after the first must form a positive
                        ' number. For example, "A000001234" gives 1234 and passes. A number
                        ' shorter than ten characters makes Substring throw, which ends in False.
                        Dim tempPatID = PatientNo.Substring(1, 9)
                        If Long.TryParse(tempPatID, _intval) = True Then
                            If _intval > 0 Then
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        If reader.IsDBNull(1) Then
                            strOPC_PSCharB = ""
                        Else
                            strOPC_PSCharB = reader.GetString(1).ToUpper()
                        End If

                        If reader.IsDBNull(2) Then
                            strOPC_PSCharE = ""
                        Else
                            strOPC_PSCharE = reader.GetString(2).ToUpper()
                        End If

                        If PatientNo.StartsWith(strOPC_PSCharB) = True Then
                            Dim _intval As Long
                            ' Otherwise the configured starting characters from opc_First are
                            ' removed, and the remainder must parse as a positive Long. For
                            ' example, with prefix "H", "H00123" gives 123 and passes, while "H0"
                            ' gives 0 and fails. The prefix is uppercased, but PatientNo is
                            ' compared as given.
                            Dim tempPatID = PatientNo.Substring(strOPC_PSCharB.Length, PatientNo.Length - strOPC_PSCharB.Length)
                            If Long.TryParse(tempPatID, _intval) = True Then
                                If _intval > 0 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    End If
                ElseIf strOPC_Char.Trim = "N" Then
                    Dim _intval As Long
                    If Long.TryParse(PatientNo, _intval) = True Then
                        Return True
                    Else
                        Return False
                    End If

                End If
            End Using
            ' This is reached only when opc_char is neither 'Y' nor 'N' after trimming; in that
            ' case any patient number is accepted.
            Return True
        Catch ex As Exception
            ' Like the other methods, this catch logs the error before returning False.
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
End Class
