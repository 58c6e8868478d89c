' Reads and writes radiology data through OLE DB as part of the partial RadiologyDAL class: it
' covers scan counts or billed totals per procedure, resetting a booking's arrival, result locks,
' medication lookups and deleting attachment rows. Each public method opens its own connection
' from AppSettings and binds values as positional "?" parameters, so the order of AddWithValue
' calls must match the order of the placeholders in the SQL. The three writing methods run in one
' transaction that commits on success and rolls back on an exception. Exceptions inside the Try
' blocks are logged through SaveTextToFile and come back as Nothing, False or -1 rather than being
' rethrown. Locks written by SaveUpdateResultLock are read back by CheckResultBlockedOrNot, which
' counts only uncancelled locks logged in the last two minutes as blocking.
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data
Imports System.Web.HttpContext

Partial Public Class RadiologyDAL


#Region "Scanned Details"
    ''' <summary>
    ''' Returns a one-column table (CNT) for one procedure at one hospital, counting only scans
    ''' whose SCAN_ENTERED is 'Y'. CostCnt chooses a row count ("Count") or a billed amount
    ''' ("Cost"), and Type chooses the date window. Because the inner query groups by procedure, a
    ''' match gives one row and no match gives an empty table, not a zero.
    ''' </summary>
    Public Function GetProcedureCount(ByVal MhCode As String, ByVal dFDate As Date, ByVal Type As String, ByVal PdCode As String, ByVal CostCnt As String) As DataTable

        Dim ClsAppSettings As New AppSettings
        Dim hsptCalDbCon As New OleDbConnection
        Dim hsptCalDbCmd As New OleDbCommand
        Dim otbli As New DataTable
        Dim sQuery As String = ""

        Try
            With hsptCalDbCon
                ' Unlike the other methods, this one opens the connection inside the Try, so a
                ' failed open is logged and returns Nothing instead of reaching the caller.
                .ConnectionString = ClsAppSettings.GetConnectionString()
                .Open()
            End With
            With hsptCalDbCmd
                .Connection = hsptCalDbCon
            End With

            ' Db is used only to turn dates into text for the TO_DATE literals. The values are not
            ' parameters, so GetDateString must produce the dd/MM/yyyy layout that the mask
            ' expects.
            Dim Db As New ClassDbFunctions
            If CostCnt = "Count" Then
                ' "W" bounds the query to the single day dFDate, from 00:00:00 through 23:59:59.
                If Type = "W" Then
                    sQuery = " SELECT CNT "
                    sQuery = sQuery & "  FROM (  SELECT SCANRESULT.PD_CODE, "
                    sQuery = sQuery & "                 PRODESCRIPTION.PDC_DESC PRONAME, "
                    sQuery = sQuery & "                 COUNT (SCANRESULT.PD_CODE) CNT "
                    sQuery = sQuery & "            FROM SCANRESULT, BILLMAST, PRODESCRIPTION "
                    sQuery = sQuery & "           WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    ' The lower bound is midnight at the start of dFDate. The upper bound in the
                    ' next line appends 23:59:59, so scans at any time on that day are included.
                    sQuery = sQuery & "                 AND SCAN_DATE >= TO_DATE ('" & Db.GetDateString(dFDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                    sQuery = sQuery & "                 AND SCAN_DATE <= TO_DATE ('" & Db.GetDateString(dFDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = ? "
                    sQuery = sQuery & "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    sQuery = sQuery & "                 AND SRC_MHCODE = ? "
                    sQuery = sQuery & "        GROUP BY SCANRESULT.PD_CODE, PDC_DESC) "
                ElseIf Type = "M" Then
                    sQuery = " SELECT CNT "
                    sQuery = sQuery & "  FROM (  SELECT SCANRESULT.PD_CODE, "
                    sQuery = sQuery & "                 PRODESCRIPTION.PDC_DESC PRONAME, "
                    sQuery = sQuery & "                 COUNT (SCANRESULT.PD_CODE) CNT "
                    sQuery = sQuery & "            FROM SCANRESULT, BILLMAST, PRODESCRIPTION "
                    sQuery = sQuery & "           WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    sQuery = sQuery & "                 AND SCAN_DATE >= TO_DATE ('" & Db.GetDateString(dFDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                    sQuery = sQuery & "                 AND SCAN_DATE <= TO_DATE ('" & Db.GetDateString(dFDate.AddDays(7), "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = ? "
                    sQuery = sQuery & "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    sQuery = sQuery & "                 AND SRC_MHCODE = ? "
                    sQuery = sQuery & "        GROUP BY SCANRESULT.PD_CODE, PDC_DESC) "
                End If
            ElseIf CostCnt = "Cost" Then
                If Type = "W" Then
                    ' The Cost variants join BILLDETL on both bill number and procedure code and
                    ' sum PDN_QTY * PDN_RATE. For example, a detail row with quantity 2 at rate
                    ' 150 adds 300 to CNT.
                    sQuery = " SELECT CNT "
                    sQuery = sQuery & "  FROM (  SELECT SCANRESULT.PD_CODE, "
                    sQuery = sQuery & "                 PRODESCRIPTION.PDC_DESC PRONAME, "
                    sQuery = sQuery & "                 SUM(BILLDETL.PDN_QTY * BILLDETL.PDN_RATE) CNT "
                    sQuery = sQuery & "            FROM SCANRESULT, BILLMAST, PRODESCRIPTION, "
                    sQuery = sQuery & "                 BILLDETL "
                    sQuery = sQuery & "           WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    sQuery = sQuery & "                 AND SCANRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
                    sQuery = sQuery & "                 AND SCAN_DATE >= TO_DATE ('" & Db.GetDateString(dFDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                    sQuery = sQuery & "                 AND SCAN_DATE <= TO_DATE ('" & Db.GetDateString(dFDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = ? "
                    sQuery = sQuery & "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    sQuery = sQuery & "                 AND SRC_MHCODE = ? "
                    sQuery = sQuery & "        GROUP BY SCANRESULT.PD_CODE, PDC_DESC) "
                ElseIf Type = "M" Then
                    sQuery = " SELECT CNT "
                    sQuery = sQuery & "  FROM (  SELECT SCANRESULT.PD_CODE, "
                    sQuery = sQuery & "                 PRODESCRIPTION.PDC_DESC PRONAME, "
                    sQuery = sQuery & "                 SUM(BILLDETL.PDN_QTY * BILLDETL.PDN_RATE) CNT "
                    sQuery = sQuery & "            FROM SCANRESULT, BILLMAST, PRODESCRIPTION, "
                    sQuery = sQuery & "                 BILLDETL "
                    sQuery = sQuery & "           WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    sQuery = sQuery & "                 AND SCANRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
                    sQuery = sQuery & "                 AND SCAN_DATE >= TO_DATE ('" & Db.GetDateString(dFDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                    sQuery = sQuery & "                 AND SCAN_DATE <= TO_DATE ('" & Db.GetDateString(dFDate.AddDays(7), "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    sQuery = sQuery & "                 AND SCANRESULT.PD_CODE = ? "
                    sQuery = sQuery & "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    sQuery = sQuery & "                 AND SRC_MHCODE = ? "
                    sQuery = sQuery & "        GROUP BY SCANRESULT.PD_CODE, PDC_DESC) "
                End If
            End If
            ' A Type other than "W"/"M" or a CostCnt other than "Count"/"Cost" leaves sQuery
            ' empty, so executing it raises an exception and the method returns Nothing.
            hsptCalDbCmd.CommandText = sQuery
            ' PdCode is bound before MhCode because PD_CODE = ? comes before SRC_MHCODE = ? in
            ' every variant. Nothing is passed as an empty string.
            hsptCalDbCmd.Parameters.AddWithValue("?", If(PdCode, ""))
            hsptCalDbCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Using Reader As OleDbDataReader = hsptCalDbCmd.ExecuteReader()
                otbli.Load(Reader)
            End Using
            hsptCalDbCon.Close()
            Return otbli

        Catch ex As Exception
            ' Logs the class name, method name, exception message and current request URL, then
            ' signals failure to the caller with Nothing.
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            hsptCalDbCon.Close()
            hsptCalDbCmd.Dispose()
            hsptCalDbCon.Dispose()
            ClsAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets a radiology booking to its un-arrived state and returns True after commit or False
    ''' after rollback. No return type is declared, so callers receive the Boolean as an Object.
    ''' </summary>
    Public Function UnMarkArrival(ByVal RadDto As RadiologyDTO)
        Dim ClsAppSettings As New AppSettings
        Dim hsptCalDbCon As New OleDbConnection
        Dim hsptCalDbCmd As New OleDbCommand
        Dim sQuery As String = ""
        Dim strbkSlNo As String = ""
        Dim hsptCalDbTrnx As OleDbTransaction
        ' The connection is opened and the transaction started before the Try, so a failure at
        ' either step reaches the caller as an exception instead of False.
        hsptCalDbCon.ConnectionString = ClsAppSettings.GetConnectionString()
        hsptCalDbCon.Open()
        hsptCalDbCmd.Connection = hsptCalDbCon
        hsptCalDbTrnx = hsptCalDbCon.BeginTransaction()
        hsptCalDbCmd.Transaction = hsptCalDbTrnx
        Try
            With RadDto
                ' Clears the arrival mark, status, linked bill number and count, and arrival time,
                ' and sets EMERGENCY_MARK to 'N' rather than NULL. The single WHERE on BK_SLNO
                ' limits the change to that booking; an unmatched number updates nothing and still
                ' returns True.
                sQuery = "UPDATE RADIOLOGYBOOKING SET "
                sQuery = sQuery & " PTC_MARK = NULL, "
                sQuery = sQuery & " BOOK_STATUS = NULL, "
                sQuery = sQuery & " BMC_SLNO = NULL, "
                sQuery = sQuery & " ARRIVED_TIME = NULL, "
                sQuery = sQuery & " BMC_CNT = NULL, "
                sQuery = sQuery & " EMERGENCY_MARK='N' "
                sQuery = sQuery & " WHERE BK_SLNO=?"
            End With
            hsptCalDbCmd.CommandText = sQuery
            hsptCalDbCmd.Parameters.AddWithValue("?", RadDto.BK_SlNo)
            hsptCalDbCmd.ExecuteNonQuery()
            hsptCalDbTrnx.Commit()
            hsptCalDbCon.Close()
            Return True
        Catch ex As Exception
            hsptCalDbTrnx.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            hsptCalDbCmd.Dispose()
            hsptCalDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears result locks for several procedures in one call. PdCode, bmcSlno and BmcCnt
    ''' are comma-separated lists read in parallel by position. All items share one transaction, so
    ''' one failing item rolls back every earlier item and the method returns False.
    ''' </summary>
    Public Function SaveUpdateResultLock(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String, ByVal UsCode As String, ByVal CanStatus As Char) As Boolean
        Dim ClsAppSettings As New AppSettings
        Dim sQuery As String = ""
        Dim otbli As New DataTable
        Dim hsptCalDbCmd As New OleDbCommand
        Dim hsptCalDbCon As New OleDbConnection
        Dim hsptCalDbTrnx As OleDbTransaction
        hsptCalDbCon.ConnectionString = ClsAppSettings.GetConnectionString()
        hsptCalDbCon.Open()
        hsptCalDbCmd.Connection = hsptCalDbCon
        hsptCalDbTrnx = hsptCalDbCon.BeginTransaction()
        hsptCalDbCmd.Transaction = hsptCalDbTrnx
        Try

            ' Only ItCodes drives the loop. arrB and arrBS must have at least as many entries,
            ' otherwise the index error rolls back the whole call.
            Dim ItCodes() As String = PdCode.Split(",")
            Dim arrB() As String = BmcCnt.Split(",")
            Dim arrBS() As String = bmcSlno.Split(",")

            For i As Integer = 0 To ItCodes.Length - 1
                ' A bill number may be given in its converted form. If BILLMAST has a row whose
                ' BMC_CONVSLNO equals it, that row's BMC_SLNO replaces the value for every later
                ' statement in this iteration.
                sQuery = "select bmc_slno from billmast where BMC_CONVSLNO =?"
                hsptCalDbCmd.CommandText = sQuery
                hsptCalDbCmd.Parameters.Clear()
                hsptCalDbCmd.Parameters.AddWithValue("?", arrBS(i))
                ' Concatenating with "" turns Nothing (no row) and DBNull into an empty string, so
                ' the comparison below is reached safely when no conversion exists.
                Dim nobmcslno As Object = hsptCalDbCmd.ExecuteScalar() & ""
                If nobmcslno <> "" Then
                    arrBS(i) = nobmcslno
                End If
                Dim rlCancelledCount As Integer
                ' CanStatus "N" means take a new lock: any active lock for the same bill, count
                ' and procedure is cancelled first, so at most one 'N' row stays per key. Any
                ' other value only cancels.
                If CanStatus = "N" Then
                    rlCancelledCount = 0
                    sQuery = " Select count(*) from RADIOLOGYRESULTLOCK where BMC_SLNO=?" & " and BMC_CNT=? and PD_CODE=? and RLC_CANCELLED='N'"
                    hsptCalDbCmd.CommandText = sQuery
                    hsptCalDbCmd.Parameters.Clear()
                    hsptCalDbCmd.Parameters.AddWithValue("?", arrBS(i))
                    hsptCalDbCmd.Parameters.AddWithValue("?", arrB(i))
                    hsptCalDbCmd.Parameters.AddWithValue("?", ItCodes(i))
                    ' The count only decides whether the cancelling UPDATE runs. The UPDATE on its
                    ' own would affect zero rows when the count is 0.
                    rlCancelledCount = hsptCalDbCmd.ExecuteScalar()
                    If rlCancelledCount > 0 Then
                        sQuery = "update RADIOLOGYRESULTLOCK set RLC_CANCELLED='Y' where BMC_SLNO=? " & " and BMC_CNT=? and PD_CODE=? and RLC_CANCELLED='N'"
                        hsptCalDbCmd.CommandText = sQuery
                        hsptCalDbCmd.Parameters.Clear()
                        hsptCalDbCmd.Parameters.AddWithValue("?", arrBS(i))
                        hsptCalDbCmd.Parameters.AddWithValue("?", arrB(i))
                        hsptCalDbCmd.Parameters.AddWithValue("?", ItCodes(i))
                        hsptCalDbCmd.ExecuteNonQuery()
                    End If
                    ' The new lock is stamped with the database's SYSDATE. CheckResultBlockedOrNot
                    ' compares this time against the last two minutes, so a lock stops blocking
                    ' two minutes after it is written unless it is written again.
                    sQuery = "               INSERT INTO RADIOLOGYRESULTLOCK (BMC_SLNO,"
                    sQuery = sQuery & "                                BMC_CNT,"
                    sQuery = sQuery & "                                PD_CODE,"
                    sQuery = sQuery & "                                US_CODE,"
                    sQuery = sQuery & "                                RLD_LOGDATE,"
                    sQuery = sQuery & "                                RLC_MACHINE,"
                    sQuery = sQuery & "                                RLC_CANCELLED)"
                    sQuery = sQuery & "    VALUES (?,"
                    sQuery = sQuery & "                ?,"
                    sQuery = sQuery & "                ?,"
                    sQuery = sQuery & "                ?,"
                    sQuery = sQuery & "            SYSDATE,"
                    sQuery = sQuery & "            ?,"
                    sQuery = sQuery & "                ?)"
                    hsptCalDbCmd.CommandText = sQuery
                    hsptCalDbCmd.Parameters.Clear()
                    hsptCalDbCmd.Parameters.AddWithValue("?", arrBS(i))
                    hsptCalDbCmd.Parameters.AddWithValue("?", arrB(i))
                    hsptCalDbCmd.Parameters.AddWithValue("?", ItCodes(i))
                    ' The user code is trimmed before storing. The USERS join in
                    ' CheckResultBlockedOrNot then matches on this exact value.
                    hsptCalDbCmd.Parameters.AddWithValue("?", UsCode.Trim)
                    ' The requesting machine's address is stored for display by
                    ' CheckResultBlockedOrNot. Nothing becomes an empty string.
                    hsptCalDbCmd.Parameters.AddWithValue("?", If(ClsAppSettings.GetClientIPAddress(), ""))
                    ' In this branch CanStatus is "N", so the inserted row is always an active
                    ' lock.
                    hsptCalDbCmd.Parameters.AddWithValue("?", CStr(CanStatus))
                    hsptCalDbCmd.ExecuteNonQuery()
                Else
                    ' For a cancel request, every active lock on the key is marked 'Y' and no new
                    ' row is written.
                    sQuery = "update RADIOLOGYRESULTLOCK set RLC_CANCELLED='Y' where BMC_SLNO=? " & " and BMC_CNT=? and PD_CODE=? and RLC_CANCELLED='N'"
                    hsptCalDbCmd.CommandText = sQuery
                    hsptCalDbCmd.Parameters.Clear()
                    hsptCalDbCmd.Parameters.AddWithValue("?", arrBS(i))
                    hsptCalDbCmd.Parameters.AddWithValue("?", arrB(i))
                    hsptCalDbCmd.Parameters.AddWithValue("?", ItCodes(i))
                    hsptCalDbCmd.ExecuteNonQuery()
                End If
            Next
            ' Commit happens once after all items, making the whole list succeed or fail together.
            hsptCalDbTrnx.Commit()
            hsptCalDbCon.Close()
            Return True
        Catch ex As Exception
            hsptCalDbTrnx.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            hsptCalDbCmd.Dispose()
            hsptCalDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the user name, user code and machine of active locks on the given bills, counts and
    ''' procedures. An empty table means nothing is locked. Each argument may hold several values
    ''' separated by the three characters quote-comma-quote, which AddInParameters splits.
    ''' </summary>
    Public Function CheckResultBlockedOrNot(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim sQuery As String = ""
        Dim otbli As New DataTable
        Dim hsptCalDbCmd As New OleDbCommand
        Dim hsptCalDbCon As New OleDbConnection
        Dim hsptCalDbTrnx As OleDbTransaction = Nothing
        hsptCalDbCon.ConnectionString = ClsAppSettings.GetConnectionString()
        hsptCalDbCon.Open()
        hsptCalDbCmd.Connection = hsptCalDbCon

        Try
            Dim i As Integer = 0
            ' Looks up bills whose converted number is in the list, so locks stored under the
            ' bill's own number are also found.
            sQuery = "select bmc_slno from billmast where BMC_CONVSLNO in (" & AddInParameters(hsptCalDbCmd, bmcSlno.Trim()) & ")"
            hsptCalDbCmd.CommandText = sQuery
            ' ExecuteScalar reads only the first row's first column, so at most one bill number is
            ' added even if several converted numbers match.
            Dim nobmcslno As Object = hsptCalDbCmd.ExecuteScalar() & ""
            If nobmcslno <> "" Then
                ' The separator is added only when bmcSlno already has content. This keeps the
                ' list in the quote-comma-quote form, so "B1" plus "B9" becomes "B1','B9" and
                ' AddInParameters binds two values.
                If bmcSlno <> "" Then
                    bmcSlno = bmcSlno + "','"
                End If
                bmcSlno = bmcSlno & nobmcslno
            End If

            ' The parameters from the lookup must be removed, otherwise they would be bound
            ' positionally ahead of the new placeholders.
            hsptCalDbCmd.Parameters.Clear()
            sQuery = "      Select USC_NAME,users.US_CODE,RADIOLOGYRESULTLOCK.RLC_MACHINE "
            sQuery = sQuery & "      FROM users, RADIOLOGYRESULTLOCK"
            sQuery = sQuery & "     WHERE     USERS.US_CODE = RADIOLOGYRESULTLOCK.US_CODE"
            ' String concatenation runs left to right, so the bill, count and procedure parameters
            ' are appended in the same order as their placeholders appear.
            sQuery = sQuery & "           AND RADIOLOGYRESULTLOCK.BMC_SLNO in (" & AddInParameters(hsptCalDbCmd, bmcSlno.Trim()) & ")"
            sQuery = sQuery & "           AND BMC_CNT in (" & AddInParameters(hsptCalDbCmd, BmcCnt.Trim()) & ")"
            sQuery = sQuery & "           AND RADIOLOGYRESULTLOCK.PD_CODE in (" & AddInParameters(hsptCalDbCmd, PdCode.Trim()) & ")"
            ' 2/1440 of a day is two minutes, so a lock logged three minutes ago is ignored even
            ' though RLC_CANCELLED is still 'N'.
            sQuery = sQuery & "           AND RADIOLOGYRESULTLOCK.RLC_CANCELLED = 'N' AND RADIOLOGYRESULTLOCK.RLD_LOGDATE>=(SYSDATE - 2/1440)"

            hsptCalDbCmd.CommandText = sQuery

            Using Reader As OleDbDataReader = hsptCalDbCmd.ExecuteReader()
                otbli.Load(Reader)
            End Using

            hsptCalDbCon.Close()
            Return otbli
        Catch ex As Exception
            If hsptCalDbTrnx IsNot Nothing Then hsptCalDbTrnx.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            hsptCalDbCmd.Dispose()
            hsptCalDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one positional parameter to Cmd for each value and returns the matching placeholder
    ''' text for an IN clause. Because it appends to the command's existing parameters, calls must
    ''' follow the order of the placeholders in the final SQL.
    ''' </summary>
    Private Function AddInParameters(ByVal Cmd As OleDbCommand, ByVal Values As String) As String
        ' Splits on quote-comma-quote, not on a plain comma: "A','B" gives two items, and "A,B"
        ' gives the single item "A,B". An empty string still yields one empty item, which returns
        ' "?".
        Dim Items() As String = Values.Split(New String() {"','"}, StringSplitOptions.None)
        Dim Marks(Items.Length - 1) As String
        For k As Integer = 0 To Items.Length - 1
            Marks(k) = "?"
            Cmd.Parameters.AddWithValue("?", Items(k))
        Next
        Return String.Join(",", Marks)
    End Function
#End Region

#Region "Radiology Medication"

    ''' <summary>
    ''' Returns up to 50 distinct medicines (code and name) billed to one patient under one doctor
    ''' on uncancelled pharmacy bills. The bills must fall inside a look-back window set per
    ''' hospital, and the medicine's name or code must contain sFilter.
    ''' </summary>
    Public Function GetMedicinesForPatients(ByVal MhCode As String, ByVal DoCode As String, ByVal Ptno As String, ByVal sFilter As String) As DataTable

        Dim ClsAppSettings As New AppSettings
        Dim hsptCalDbCon As New OleDbConnection
        Dim hsptCalDbCmd As New OleDbCommand
        Dim otbli As New DataTable
        Dim sQuery As String = ""
        Dim dbTrx As OleDbTransaction = Nothing

        hsptCalDbCon.ConnectionString = ClsAppSettings.GetConnectionString()
        hsptCalDbCon.Open()
        hsptCalDbCmd.Connection = hsptCalDbCon

        Try
            Dim i As Integer = 0
            sQuery = "   SELECT DISTINCT MEDDESC.IT_CODE ITEMCODE, MEDDESC.ITC_DESC ITEMNAME "
            sQuery = sQuery & "    FROM MEDDESC, PBILLMAST, PBILLDETL "
            sQuery = sQuery & "   WHERE     PBILLMAST.BMC_SLNO = PBILLDETL.BMC_SLNO "
            sQuery = sQuery & "         AND PBILLDETL.IT_CODE = MEDDESC.IT_CODE "
            sQuery = sQuery & "         AND NVL (PBILLMAST.BMC_CANCEL, 'N') = 'N' "
            sQuery = sQuery & "         AND PBILLMAST.PT_NO = ? "
            sQuery = sQuery & "         AND PBILLMAST.DO_CODE = ? "
            ' The window starts at midnight MHN_RADQUERYBACKDAYS days ago and ends before midnight
            ' tonight. With a setting of 3, bills from three days ago through today qualify. If
            ' the hospital code matches no row, the subtraction yields NULL and no bills qualify.
            sQuery = sQuery & "         AND PBILLMAST.BMD_DATE >= "
            sQuery = sQuery & "                TRUNC (SYSDATE "
            sQuery = sQuery & "                       - (SELECT MULTIHOSPITAL.MHN_RADQUERYBACKDAYS "
            sQuery = sQuery & "                            FROM MULTIHOSPITAL "
            sQuery = sQuery & "                           WHERE MH_CODE = ?)) "
            sQuery = sQuery & "         AND PBILLMAST.BMD_DATE < TRUNC (SYSDATE)+1 "
            ' The name and code are uppercased but the filter is not, so a filter given in
            ' lowercase letters will not match. An empty filter leaves '%%' and matches every
            ' item.
            sQuery = sQuery & "         AND (UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' OR UPPER(MEDDESC.IT_CODE) LIKE '%' || ? || '%') "
            sQuery = sQuery & "ORDER BY MEDDESC.ITC_DESC "
            ' ROWNUM is applied outside the ordered subquery, so the 50 rows kept are the first 50
            ' by description, not an arbitrary 50.
            sQuery = "SELECT * FROM (" & sQuery & ") WHERE ROWNUM <= 50"
            hsptCalDbCmd.CommandText = sQuery
            ' The bind order (patient, doctor, hospital, filter, filter) follows the five
            ' placeholders from top to bottom. The filter is bound twice because it is used for
            ' both the name and the code comparison.
            hsptCalDbCmd.Parameters.AddWithValue("?", If(Ptno, ""))
            hsptCalDbCmd.Parameters.AddWithValue("?", If(DoCode, ""))
            hsptCalDbCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            hsptCalDbCmd.Parameters.AddWithValue("?", If(sFilter, ""))
            hsptCalDbCmd.Parameters.AddWithValue("?", If(sFilter, ""))

            Using Reader As OleDbDataReader = hsptCalDbCmd.ExecuteReader()
                otbli.Load(Reader)
            End Using

            hsptCalDbCon.Close()
            Return otbli

        Catch ex As Exception
            If dbTrx IsNot Nothing Then dbTrx.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            hsptCalDbCmd.Dispose()
            hsptCalDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the medications recorded against one or more bills, with the item name from MEDDESC.
    ''' Several bill numbers can be passed in the quote-comma-quote form that AddInParameters
    ''' splits.
    ''' </summary>
    Public Function GetRadiologyMedicineDetails(ByVal bmcslno As String) As DataTable

        Dim ClsAppSettings As New AppSettings
        Dim hsptCalDbCon As New OleDbConnection
        Dim hsptCalDbCmd As New OleDbCommand
        Dim otbli As New DataTable
        Dim sQuery As String = ""
        Dim dbTrx As OleDbTransaction = Nothing

        hsptCalDbCon.ConnectionString = ClsAppSettings.GetConnectionString()
        hsptCalDbCon.Open()
        hsptCalDbCmd.Connection = hsptCalDbCon

        Try
            Dim i As Integer = 0
            ' SAVED is fixed at 1 and REMOVED at 0 on every row, so each row returned from here
            ' starts marked as saved and not removed.
            sQuery = "   SELECT RMN_SLNO,RADIOLOGY_MEDICATION.IT_CODE ItemCode,MEDDESC.ITC_DESC ItemName,RMC_REMARKS ItemRemarks,RMC_MEDGIVEN ITChecked,BMC_SLNO,1 SAVED,0 REMOVED "
            sQuery = sQuery & "    FROM RADIOLOGY_MEDICATION,MEDDESC "
            sQuery = sQuery & "   WHERE  RADIOLOGY_MEDICATION.IT_CODE = MEDDESC.IT_CODE "
            ' A Nothing argument becomes an empty string, which binds a single empty value and
            ' returns no rows from a plain IN comparison.
            sQuery = sQuery & "   AND   RADIOLOGY_MEDICATION.BMC_SLNO in (" & AddInParameters(hsptCalDbCmd, If(bmcslno, "")) & ") "
            hsptCalDbCmd.CommandText = sQuery

            Using Reader As OleDbDataReader = hsptCalDbCmd.ExecuteReader()
                otbli.Load(Reader)
            End Using

            hsptCalDbCon.Close()
            Return otbli
        Catch ex As Exception
            If dbTrx IsNot Nothing Then dbTrx.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            hsptCalDbCmd.Dispose()
            hsptCalDbCon.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Deletes the attachment rows that match the patient, bill, procedure and file name together.
    ''' It returns the number of rows removed (0 if none matched) after commit, or -1 after rollback
    ''' on failure.
    ''' </summary>
    Public Function DeleteImage(ByVal ptno As String, ByVal bmcslno As String, ByVal pdcode As String, ByVal imageName As String) As Integer

        Dim strCon As New AppSettings
        Dim objCountDataTable As New DataTable
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dbTrx As OleDbTransaction
        Dim sqlQuery As String = ""

        Con.ConnectionString = strCon.GetConnectionString()

        Con.Open()
        Cmd.Connection = Con
        dbTrx = Con.BeginTransaction()
        Cmd.Transaction = dbTrx

        Try

            ' All four keys are required, so only the one named file for that procedure and bill
            ' is removed, not every attachment on the bill.
            sqlQuery = " DELETE FROM RADIOLOGYATTACHMENTS WHERE "
            sqlQuery = sqlQuery & " PT_NO=? AND BMC_SLNO=? AND "
            sqlQuery = sqlQuery & " PD_CODE=? AND RAC_FILENAME=?"

            Cmd.CommandText = sqlQuery
            ' Nothing arguments are bound as empty strings; against Oracle these compare as NULL,
            ' so such a call deletes nothing and returns 0.
            Cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            Cmd.Parameters.AddWithValue("?", If(pdcode, ""))
            Cmd.Parameters.AddWithValue("?", If(imageName, ""))
            Dim count As Integer = Cmd.ExecuteNonQuery()

            dbTrx.Commit()
            Con.Close()

            Return count

        Catch ex As Exception
            dbTrx.Rollback()
            strCon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' -1 lets callers tell a failed delete apart from a successful delete that matched no
            ' rows, which returns 0.
            Return -1
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

End Class
