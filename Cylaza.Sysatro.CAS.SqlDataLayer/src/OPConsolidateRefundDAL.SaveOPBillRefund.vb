' Picks a master row from the list, then does all its work on one command that carries one
' transaction. When a mode is given, earlier attachments are released first. The OPBILLREFUNDMAST
' row is then cancelled, rewritten or inserted, and each listed receipt or bill is attached to it.
' Every statement commits or rolls back together, and any exception is written to the log file and
' gives False.
Partial Public Class OPConsolidateRefundDAL

    ''' <summary>
    ''' Saves a consolidated OP bill refund in one transaction. The list's first row (or the row
    ''' with DetailsType "M") is the refund itself (OPBILLREFUNDMAST, numbered by gen_REFUNDSLNO
    ''' and gen_opbillrefundno when new); each row naming a receipt or lab refund (RFC_SLNO, billtype
    ''' "OP" or "LB") is attached to it through ROC_SLNO of REFUNDRECEIPTMAST or REFUNDBILLMAST, as
    ''' LoadConsoleRefund and ConsolidatedRefundDetails read them. Mode "E" rewrites the refund and
    ''' its attachments; mode "C" cancels it and releases them; both are logged in APPLOG. False
    ''' after a logged failure.
    ''' </summary>
    Public Function SaveOPBillRefund(ByVal OPConsolidateRefundList As List(Of Cylaza.Sysatro.CAS.Core.OPConsolidateRefundDto), ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto, Optional ByVal mode As String = "") As Boolean
        ' ROC_SLNO is kept out of this list because it is the key. The insert binds it first and
        ' the update binds it last, so the value array must follow this exact order.
        Dim aCols() As String = {"RO_NO", "ROC_CACR", "ROD_DATE", "ROC_CANCEL", "RON_GROSS", "RON_DISCOUNT", "RON_NETAMT", "OPC_SLNO", "CN_CODE", "US_CODE", "ROC_FINYEAR", "RON_TOTDEDUCT",
            "RON_TOTCOPAYMENT", "RON_PTPAYABLE", "RON_CREDIT", "BL_CODE", "RON_CASH", "RON_CHEQUE", "RON_CARD", "ROC_CHQNO", "ROD_CHQDATE", "ROC_ACCNO", "ROC_BANKNAME", "ROC_CARDNO", "ROC_CARDNAME",
            "ROD_EXPDATE", "OPC_REMARKS", "MH_CODE", "RON_TOTTAX", "RON_SALETAXCH", "RON_SALETAXCR", "RON_COPAYDED_CREDIT", "ROC_COPAYDED_SPLIT", "RON_SALETAXCOPAYDED"}
        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        Dim objTransaction As OleDb.OleDbTransaction = Nothing
        Try
            ' Joining with "" lets a null DetailsType compare as empty. With rows [receipt, M] the
            ' second row is the master, and with no "M" row the first row is. An empty list throws
            ' here, is logged, and returns False.
            Dim oMast As Cylaza.Sysatro.CAS.Core.OPConsolidateRefundDto = OPConsolidateRefundList.FirstOrDefault(Function(r) r.DetailsType & "" = "M")
            If oMast Is Nothing Then oMast = OPConsolidateRefundList(0)
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction
            objCommand.Transaction = objTransaction
            With oMast
                ' This fills the caller's DTO before numbering, because gen_REFUNDSLNO takes
                ' MH_CODE.
                If .MH_CODE & "" = "" Then .MH_CODE = System.Web.HttpContext.Current.Session("HoCode") & ""
                ' Any non-empty mode first frees every receipt and bill pointing at this refund.
                ' An edit then re-attaches only the rows still in the list.
                If mode <> "" Then
                    For Each sTable As String In New String() {"REFUNDRECEIPTMAST", "REFUNDBILLMAST"}
                        OPBillDAL.OpBillSql(objCommand, "UPDATE " & sTable & " SET ROC_SLNO = NULL WHERE ROC_SLNO = ?", .ROC_SLNO).ExecuteNonQuery()
                    Next
                End If
                ' Cancelling only flags the row. Its attachments were released above, and none are
                ' re-attached.
                If mode = "C" Then
                    OPBillDAL.OpBillSql(objCommand, "UPDATE OPBILLREFUNDMAST SET ROC_CANCEL = 'Y' WHERE ROC_SLNO = ?", .ROC_SLNO).ExecuteNonQuery()
                Else
                    If mode = "E" Then
                        ' With aCols {"A","B"} this builds "UPDATE OPBILLREFUNDMAST SET A = ?, B =
                        ' ? WHERE ROC_SLNO = ?". ROC_SLNO is appended last to fill the final
                        ' placeholder.
                        OPBillDAL.OpBillSql(objCommand, "UPDATE OPBILLREFUNDMAST SET " & String.Join(" = ?, ", aCols) & " = ? WHERE ROC_SLNO = ?",
                                            OPBillDAL.DtoColumnValues(oMast, aCols).Concat(New Object() {.ROC_SLNO}).ToArray()).ExecuteNonQuery()
                    Else
                        ' Numbers are generated only when blank, inside the same transaction. A
                        ' null scalar joined with "" becomes "".
                        If .ROC_SLNO & "" = "" Then .ROC_SLNO = OPBillDAL.OpBillSql(objCommand, "Select gen_REFUNDSLNO(?,?) from dual", .ROC_FINYEAR, .MH_CODE).ExecuteScalar() & ""
                        If .RO_NO & "" = "" Then .RO_NO = OPBillDAL.OpBillSql(objCommand, "Select gen_opbillrefundno(?,?) from dual", .BL_CODE, .ROC_CACR).ExecuteScalar() & ""
                        If .ROD_DATE = Nothing Then .ROD_DATE = DateTime.Now
                        ' The SQL has aCols.Length + 1 placeholders, with ROC_SLNO first.
                        OPBillDAL.OpBillSql(objCommand, "INSERT INTO OPBILLREFUNDMAST (ROC_SLNO, " & String.Join(", ", aCols) & ") VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aCols.Length)) & ")",
                                            New Object() {.ROC_SLNO}.Concat(OPBillDAL.DtoColumnValues(oMast, aCols)).ToArray()).ExecuteNonQuery()
                    End If
                    ' The master row is visited too, but a row without RFC_SLNO is skipped. A
                    ' billtype of "LB" targets REFUNDBILLMAST, and any other value, blank
                    ' included, targets REFUNDRECEIPTMAST.
                    For Each oRow As Cylaza.Sysatro.CAS.Core.OPConsolidateRefundDto In OPConsolidateRefundList
                        If oRow.RFC_SLNO & "" = "" Then Continue For
                        OPBillDAL.OpBillSql(objCommand, "UPDATE " & IIf(oRow.billtype & "" = "LB", "REFUNDBILLMAST", "REFUNDRECEIPTMAST") & " SET ROC_SLNO = ? WHERE RFC_SLNO = ?",
                                            .ROC_SLNO, oRow.RFC_SLNO).ExecuteNonQuery()
                    Next
                End If
                ' Only edits and cancels are logged. The log insert shares the transaction, so it
                ' rolls back with the rest.
                If mode <> "" AndAlso _ApplogDTO IsNot Nothing Then OPBillDAL.InsertOpBillApplog(objCommand, _ApplogDTO)
            End With
            objTransaction.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if the failure came before BeginTransaction, for example
            ' on an empty list.
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
