' Two query methods return one row per uploaded remittance file for a range of days. Each row is
' built from remittance rows joined to their denial and fully-paid claim rows. Each call opens its
' own OleDb connection using the AppSettings connection string, runs one aggregate query into a
' DataTable, and disposes the command and connection in Finally, so calls share no state. The two
' queries are the same except for the date column they filter on: resubmission date in the first
' and submission date in the second. On any exception the error is logged through AppSettings and
' the caller receives Nothing.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.IO
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Filters on ECLAIMREMITANCE.ERC_RESubDt, so a file is listed by the day it was resubmitted.
    ''' Returns the loaded DataTable, or Nothing after logging if opening, querying or loading
    ''' fails.
    ''' </summary>
    Public Function GetFileuploadedDetailsEcliam(ByVal fdte As DateTime, ByVal tdte As DateTime)
        Dim appset As New AppSettings
        Dim dr As DataTable
        Dim model As IndentHospitalSettingsDto
        ' Connection and command are created before Try so that Finally can dispose them whether
        ' or not Open succeeds.
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        dr = New DataTable
        model = New IndentHospitalSettingsDto

        Try
            myConnection.ConnectionString = appset.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection
            ' The outer query collapses the union below into one row per file name, remittance
            ' number, submission date, resubmission date and sender. Amounts are summed across all
            ' claim rows of that remittance.
            strSQL = " SELECT SUBMISSIONDATE SubDate,rem_no, "
      
            strSQL += "        Trim( FILENAME) Filename,SENDERID, "
            strSQL += "        Resubdate, "

            strSQL += "         SUM (Paidamt) Paidamt, "
            strSQL += "         SUM (Netamount) Netamt, "
            strSQL += "         SUM (Rej) Rej, "
            ' SUM(DISTINCT) over a 0/1 flag gives 1 when any denial row in the group has GENSTATUS
            ' 'Y', and 0 otherwise. For example, rows 0, 1, 1 sum distinct to 0 + 1 = 1.
            strSQL += "              sum(DISTINCT genstatus) genstatus,"
            ' FSTATUS values are 0, 1 or 2, so the distinct sum ranges from 0 to 3: rows with 1
            ' and 2 give 3, and rows with only 2 give 2. ReC_count comes from the remittance row,
            ' so when a group holds one value the distinct sum returns it once instead of
            ' multiplying it by the claim count.
            strSQL += "         sum(distinct FSTATUS) FSTATUS , sum(distinct ReC_count) ReC_count"
            ' First branch covers denied claims that are not top-ups; a null ECC_TOPUPCLAIM is
            ' treated as 'N'.
            strSQL += "    FROM (SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            ' For denial rows the paid amount is the copay and the net column is net amount plus
            ' copay. NVL turns nulls into 0 so that one null operand does not make the whole
            ' addition null.
            strSQL += "                NVL( Copay,0)PaidAmt, "
            strSQL += "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
            ' Rej takes the denial table's own NETAMOUNT, so the outer SUM gives the total
            ' rejected value of the remittance.
            strSQL += "                  NVL (ECLAIMDENIAL.NETAMOUNT, 0)  Rej, "
            ' DECODE maps GENSTATUS 'Y' to 1 and any other value, including null through NVL, to
            ' 0.
            strSQL += "            DECODE( NVL(Eclaimdenial.GENSTATUS,'N'),'Y',1,0) genstatus,"
            ' SAVESTATUS 'Y' becomes 1, 'H' becomes 2, and any other value or null becomes 0.
            ' These codes feed the distinct sum in the outer query.
            strSQL += "                DECODE( NVL(Eclaimdenial.SAVESTATUS,'N'),'Y',1,'H',2,0) FSTATUS ,ECLAIMREMITANCE.ReC_count ReC_count "
            strSQL += "            FROM Eclaimdenial, ECLAIMREMITANCE "
            ' The range uses only the calendar day of each argument: fdte starts at 00:00:00 and
            ' tdte runs through 23:59:59, so both end days are fully included and any time of day
            ' passed in is ignored. InvariantCulture keeps the dd/MM/yyyy text in line with the
            ' to_date mask.
            strSQL += "           WHERE ECLAIMREMITANCE.ERC_RESubDt BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND Eclaimdenial.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'N' "
            ' Second branch repeats the first for top-up denial rows. Together the two branches
            ' take rows whose flag is 'N', 'Y' or null.
            strSQL += "          UNION ALL "
            strSQL += "          SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            strSQL += "                NVL(Copay,0) PaidAmt, "
            strSQL += "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
            strSQL += "                  NVL (ECLAIMDENIAL.NETAMOUNT, 0)  Rej, "
            strSQL += "            DECODE( NVL(Eclaimdenial.GENSTATUS,'N'),'Y',1,0) genstatus,"
            strSQL += "                 DECODE( NVL(Eclaimdenial.SAVESTATUS,'N'),'Y',1,'H',2,0) FSTATUS,ECLAIMREMITANCE.ReC_count ReC_count  "
            strSQL += "            FROM Eclaimdenial, ECLAIMREMITANCE "
            strSQL += "           WHERE ECLAIMREMITANCE.ERC_RESubDt BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND Eclaimdenial.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'Y' "
            strSQL += "          UNION ALL "
            strSQL += "          SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            ' Fully-paid claims report their whole net amount as both paid and net, with zero
            ' rejection and zero flags. They add to the amount totals but cannot raise the status
            ' sums.
            strSQL += "                 NVL (Netamount, 0) PaidAmt, "
            ' This column has no alias; UNION ALL takes column names from the first branch, so it
            ' still arrives as netamount.
            strSQL += "                 NVL (Netamount, 0), "
            strSQL += "                 0 Rej, "
            strSQL += "                 0 genstatus,"
            strSQL += "                 0 FSTATUS,ECLAIMREMITANCE.ReC_count ReC_count "
            strSQL += "            FROM ECLAIMFULLYPAID, ECLAIMREMITANCE "
            strSQL += "           WHERE ECLAIMREMITANCE.ERC_RESubDt BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND ECLAIMFULLYPAID.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMFULLYPAID.ECC_TOPUPCLAIM, 'N') = 'N' "
            ' Fourth branch covers fully-paid top-up claims; the closing parenthesis at its end
            ' closes the inline view.
            strSQL += "          UNION ALL "
            strSQL += "          SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            strSQL += "                 NVL (Netamount, 0) PaidAmt, "
            strSQL += "                 NVL (Netamount, 0), "
            strSQL += "                 0 Rej, "
            strSQL += "                 0 genstatus,"
            strSQL += "                 0 FSTATUS ,ECLAIMREMITANCE.ReC_count ReC_count"
            strSQL += "            FROM ECLAIMFULLYPAID, ECLAIMREMITANCE "
            strSQL += "           WHERE ECLAIMREMITANCE.ERC_RESubDt BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND ECLAIMFULLYPAID.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMFULLYPAID.ECC_TOPUPCLAIM, 'N') = 'Y') "
            ' GROUP BY uses the raw FILENAME rather than the trimmed select expression, so names
            ' that differ only in surrounding spaces stay in separate rows.
            strSQL += " GROUP BY Filename,rem_no, Submissiondate,Resubdate,SENDERID "
            ' Rows come back in ascending resubmission date; rows with the same date have no
            ' further ordering.
            strSQL += " order by Resubdate ASC "
            myCommand.CommandText = strSQL
            ' Load reads every row before Using closes the reader, and the reader closes before
            ' the connection is closed below.
            Using dbReader As OleDb.OleDbDataReader = myCommand.ExecuteReader()
                dr.Load(dbReader)
            End Using
            myConnection.Close()
            Return dr
        Catch ex As Exception
            ' The log entry holds the declaring type, method name, exception message and the
            ' current request's raw URL, so this path reads HttpContext.Current.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure yields Nothing rather than an empty table, so callers must check for it
            ' before reading rows.
            Return Nothing
        Finally
            ' Runs on both success and failure, so the connection is released even after Return
            ' has run inside Try.
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same result columns, grouping and ordering as GetFileuploadedDetailsEcliam. Only the date
    ''' filter differs: remittances are selected by SUBMISSIONDATE but still ordered by resubmission
    ''' date.
    ''' </summary>
    Public Function GetUploadedFilesEcliam(ByVal fdte As DateTime, ByVal tdte As DateTime)
        Dim appset As New AppSettings
        Dim dr As DataTable
        Dim model As IndentHospitalSettingsDto
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        dr = New DataTable
        model = New IndentHospitalSettingsDto

        Try
            myConnection.ConnectionString = appset.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection
            strSQL = " SELECT SUBMISSIONDATE SubDate,rem_no, "

            strSQL += "        Trim( FILENAME) Filename,SENDERID, "
            strSQL += "        Resubdate, "

            strSQL += "         SUM (Paidamt) Paidamt, "
            strSQL += "         SUM (Netamount) Netamt, "
            strSQL += "         SUM (Rej) Rej, "
            strSQL += "              sum(DISTINCT genstatus) genstatus,"
            strSQL += "         sum(distinct FSTATUS) FSTATUS , sum(distinct ReC_count) ReC_count"
            strSQL += "    FROM (SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            strSQL += "                NVL( Copay,0)PaidAmt, "
            strSQL += "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
            strSQL += "                  NVL (ECLAIMDENIAL.NETAMOUNT, 0)  Rej, "
            strSQL += "            DECODE( NVL(Eclaimdenial.GENSTATUS,'N'),'Y',1,0) genstatus,"
            strSQL += "                DECODE( NVL(Eclaimdenial.SAVESTATUS,'N'),'Y',1,'H',2,0) FSTATUS ,ECLAIMREMITANCE.ReC_count ReC_count "
            strSQL += "            FROM Eclaimdenial, ECLAIMREMITANCE "
            ' Filters on the original submission date. All four union branches repeat this
            ' condition, so a change to the date column must be made in each of them.
            strSQL += "           WHERE ECLAIMREMITANCE.SUBMISSIONDATE BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND Eclaimdenial.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'N' "
            strSQL += "          UNION ALL "
            strSQL += "          SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            strSQL += "                NVL(Copay,0) PaidAmt, "
            strSQL += "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
            strSQL += "                  NVL (ECLAIMDENIAL.NETAMOUNT, 0)  Rej, "
            strSQL += "            DECODE( NVL(Eclaimdenial.GENSTATUS,'N'),'Y',1,0) genstatus,"
            strSQL += "                 DECODE( NVL(Eclaimdenial.SAVESTATUS,'N'),'Y',1,'H',2,0) FSTATUS,ECLAIMREMITANCE.ReC_count ReC_count  "
            strSQL += "            FROM Eclaimdenial, ECLAIMREMITANCE "
            strSQL += "           WHERE ECLAIMREMITANCE.SUBMISSIONDATE BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND Eclaimdenial.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'Y' "
            strSQL += "          UNION ALL "
            strSQL += "          SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            strSQL += "                 NVL (Netamount, 0) PaidAmt, "
            strSQL += "                 NVL (Netamount, 0), "
            strSQL += "                 0 Rej, "
            strSQL += "                 0 genstatus,"
            strSQL += "                 0 FSTATUS,ECLAIMREMITANCE.ReC_count ReC_count "
            strSQL += "            FROM ECLAIMFULLYPAID, ECLAIMREMITANCE "
            strSQL += "           WHERE ECLAIMREMITANCE.SUBMISSIONDATE BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND ECLAIMFULLYPAID.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMFULLYPAID.ECC_TOPUPCLAIM, 'N') = 'N' "
            strSQL += "          UNION ALL "
            strSQL += "          SELECT SUBMISSIONDATE,ECLAIMREMITANCE.rem_no, "
            strSQL += "                 FILENAME,ECLAIMREMITANCE.SENDERID SENDERID, "
            strSQL += "         ERC_RESubDt Resubdate, "
            strSQL += "                 NVL (Netamount, 0) PaidAmt, "
            strSQL += "                 NVL (Netamount, 0), "
            strSQL += "                 0 Rej, "
            strSQL += "                 0 genstatus,"
            strSQL += "                 0 FSTATUS ,ECLAIMREMITANCE.ReC_count ReC_count"
            strSQL += "            FROM ECLAIMFULLYPAID, ECLAIMREMITANCE "
            strSQL += "           WHERE ECLAIMREMITANCE.SUBMISSIONDATE BETWEEN to_date('" & fdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += " and  to_date('" & tdte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "                 AND ECLAIMFULLYPAID.rem_no = ECLAIMREMITANCE.rem_no "
            strSQL += "                 AND NVL (ECLAIMFULLYPAID.ECC_TOPUPCLAIM, 'N') = 'Y') "
            ' Sorting stays on Resubdate even though selection uses submission date. Rows
            ' submitted on the same day can therefore be spread apart by their resubmission dates.
            strSQL += " GROUP BY Filename,rem_no, Submissiondate,Resubdate,SENDERID "
            strSQL += " order by Resubdate ASC "
            myCommand.CommandText = strSQL
            Using dbReader As OleDb.OleDbDataReader = myCommand.ExecuteReader()
                dr.Load(dbReader)
            End Using
            myConnection.Close()
            Return dr
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function
End Class
