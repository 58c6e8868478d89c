' Builds one Oracle query that turns each IP credit bill in the date range into balanced ledger
' rows, runs it and returns the rows as a table. The query has four UNION ALL branches, one for
' each row kind, and each branch reuses the same bill filter. The command binds the three filter
' values once for each branch. The outer query drops zero rows, sums per bill and account, and
' orders each bill's rows together.
Imports System.Data.OleDb
Partial Public Class FAInterfaceDAL
    ''' <summary>
    ''' Bill-to-bill rows of the IP credit bills (DISBILLMAST, DMC_CACR 'R', not cancelled) of
    ''' hospital MhCode dated dFromDate through dToDate inclusive, in the columns of
    ''' GetOPCreditBilltoBill: the customer's share is debited to the customer's ledger account
    ''' (CUSTOMERMARK, 'CREDIT' when unmapped), cash received on the bill (IPRECEIPT) to the
    ''' TALLY_CASH account and the adjusted advance to TALLY_ADVANCE; the bill's net amount is
    ''' credited to the TALLY_IPBILLING account ('IP BILLING' when unmapped). Nothing on failure.
    ''' </summary>
    Public Function GetIPCreditBilltoBill(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As DataTable
        Dim oDBConsro As New AppSettings
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim sSQL As String = ""
        Dim oDTIPBillNo As New DataTable
        Try
            oConn.ConnectionString = oDBConsro.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Scalar subquery template, where {0} is the TSC_PARAMID. The outer join leaves
            ' CACC_DESC null when the setting has no account, and the NVL around each use then
            ' supplies the fallback name.
            Dim sAccount As String = "(SELECT ACC_ACCOUNTS.CACC_DESC FROM TALLYGENSETTINGS, ACC_ACCOUNTS WHERE TALLYGENSETTINGS.TSN_ACCOUNTCODE = ACC_ACCOUNTS.NACC_CODE (+) AND TSC_PARAMID = '{0}')"
            ' Holds exactly three "?" placeholders, in the order from date, to date, MhCode. It is
            ' appended four times, once through the Replace below, so the finished text has twelve
            ' placeholders.
            Dim sBills As String = " FROM DISBILLMAST, PATIENT WHERE DISBILLMAST.PT_NO = PATIENT.PT_NO AND DISBILLMAST.DMC_CACR = 'R' AND NVL(DISBILLMAST.DMC_CANCEL,'N') = 'N' " &
                                   "AND DISBILLMAST.DMD_DATE >= ? AND DISBILLMAST.DMD_DATE <= ? AND DISBILLMAST.MH_CODE = ? "
            sSQL = "SELECT TYP, (CASE WHEN CAT='ADVANCE' THEN NVL(" & String.Format(sAccount, "TALLY_ADVANCE") & ",'ADVANCE') "
            sSQL += "WHEN CAT='CASH' THEN NVL(" & String.Format(sAccount, "TALLY_CASH") & ",'CASH') "
            sSQL += "WHEN CAT='IPBILLING' THEN NVL(" & String.Format(sAccount, "TALLY_IPBILLING") & ",'IP BILLING') ELSE CAT END) ACCOUNTNAME, "
            sSQL += "BMC_SLNO UNIQUEID, BILDATE, BILLNO REFNO, '' BNAME, '' INSTRUMENTNO, NULL INSTRUMENTDATE, PATIENTID, PATIENTNAME, CUSTOMERNAME, '' SWIPEMACHINENAME, "
            sSQL += "SUM(DEBITAMT) DEBIT, SUM(CREDITAMT) CREDIT FROM ( "
            sSQL += "SELECT 'BILLING' TYP, NVL(ACC_ACCOUNTS.CACC_DESC,'CREDIT') CAT, DISBILLMAST.DMC_SLNO BMC_SLNO, TRUNC(DMD_DATE) BILDATE, DISBILLMAST.DMC_DISPBILLNO BILLNO, "
            sSQL += "DISBILLMAST.PT_NO PATIENTID, PATIENT.PTC_PTNAME PATIENTNAME, CUSTOMER.CUC_NAME CUSTOMERNAME, NVL(DMN_FINALCREDIT,0) DEBITAMT, 0 CREDITAMT "
            ' The search text must match the start of sBills exactly. If it does not, Replace
            ' changes nothing, the CUSTOMER columns are unknown, and the query fails and returns
            ' Nothing.
            sSQL += sBills.Replace(" FROM DISBILLMAST, PATIENT WHERE ", " FROM DISBILLMAST, PATIENT, CUSTOMER, CUSTOMERMARK, ACC_ACCOUNTS WHERE DISBILLMAST.CU_CODE = CUSTOMER.CU_CODE AND DISBILLMAST.CU_CODE = CUSTOMERMARK.CU_CODE (+) AND CUSTOMERMARK.NACC_CODE = ACC_ACCOUNTS.NACC_CODE (+) AND ")
            sSQL += "AND NVL(DMN_FINALCREDIT,0) > 0 "
            sSQL += "UNION ALL SELECT 'BILLING' TYP, 'CASH' CAT, DISBILLMAST.DMC_SLNO, TRUNC(DMD_DATE), DISBILLMAST.DMC_DISPBILLNO, DISBILLMAST.PT_NO, PATIENT.PTC_PTNAME, '', "
            ' No "> 0" filter here; bills with no uncancelled receipts give a zero row that the
            ' outer WHERE removes.
            sSQL += "(SELECT NVL(SUM(IRN_AMOUNT),0) FROM IPRECEIPT WHERE IPRECEIPT.DMC_SLNO = DISBILLMAST.DMC_SLNO AND NVL(IRC_CANCEL,'N') = 'N'), 0 "
            sSQL += sBills
            sSQL += "UNION ALL SELECT 'BILLING' TYP, 'ADVANCE' CAT, DISBILLMAST.DMC_SLNO, TRUNC(DMD_DATE), DISBILLMAST.DMC_DISPBILLNO, DISBILLMAST.PT_NO, PATIENT.PTC_PTNAME, '', NVL(DMN_ADVANCE,0), 0 "
            sSQL += sBills & "AND NVL(DMN_ADVANCE,0) > 0 "
            sSQL += "UNION ALL SELECT 'BILLING' TYP, 'IPBILLING' CAT, DISBILLMAST.DMC_SLNO, TRUNC(DMD_DATE), DISBILLMAST.DMC_DISPBILLNO, DISBILLMAST.PT_NO, PATIENT.PTC_PTNAME, '', 0, "
            ' The credit adds both sales-tax columns to the net amount, so it balances a debit
            ' side that was computed from the same bill.
            sSQL += "NVL(DMN_NETAMT,0) + NVL(DMN_SALESTAXCH,0) + NVL(DMN_SALESTAXCR,0) "
            sSQL += sBills
            sSQL += ") WHERE NVL(DEBITAMT,0) + NVL(CREDITAMT,0) <> 0 "
            ' For each bill, the rows with zero credit come first and the credit row comes last,
            ' because credit sorts ascending.
            sSQL += "GROUP BY TYP, CAT, BMC_SLNO, BILDATE, BILLNO, PATIENTID, PATIENTNAME, CUSTOMERNAME ORDER BY BMC_SLNO, BILDATE DESC, SUM(CREDITAMT) ASC"
            ' Each pass adds one from/to/MhCode triple in placeholder order. The count of 4 must
            ' equal the number of times sBills is appended.
            For i As Integer = 1 To 4
                oCmd.Parameters.AddWithValue("?", dFromDate.Date)
                ' Extends the bound to the last second of the day, so a dToDate of 5 Mar 14:30
                ' gives 5 Mar 23:59:59 and bills from all of that day are included.
                oCmd.Parameters.AddWithValue("?", dToDate.Date.AddDays(1).AddSeconds(-1))
                oCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Next
            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDTIPBillNo.Load(oReader)
            End Using
            oConn.Close()
            Return oDTIPBillNo
        Catch ex As Exception
            Call oDBConsro.SaveTextToFile("FAInterfaceDAL ; Method Name : " _
            & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " _
            & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
