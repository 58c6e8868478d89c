' Cancels a temporary goods-received note (GRN) inside one OleDb transaction. The joined master
' and detail rows are loaded first, and the cancel is refused with a message string if the first
' row shows stock already issued or quantities marked in purchase. Otherwise the master is flagged
' cancelled, the linked purchase order is reopened, each detail line returned by
' GetTemporaryGRNDetailsBySlNo is cancelled, PST_PROCESSDATE runs for the session's store, and an
' APPLOG audit row is written before commit. The method relies on the HttpContext session keys
' StoreCounter, HoCode and UserCode, and returns True on success or False after a rollback when
' any step throws.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.Sql
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security
Imports System.IO

Partial Public Class PharmacyStoreDAL

    Public Function CancelTemporaryGRN(ByVal Grcslno As String, ByVal cancelReason As String)

        ' AppSettings supplies the connection string, the version number, the client IP and the
        ' file logging used in the catch block.
        Dim ObjStr As New AppSettings
        Dim ItemUpdated As Integer = 0
        Dim result1 As Integer = 0
        Dim insCOUNT As Integer = 0
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim con As OleDbConnection = New OleDbConnection
        Dim sqlString As String = ""
        ' Holds the joined GRNMAST/GRNDETL rows, one per detail line; master values such as GR_NO
        ' and GRN_AMOUNT repeat on every row, so row 0 is read for them.
        Dim GrnDataTable As DataTable = New DataTable
        Dim Result As List(Of TempGRNMainData)
        Dim oledbTrans As OleDbTransaction
        Try
            con.ConnectionString = ObjStr.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Every command below shares this transaction, so the master, purchase order, detail
            ' and audit changes commit or roll back together.
            oledbTrans = con.BeginTransaction
            cmd.Transaction = oledbTrans

            sqlString = " SELECT GRNMAST.GRC_DELNO,GRNMAST.GRD_DELDATE,GRNMAST.GRN_AMOUNT,GRNMAST.GR_NO , "
            sqlString += "GRNDETL.ITC_FLAG,GRNDETL.GRN_MRKQTY,GRNDETL.GRN_MRKFREE,GRNDETL.grc_docno,GRNMAST.GRD_DATE "
            sqlString += "FROM GRNMAST,GRNDETL "
            sqlString += " WHERE GRNMAST.GRC_SLNO=GRNDETL.GRC_SLNO AND GRNMAST.GRC_SLNO=? "
            cmd.CommandText = sqlString
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(Grcslno, ""))
            Using odr As OleDbDataReader = cmd.ExecuteReader
                GrnDataTable.Load(odr)
            End Using

            If Not IsNothing(GrnDataTable) And GrnDataTable.Rows.Count > 0 Then
                ' Only row 0 is inspected, and an ITC_FLAG of "N" means stock was issued.
                ' Returning here leaves nothing written, because only the SELECT has run.
                If (GrnDataTable.Rows(0).Item("ITC_FLAG") = "N") Then
                    Return "Stock already issued. Cannot delete"
                End If

                ' Any positive marked quantity or marked free quantity on row 0 blocks the cancel.
                If (GrnDataTable.Rows(0)("GRN_MRKQTY") > 0 Or GrnDataTable.Rows(0)("GRN_MRKFREE") > 0) Then
                    Return "GRN already marked in Purchase, Cannot edit"
                End If

                sqlString = " UPDATE  GRNMAST    SET  GRC_CANCEL  = 'Y' WHERE  GRC_SLNO  = ? "
                cmd.CommandText = sqlString
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(Grcslno, ""))
                result1 = cmd.ExecuteNonQuery()
                ' grc_docno links to the purchase order serial; reopening it with POC_CLOSE = 'N'
                ' runs only when the first detail row carries a document number.
                If Not IsDBNull(GrnDataTable.Rows(0)("grc_docno")) Then
                    sqlString = " UPDATE  PORDMAST    SET  POC_CLOSE  = 'N' WHERE  POC_SLNO  = ? "
                    cmd.CommandText = sqlString
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", GrnDataTable.Rows(0)("grc_docno").ToString())
                    cmd.ExecuteNonQuery()
                End If
                ' The detail updates, process-date call and audit log run only when the master
                ' update touched at least one row. The commit at the end runs either way.
                If result1 > 0 Then

                    ' Trim throws if Grcslno is Nothing, which lands in the catch block and rolls
                    ' back.
                    Result = GetTemporaryGRNDetailsBySlNo(Grcslno.Trim)
                    For Each mainitem As TempGRNMainData In Result
                        With mainitem
                            For Each subitem As TempGRNDetailData In mainitem.ListGrnDetl
                                ' Each detail line is matched on item code, GRC_TYPE, GRN serial
                                ' and item serial. GRC_DOCNO is cleared, the line is marked
                                ' cancelled and ITC_FLAG is reset to 'Y', the value the
                                ' issued-stock check treats as not issued. insCOUNT is overwritten
                                ' on each pass.
                                sqlString = " UPDATE  GRNDETL    SET  GRC_DOCNO  = NULL, " & _
                                            " GRC_CANCEL  = 'Y', " & _
                                            " ITC_FLAG  = 'Y' " & _
                                            "WHERE      IT_CODE  = ? " & _
                                            "       AND  GRC_TYPE  = ? "

                                sqlString = sqlString & " AND  GRC_SLNO  = ? " & _
                                                        "       AND  ITC_SLNO  = ? "
                                cmd.CommandText = sqlString
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", If(mainitem.it_code, ""))
                                cmd.Parameters.AddWithValue("?", If(mainitem.GRC_TYPE, ""))
                                cmd.Parameters.AddWithValue("?", If(Grcslno, ""))
                                cmd.Parameters.AddWithValue("?", If(subitem.ITC_SLNO, ""))
                                insCOUNT = cmd.ExecuteNonQuery()

                            Next

                        End With
                    Next

                    Dim dbClass As ClassDbFunctions = New ClassDbFunctions
                    ' An anonymous PL/SQL block calls PST_PROCESSDATE with the database date and
                    ' the session's store counter.
                    sqlString = " BEGIN " & _
                                " PST_PROCESSDATE(Sysdate,?); " & _
                                "END; "
                    cmd.CommandText = sqlString
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("StoreCounter")))
                    cmd.ExecuteNonQuery()
                    Dim grno = GrnDataTable.Rows(0).Item("GR_NO")
                    Dim amount = GrnDataTable.Rows(0).Item("GRN_AMOUNT")
                    Dim delno = GrnDataTable.Rows(0).Item("GRC_DELNO")
                    ' Filters the store table on ST_CODE equal to the session store counter and
                    ' takes PSC_DESC from the first match. If nothing matches, indexing (0) throws
                    ' and the transaction rolls back.
                    Dim store = GetStore(HttpContext.Current.Session("HoCode"), "", "", "").Select("[ST_CODE]='" & HttpContext.Current.Session("StoreCounter") & "'")(0).Item("PSC_DESC")
                    Dim datePB = GrnDataTable.Rows(0).Item("GRD_DELDATE")
                    ' For example, delivery number D12, store Main and amount 500 give "( DEL#D12)
                    ' ( DELDATE<date>) ( Main )500".
                    Dim strAfter = "( DEL#" & delno & ") ( DELDATE" & datePB & ") ( " & store & " )" & amount
                    ' The eleven ? placeholders are positional, so the parameters below must be
                    ' added in exactly the column order of APC_DOCNO through apc_osuser.
                    ' apc_modulefrom is built into the text from the version number rather than
                    ' passed as a parameter.
                    sqlString = " INSERT INTO APPLOG (APC_MODULE, " & _
                                "                    APD_DATE, " & _
                                "                    APC_DOCNO, " & _
                                "                    APD_DOCDATE, " & _
                                "                    APC_TYPE, " & _
                                "                    APC_BEFORE, " & _
                                "                    APC_ACTION, " & _
                                "                    APC_AFTER, " & _
                                "                    PT_NO, " & _
                                "                    US_CODE, " & _
                                "                    APC_REASON, " & _
                                "                    CREATED_US_CODE, " & _
                                "                    apc_mhcode, " & _
                                "                    apc_machine, " & _
                                "                    apc_osuser, " & _
                                "                    apc_modulefrom) " & _
                                "     VALUES ('PS', " & _
                                "             SYSDATE, " & _
                                "             ?, " & _
                                "             TO_DATE(?,'dd/MM/yyyy'), " & _
                                "             'GRN', " & _
                                "             ?, " & _
                                "             'C', " & _
                                "             ?, " & _
                                "             ?, " & _
                                "             ?, " & _
                                "             ?, " & _
                                "             ?, " & _
                                "             ?, " & _
                                "             ?, " & _
                                "             ?, " & _
                                "               'Store Ver. " & ObjStr.GetVersionNumber().ToString & "'" & _
                                "               )"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", Convert.ToString(grno))
                    ' The date is formatted dd/MM/yyyy to match the TO_DATE mask in the statement.
                    cmd.Parameters.AddWithValue("?", If(New ClassDbFunctions().GetDateString(datePB, "dd/MM/yyyy"), ""))
                    ' The same summary string fills both APC_BEFORE and APC_AFTER.
                    cmd.Parameters.AddWithValue("?", Convert.ToString(strAfter))
                    cmd.Parameters.AddWithValue("?", Convert.ToString(strAfter))
                    ' PT_NO receives the GR number.
                    cmd.Parameters.AddWithValue("?", Convert.ToString(grno))
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    ' The reason is added as an explicitly typed VarChar parameter. Its empty name
                    ' does not matter, because OleDb binds by position.
                    Dim reasonTextParam = New OleDbParameter("", OleDbType.VarChar)
                    reasonTextParam.Value = If(cancelReason, "")
                    cmd.Parameters.Add(reasonTextParam)
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    cmd.Parameters.AddWithValue("?", If(ObjStr.GetClientIPAddress(), ""))
                    cmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                    cmd.CommandText = sqlString
                    cmd.ExecuteNonQuery()
                End If
                ' Commits every change made above. This line is also reached when the master
                ' update affected no rows, and the method then returns True.
                oledbTrans.Commit()
                con.Close()
                Return True
            End If

        Catch ex As Exception
            ' Undoes every uncommitted change from the SELECT onward before the error is logged.
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            ' Writes the class name, method name, exception message and request URL to the text
            ' log. HttpContext.Current must be available here as well.
            ObjStr.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on every exit, including the early message returns, so the command and
            ' connection are always released.
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function

End Class
