' Reads and writes e-claim remittance data in an Oracle database through OLE DB. It provides
' lookups for report headers, sender IDs, user names and code descriptions, searches and line
' listings of loaded remittances, and the loading of a remittance XML document into the header,
' bill-master, fully-paid and denial tables. Each database method opens its own connection from
' AppSettings.GetConnectionString, logs exceptions through SaveTextToFile, and returns Nothing or
' an error text instead of rethrowing. Most methods read the session values CentralHospital and
' hoCode: when CentralHospital is "Y", reads are limited to the hoCode hospital and new rows are
' stamped with it. LoadXMLfile and LoaddummyXMLfile make all their writes in one transaction and
' call Getprodesc and Getdenialdesc for each activity. The rows they write are what
' GetRemitanceDetails, Getloadremitance and the write-off query in EClaimDAL read back.
Imports System.Data.OleDb
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core


''' <summary>
''' Holds no fields, so nothing is shared between calls except the ASP.NET session. Each method
''' creates, uses and disposes its own AppSettings, connection and command, and two calls on one
''' instance do not affect each other.
''' </summary>
Public Class EClaimRemittanceDAL

    ''' <summary>
    ''' Returns the name, a one-line address and the phone number for a report header, under the
    ''' same three column names whichever table they come from, so callers can bind either result
    ''' the same way. hosmulti "N" reads the HOSPITAL table with no filter. Any other value,
    ''' including Nothing, reads the MULTIHOSPITAL row for MHcode. The result is Nothing if any step
    ''' throws, and an empty table if the code matches nothing.
    ''' </summary>
    Public Function GetHospitalAddr(ByVal hosmulti As String, ByVal MHcode As String) As DataTable
        Dim dtClaims As New DataTable
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection

        Try
            'Database Connectivity
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            If hosmulti = "N" Then

                ' The three address lines are trimmed and joined with "-". Oracle treats a null
                ' operand of || as empty, so lines "A", null and "C" give "A--C" rather than a
                ' null address.
                sSql = "Select trim(HOC_NAME) HOC_NAME,trim(HOC_ADD1) ||'-'||  trim(HOC_ADD2)||'-'|| trim (HOC_ADD3)  head1, hoc_phone from HOSPITAL"
            Else
                ' sSql is still empty at this point, so appending to it is the same as assigning
                ' it. The column aliases match the HOSPITAL branch, so HOC_NAME, head1 and
                ' hoc_phone exist in both results.
                sSql = sSql & "Select trim(MHC_DESC) HOC_NAME,trim(MHC_ADD1) ||'-'||  trim(MHC_ADD2)||'-'|| trim (MHC_ADD3)  head1, MHC_phone hoc_phone from MULTIHOSPITAL where MH_CODE=?"
                ' A null MHcode is bound as an empty string. Oracle stores an empty string as
                ' null, so the comparison matches no hospital and the method returns an empty
                ' table instead of failing the bind.
                objDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            End If
            objDbCommand.CommandText = sSql
            ' Load copies every row into the DataTable before the reader is closed, so the
            ' returned table does not depend on the connection that Finally disposes.
            Using objDataReader = objDbCommand.ExecuteReader()
                dtClaims.Load(objDataReader)
            End Using
            objDbConnection.Close()
            Return dtClaims
        Catch ex As Exception
            ' The exception is logged with the class name, method name and request URL and is then
            ' swallowed. Returning Nothing lets a caller tell a failed lookup apart from an empty
            ' table, which means no rows matched.
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' These calls run on the success path and on every failure path, so the connection
            ' goes back even when Open or ExecuteReader throws.
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the user name for a user code, with each word given a leading capital. ExecuteScalar
    ''' gives Nothing when no user matches, and a logged failure also returns Nothing, so a caller
    ''' cannot tell a missing user from a database error.
    ''' </summary>
    Public Function Getusername(ByVal usercode As String) As String

        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim strsql As String = ""
        Dim strConnectionString As String 'Database Connection

        Try
            strConnectionString = objclassConnection.GetConnectionString

            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            ' InitCap capitalises the first letter of each word and lowercases the rest, so a
            ' stored "SOME USER" comes back as "Some User".
            strsql = "SELECT Initcap(usc_name) FROM users where us_code=?"
            ' A null code is sent as an empty string, which Oracle treats as null, so it matches
            ' no user and the result is Nothing.
            objDbCommand.Parameters.AddWithValue("?", If(usercode, ""))

            objDbCommand.CommandText = strsql
            Dim retval As String
            ' ExecuteScalar reads only the first column of the first row. If one code were stored
            ' twice, whichever row the database returns first would be used.
            retval = objDbCommand.ExecuteScalar()
            Return retval

        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Builds the remittance search grid. When type is "Resub" it lists bare remittance headers
    ''' that have denial lines, optionally split on whether resubmission columns are filled. For any
    ''' other type it returns one summary row per remittance, with paid, net and rejected totals
    ''' drawn from the denial and fully-paid tables. Both forms apply the same optional filters:
    ''' remittance number, part of the file name, a submission date range and the sender. The result
    ''' is Nothing when the built query fails.
    ''' </summary>
    Public Function GetRemitanceDetails(ByVal Remno As String, ByVal Filename As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal insval As String, ByVal ddlvalue As String, ByVal ddltext As String, Optional ByVal type As String = "", Optional ByVal gen As String = "") As DataTable

        Dim dtClaims As New DataTable
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand

        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection
        Dim strMulti As String
        Dim Rmsql As String = ""
        Dim HospCode As String
        HospCode = ""
        Dim multhospcode As String = ""
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If

        Try
            'Database Connectivity
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            ' CentralHospital decides whether the hoCode filters below are added. A missing
            ' session entry converts to Nothing, which is not equal to "Y", so in that case no
            ' hospital filter is applied anywhere in the query.
            HospCode = System.Web.HttpContext.Current.Session("CentralHospital")

            If type = "Resub" Then
                ' Slno numbers all rows in one partition. Ordering by Initcap(REM_NO) turns the
                ' number into text first, so remittance 10 is numbered before remittance 9.
                sSql = "Select Row_Number() Over (Partition By 1 Order By Initcap(Eclaimremitance.REM_NO)) Slno, "
                ' Both dates come back as dd/MM/yyyy strings with no time part, so callers receive
                ' text and not Date values.
                sSql = sSql & " Eclaimremitance.REM_NO, Eclaimremitance.Senderid, Eclaimremitance.FileName,To_char(Trans_date,'DD/MM/YYYY') Trans_date,ReC_count,to_char(SUBMISSIONDATE,'DD/MM/YYYY') Subdte "
                ' "1=1" is always true, so each optional filter below can begin with AND,
                ' whichever of them end up being added.
                sSql = sSql & "from  ECLAIMREMITANCE Where 1=1  "

                If type = "Resub" Then
                    ' Only remittances with at least one ECLAIMDENIAL line qualify. A file in
                    ' which every activity was fully paid has only eClaimFullypaid rows, so it
                    ' never appears in this list.
                    sSql = sSql & " AND Eclaimremitance.rem_no in(select distinct rem_no from Eclaimdenial "
                    If HospCode = "Y" Then
                        ' For a central hospital the subquery keeps only the denial lines of the
                        ' session hospital. The other branch simply closes the parenthesis,
                        ' leaving denial lines of every hospital.
                        sSql = sSql + " where  Eclaimdenial.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "') "
                    Else
                        sSql = sSql & ")"
                    End If
                End If

                If Not Remno.Trim() = "" Then
                    ' Val reads the leading number in the text, so "12abc" filters on remittance
                    ' 12, and text with no leading digits filters on 0. Because the value is
                    ' numeric, it is written into the SQL without quotes.
                    sSql = sSql & " and REM_NO = " & Val(Remno)
                End If

                If Not Filename.Trim() = "" Then
                    ' Both sides are upper-cased and the search text is wrapped in %, so "rem"
                    ' matches any file name that contains "REM" in any case. This marker comes
                    ' before the sender marker in the text, and the bind order below follows the
                    ' same order.
                    sSql = sSql & " and upper(FileName) like ?"
                    objDbCommand.Parameters.AddWithValue("?", "%" & Filename.Trim().ToUpper() & "%")
                End If

                ' The range applies only when both dates differ from CDate("00:00:00"), which is
                ' the default Date value, so leaving either date unset drops the filter. The
                ' bounds cover whole days: Fdate from 00:00:00 and Tdate until 23:59:59, so equal
                ' dates select that one day.
                If Not Fdate = CDate("00:00:00") And Not Tdate = CDate("00:00:00") Then
                    sSql = sSql & " and  SUBMISSIONDATE Between To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If

                ' A sender filter is added only when a payer was chosen. ddlvalue is looked up as
                ' a TPA code or an insurer code and compared with SENDERID. If insval is neither
                ' "TPA" nor "INSURANCE", the text ends in "IN" with no list, execution fails, and
                ' the method returns Nothing.
                If Not ddlvalue = "" Then

                    sSql = sSql + " AND SENDERID IN "

                    If insval = "TPA" Then
                        sSql = sSql & " (Select TPC_RECEIVERID  From Tpamaster where Tp_Code=?) "
                        ' In the positional order this is the last marker, after the optional
                        ' file-name marker, so it must be added after that binding.
                        objDbCommand.Parameters.AddWithValue("?", ddlvalue)
                    ElseIf insval = "INSURANCE" Then
                        sSql = sSql & " (Select INC_PAYERID From Insurancemaster where In_Code=?) "
                        objDbCommand.Parameters.AddWithValue("?", ddlvalue)
                    End If

                End If

                If type = "Resub" Then
                    ' gen "Y" keeps rows where both ERC_RESubUScode and ERC_RESubDt are filled,
                    ' and "N" keeps rows where both are empty. Any other value adds no condition.
                    ' A row with only one of the two columns filled matches neither "Y" nor "N".
                    If gen = "Y" Then
                        sSql = sSql + " AND ERC_RESubUScode is not null and ERC_RESubDt is not null "
                    ElseIf gen = "N" Then
                        sSql = sSql + " AND ERC_RESubUScode is null and ERC_RESubDt is null "
                    End If

                End If

                If HospCode = "Y" Then
                    ' Besides the denial subquery, the header itself is limited to the session
                    ' hospital, so a remittance loaded under another hospital is hidden even if it
                    ' has denial lines for this one.
                    sSql = sSql + " and ECLAIMREMITANCE.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                End If

            Else
                ' In the summary form, an inner union yields one row per denial or fully-paid
                ' line, and the outer query sums those rows per remittance. A denial line with
                ' NETAMOUNT 40 and COPAY 60 contributes PaidAmt 60, netamount 100 and Rej 40. A
                ' fully-paid line of 200 contributes 200, 200 and 0, so a remittance holding both
                ' shows Paidamt 260, Netamt 300 and Rej 40.
                sSql = " SELECT Row_Number() Over (Partition By 1 Order By Initcap(Eclaimremitance.REM_NO)) Slno,Eclaimremitance.REM_NO, Eclaimremitance.Senderid, Eclaimremitance.FileName,To_char(Trans_date,'DD/MM/YYYY') Trans_date,ReC_count,to_char(SUBMISSIONDATE,'DD/MM/YYYY') Subdte, "
                sSql = sSql & "         SUM (Paidamt) Paidamt, "
                sSql = sSql & "         SUM (Netamount) Netamt, "
                sSql = sSql & "         SUM (Rej) Rej, "
                ' Each denial line gives FSTATUS 1 when SAVESTATUS is "Y", and 0 otherwise.
                ' Summing only the distinct values 0 and 1 gives 1 when at least one saved line
                ' exists and 0 when none does, so the result stays a flag rather than a count.
                sSql = sSql & "         sum(distinct FSTATUS) FSTATUS "
                sSql = sSql & "    FROM (SELECT Eclaimdenial.Rem_no, "
                ' LoadXMLfile stores a denial line's PaymentAmount in COPAY and the unpaid
                ' remainder in NETAMOUNT, so COPAY is what was paid and the two together make the
                ' claimed amount.
                sSql = sSql & "                NVL( Copay,0)PaidAmt, "
                sSql = sSql & "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
                sSql = sSql & "                  NVL (ECLAIMDENIAL.NETAMOUNT, 0)  Rej, "
                sSql = sSql & "                decode( NVL(Eclaimdenial.SAVESTATUS,'N'),'Y',1,0) FSTATUS  "
                sSql = sSql & "            FROM Eclaimdenial "
                ' Lines whose ECC_TOPUPCLAIM is null or "N" come from this branch, and lines
                ' flagged "Y" come from the matching branch below. A line with any other value is
                ' in neither branch. UNION ALL keeps rows that are identical, so two lines with
                ' equal amounts are both summed.
                sSql = sSql & "                 Where NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'N' "
                If HospCode = "Y" Then
                    sSql = sSql + " and ECLAIMDENIAL.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                End If
                sSql = sSql & "          UNION ALL "
                sSql = sSql & "          SELECT Eclaimdenial.Rem_no, "
                sSql = sSql & "                NVL(Copay,0) PaidAmt, "
                sSql = sSql & "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
                sSql = sSql & "                  NVL (ECLAIMDENIAL.NETAMOUNT, 0)  Rej, "
                sSql = sSql & "                decode( NVL(Eclaimdenial.SAVESTATUS,'N'),'Y',1,0) FSTATUS  "
                sSql = sSql & "            FROM Eclaimdenial "
                sSql = sSql & "                 Where NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'Y' "
                ' Each branch carries its own hospital filter because the outer query sees only
                ' the union's five columns, and MH_CODE is not among them.
                If HospCode = "Y" Then
                    sSql = sSql + " and ECLAIMDENIAL.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                End If
                sSql = sSql & "          UNION ALL "
                sSql = sSql & "          SELECT ECLAIMFULLYPAID.Rem_no, "
                ' A fully-paid line counts its whole NETAMOUNT as paid and nothing as rejected.
                ' Its unnamed second column takes the name netamount from the first branch of the
                ' union, so the outer SUM(Netamount) includes it.
                sSql = sSql & "                 NVL (Netamount, 0) PaidAmt, "
                sSql = sSql & "                 NVL (Netamount, 0), "
                sSql = sSql & "                 0 Rej, "
                sSql = sSql & "                 0 FSTATUS "
                sSql = sSql & "            FROM ECLAIMFULLYPAID "
                sSql = sSql & "                 Where NVL (ECLAIMFULLYPAID.ECC_TOPUPCLAIM, 'N') = 'N' "
                If HospCode = "Y" Then
                    sSql = sSql + " and ECLAIMFULLYPAID.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                End If
                sSql = sSql & "          UNION ALL "
                sSql = sSql & "          SELECT ECLAIMFULLYPAID.Rem_no, "
                sSql = sSql & "                 NVL (Netamount, 0) PaidAmt, "
                sSql = sSql & "                 NVL (Netamount, 0), "
                sSql = sSql & "                 0 Rej, "
                sSql = sSql & "                 0 FSTATUS "
                sSql = sSql & "            FROM ECLAIMFULLYPAID "
                sSql = sSql & "                 Where NVL (ECLAIMFULLYPAID.ECC_TOPUPCLAIM, 'N') = 'Y'"
                If HospCode = "Y" Then
                    sSql = sSql + " and ECLAIMFULLYPAID.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                End If
                ' The union is joined to the header on REM_NO, so a remittance with no lines in
                ' either table is left out of the summary altogether.
                sSql = sSql & ") DEN,Eclaimremitance "

                sSql = sSql & "     Where DEN.rem_no = ECLAIMREMITANCE.rem_no  "

                If Not Remno.Trim() = "" Then
                    sSql = sSql & " and Eclaimremitance.REM_NO = " & Val(Remno)
                End If

                If Not Filename.Trim() = "" Then
                    sSql = sSql & " and upper(Eclaimremitance.FileName) like ?"
                    objDbCommand.Parameters.AddWithValue("?", "%" & Filename.Trim().ToUpper() & "%")
                End If

                ' Same whole-day rule as in the Resub form, here qualified with the table name
                ' because DEN also exposes columns that the outer query could otherwise confuse.
                If Not Fdate = CDate("00:00:00") And Not Tdate = CDate("00:00:00") Then
                    sSql = sSql & " and  Eclaimremitance.SUBMISSIONDATE Between To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If

                If Not ddlvalue = "" Then

                    ' SENDERID is qualified with Eclaimremitance because the inner union also has
                    ' columns in scope. The bind order again follows the file-name marker.
                    sSql = sSql + " AND Eclaimremitance.SENDERID IN "

                    If insval = "TPA" Then
                        sSql = sSql & " (Select TPC_RECEIVERID  From Tpamaster where Tp_Code=?) "
                        objDbCommand.Parameters.AddWithValue("?", ddlvalue)
                    ElseIf insval = "INSURANCE" Then
                        sSql = sSql & " (Select INC_PAYERID From Insurancemaster where In_Code=?) "
                        objDbCommand.Parameters.AddWithValue("?", ddlvalue)
                    End If

                End If

                If HospCode = "Y" Then
                    sSql = sSql + " and ECLAIMREMITANCE.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                End If

                ' Every selected column that is not summed must be grouped, or Oracle rejects the
                ' query. Eclaimremitance.REM_NO is qualified because DEN also has a Rem_no column.
                sSql = sSql & " GROUP BY Filename, Submissiondate,Eclaimremitance.REM_NO,SENDERID,Trans_date,ReC_count "

                ' Rows are listed by submission time, while Slno was assigned in REM_NO text
                ' order, so the Slno values need not run in sequence down the grid.
                sSql = sSql & " order by Submissiondate ASC "
            End If

            objDbCommand.CommandText = sSql

            Using objDataReader = objDbCommand.ExecuteReader()
                dtClaims.Load(objDataReader)
            End Using
            objDbConnection.Close()
            Return dtClaims
        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the same per-remittance summary as the non-Resub form of GetRemitanceDetails, but
    ''' from the dummy copies of the header, denial and fully-paid tables that LoaddummyXMLfile
    ''' fills. Only the summary form is built here, so type and gen do not change the query. The
    ''' same filters, hospital rules and totals apply, and the result is Nothing on failure.
    ''' </summary>
    Public Function GetRemitanceDummyDetails(ByVal Remno As String, ByVal Filename As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal insval As String, ByVal ddlvalue As String, ByVal ddltext As String, Optional ByVal type As String = "", Optional ByVal gen As String = "") As DataTable

        Dim dtClaims As New DataTable
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand

        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection
        Dim strMulti As String
        Dim Rmsql As String = ""
        Dim HospCode As String
        HospCode = ""
        Dim multhospcode As String = ""
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If

        Try
            'Database Connectivity
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            ' The same CentralHospital rule applies: only "Y" adds the hoCode filters to each
            ' union branch and to the dummy header.
            HospCode = System.Web.HttpContext.Current.Session("CentralHospital")

            ' Amounts are summed exactly as in the live summary. A dummy denial line with
            ' NETAMOUNT 40 and COPAY 60 adds 60 paid, 100 net and 40 rejected.
            sSql = " SELECT Row_Number() Over (Partition By 1 Order By Initcap(Eclaimremitancedummy.REM_NO)) Slno,Eclaimremitancedummy.REM_NO, Eclaimremitancedummy.Senderid, Eclaimremitancedummy.FileName,To_char(Trans_date,'DD/MM/YYYY') Trans_date,ReC_count,to_char(SUBMISSIONDATE,'DD/MM/YYYY') Subdte, "
            sSql = sSql & "         SUM (Paidamt) Paidamt, "
            sSql = sSql & "         SUM (Netamount) Netamt, "
            sSql = sSql & "         SUM (Rej) Rej, "
            sSql = sSql & "         sum(distinct FSTATUS) FSTATUS "
            sSql = sSql & "    FROM (SELECT Eclaimdenialdummy.Rem_no, "
            sSql = sSql & "                NVL( Copay,0)PaidAmt, "
            sSql = sSql & "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
            sSql = sSql & "                  NVL (ECLAIMDENIALDUMMY.NETAMOUNT, 0)  Rej, "
            sSql = sSql & "                decode( NVL(Eclaimdenialdummy.SAVESTATUS,'N'),'Y',1,0) FSTATUS  "
            sSql = sSql & "            FROM Eclaimdenialdummy "
            sSql = sSql & "                 Where NVL (ECLAIMDENIALDUMMY.ECC_TOPUPCLAIM, 'N') = 'N' "
            If HospCode = "Y" Then
                sSql = sSql + " and ECLAIMDENIALDUMMY.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            sSql = sSql & "          UNION ALL "
            sSql = sSql & "          SELECT Eclaimdenialdummy.Rem_no, "
            sSql = sSql & "                NVL(Copay,0) PaidAmt, "
            sSql = sSql & "                 (NVL (netamount, 0)) + (NVL (copay, 0)) netamount, "
            sSql = sSql & "                  NVL (Eclaimdenialdummy.NETAMOUNT, 0)  Rej, "
            sSql = sSql & "                decode( NVL(Eclaimdenialdummy.SAVESTATUS,'N'),'Y',1,0) FSTATUS  "
            sSql = sSql & "            FROM Eclaimdenialdummy "
            sSql = sSql & "                 Where NVL (Eclaimdenialdummy.ECC_TOPUPCLAIM, 'N') = 'Y' "
            If HospCode = "Y" Then
                sSql = sSql + " and Eclaimdenialdummy.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            sSql = sSql & "          UNION ALL "
            sSql = sSql & "          SELECT ECLAIMFULLYPAIDDUMMY.Rem_no, "
            sSql = sSql & "                 NVL (Netamount, 0) PaidAmt, "
            sSql = sSql & "                 NVL (Netamount, 0), "
            sSql = sSql & "                 0 Rej, "
            sSql = sSql & "                 0 FSTATUS "
            sSql = sSql & "            FROM ECLAIMFULLYPAIDDUMMY "
            sSql = sSql & "                 Where NVL (ECLAIMFULLYPAIDDUMMY.ECC_TOPUPCLAIM, 'N') = 'N' "
            If HospCode = "Y" Then
                sSql = sSql + " and ECLAIMFULLYPAIDDUMMY.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            sSql = sSql & "          UNION ALL "
            sSql = sSql & "          SELECT ECLAIMFULLYPAIDDUMMY.Rem_no, "
            sSql = sSql & "                 NVL (Netamount, 0) PaidAmt, "
            sSql = sSql & "                 NVL (Netamount, 0), "
            sSql = sSql & "                 0 Rej, "
            sSql = sSql & "                 0 FSTATUS "
            sSql = sSql & "            FROM ECLAIMFULLYPAIDDUMMY "
            sSql = sSql & "                 Where NVL (ECLAIMFULLYPAIDDUMMY.ECC_TOPUPCLAIM, 'N') = 'Y'"
            If HospCode = "Y" Then
                sSql = sSql + " and ECLAIMFULLYPAIDDUMMY.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            ' The union is aliased DEN so that the outer WHERE can join its Rem_no to the dummy
            ' header. Dummy remittance numbers are separate from live ones, so the same REM_NO can
            ' exist in both sets of tables.
            sSql = sSql & ") DEN,Eclaimremitancedummy "
            sSql = sSql & "     Where DEN.rem_no = ECLAIMREMITANCEdummy.rem_no  "


            If Not Remno.Trim() = "" Then
                sSql = sSql & " and Eclaimremitancedummy.REM_NO = " & Val(Remno)
            End If

            If Not Filename.Trim() = "" Then
                sSql = sSql & " and upper(Eclaimremitancedummy.FileName) like ?"
                objDbCommand.Parameters.AddWithValue("?", "%" & Filename.Trim().ToUpper() & "%")
            End If

            If Not Fdate = CDate("00:00:00") And Not Tdate = CDate("00:00:00") Then
                sSql = sSql & " and  Eclaimremitancedummy.SUBMISSIONDATE Between To_Date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And To_Date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' The insval and ddlvalue rules match GetRemitanceDetails: an unrecognised insval
            ' leaves a dangling "IN", and the method returns Nothing.
            If Not ddlvalue = "" Then

                sSql = sSql + " AND Eclaimremitancedummy.SENDERID IN "

                If insval = "TPA" Then
                    sSql = sSql & " (Select TPC_RECEIVERID  From Tpamaster where Tp_Code=?) "
                    objDbCommand.Parameters.AddWithValue("?", ddlvalue)
                ElseIf insval = "INSURANCE" Then
                    sSql = sSql & " (Select INC_PAYERID From Insurancemaster where In_Code=?) "
                    objDbCommand.Parameters.AddWithValue("?", ddlvalue)
                End If

            End If

            If HospCode = "Y" Then
                sSql = sSql + " and Eclaimremitancedummy.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If


            ' Every non-summed column of the select list is grouped, so Oracle returns one row per
            ' dummy remittance.
            sSql = sSql & " GROUP BY Filename, Submissiondate,Eclaimremitancedummy.REM_NO,SENDERID,Trans_date,ReC_count "

            sSql = sSql & " order by Submissiondate ASC "

            objDbCommand.CommandText = sSql

            Using objDataReader = objDbCommand.ExecuteReader()
                dtClaims.Load(objDataReader)
            End Using
            objDbConnection.Close()
            Return dtClaims
        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists every line of one remittance: denial lines with their denial description, then
    ''' fully-paid lines with empty denial fields, all ordered by module and bill number.
    ''' nRemitanceNo is a Long, so it is written into the SQL as a plain number. The result is
    ''' Nothing on failure, and an empty table for a remittance with no lines.
    ''' </summary>
    Public Function Getloadremitance(ByVal nRemitanceNo As Long) As DataTable

        Dim dtClaims As New DataTable
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim strMulti As String
        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection
        Dim HospCode As String = ""
        HospCode = ""
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If

        Try
            'Database Connectivity
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            ' As in the search methods, only a CentralHospital value of exactly "Y" limits both
            ' the lines and the header to the session hoCode.
            HospCode = System.Web.HttpContext.Current.Session("CentralHospital")

            ' BillNo drops the four-character prefix stored by LoadXMLfile, so a stored
            ' "XXXX12345" is shown as "12345". BillDATE is returned as dd/MM/yyyy text.
            sSql = " Select Rownum Slno1,ROW_NUMBER() OVER (Partition By 1 ORDER BY Module) slno,TRANS_DATE,FILENAME,REC_COUNT, Module, substr(BillNo,5,10) BillNo,to_char(BillDATE,'DD/MM/YYYY') BillDATE,ReferenceNo,DenialCode,Cpt_Code,Copay,Netamount,Rej,Initcap(DENIAL_DESCR) Denialdesc From ( "
            ' netamount is NETAMOUNT plus COPAY unless that sum is zero, in which case NETAMOUNT
            ' alone is shown: 40 and 60 give 100, while 50 and -50 give 50. Rej adds COPAY and
            ' then subtracts it, which leaves NETAMOUNT with nulls read as zero, so 40 and 60 give
            ' Rej 40.
            sSql = sSql + "Select TRANS_DATE,FILENAME,REC_COUNT,Module,BillNo, BillDATE,ReferenceNo,DenialCode,Cpt_Code,Copay,decode((NVL (netamount, 0)   + NVL (copay, 0)),0, NVL (netamount, 0),(NVL (netamount, 0))   + (NVL (copay, 0))) netamount,((nvl(netamount,0))+ (nvl(copay,0))-nvl(Copay,0)) Rej,DENIAL_DESCR from  Eclaimdenial,ECLAIMDENIALCODE,ECLAIMREMITANCE where Eclaimdenial.rem_no = " & nRemitanceNo
            ' Codes are compared after trimming both sides, so padded codes still match. This is
            ' an inner join, so a denial line whose code has no ECLAIMDENIALCODE row is not listed
            ' at all.
            sSql = sSql + " and  trim(Eclaimdenial.DenialCode)=trim(ECLAIMDENIALCODE.DENIAL_CODE)  "
            sSql = sSql + " and  Eclaimdenial.rem_no=ECLAIMREMITANCE.rem_no "
            ' Both the line table and the header are filtered, so a remittance number that belongs
            ' to another hospital returns no rows for a central user.
            If HospCode = "Y" Then
                sSql = sSql + " and Eclaimdenial.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                sSql = sSql + " and ECLAIMREMITANCE.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            sSql = sSql + " Union all  "
            ' In Oracle '' is null, so DenialCode and DENIAL_DESCR are null for fully-paid lines.
            ' Copay repeats the net amount, so the Copay column holds the paid amount for both
            ' kinds of line, and Rej is 0.
            sSql = sSql + " Select TRANS_DATE,FILENAME,REC_COUNT,Module, BillNo, BillDATE ,ReferenceNo,'' DenialCode,Cpt_Code,nvl(Netamount,0) Copay,nvl(Netamount,0),0 Rej,'' DENIAL_DESCR from  ECLAIMFULLYPAID,ECLAIMREMITANCE  where ECLAIMFULLYPAID.rem_no = " & nRemitanceNo
            sSql = sSql + " and ECLAIMFULLYPAID.rem_no =ECLAIMREMITANCE.rem_no  "
            If HospCode = "Y" Then
                sSql = sSql + " and ECLAIMFULLYPAID.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                sSql = sSql + " and ECLAIMREMITANCE.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            ' The union is wrapped so the outer select can number and order both kinds of line
            ' together. Slno restarts from 1 and is ordered by Module only, so lines within one
            ' module may be numbered in any order.
            sSql = sSql + " ) Order By Module,BillNo "
            objDbCommand.CommandText = sSql

            Using objDataReader = objDbCommand.ExecuteReader()
                dtClaims.Load(objDataReader)
            End Using
            objDbConnection.Close()
            Return dtClaims
        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns HOC_senderid and HOC_OSSENDERID from the single-hospital table when hosmulti is "N".
    ''' Otherwise it reads the MULTIHOSPITAL row for MHCode, using the same column names, so callers
    ''' read one shape in both cases. The result is Nothing on failure, and an empty table when the
    ''' code matches no hospital.
    ''' </summary>
    Public Function Gethossenderid(ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        Dim dtClaims As New DataTable
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection

        Try
            'Database Connectivity
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            If hosmulti = "N" Then
                sSql = "Select  HOC_senderid,HOC_OSSENDERID  From  hospital"
            Else
                sSql = "Select  HOC_senderid,HOC_OSSENDERID  From  multihospital where MH_CODE=?"
                objDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            objDbCommand.CommandText = sSql
            Using objDataReader = objDbCommand.ExecuteReader()
                dtClaims.Load(objDataReader)
            End Using
            ' The connection is not closed before returning. The Dispose call in Finally releases
            ' it.
            Return dtClaims
        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the highest REM_NO loaded so far, as text, and "0" when none exists. For a central
    ''' setup only the session hospital's headers count. LoadXMLfile works out its next number with
    ''' the same query plus one inside its own transaction, so this call does not reserve a number.
    ''' </summary>
    Public Function Getrem_no() As String
        Dim objClassconnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim strConnectionString As String
        Dim MaxFile As String
        Dim retval As String
        Dim strcental As String = ""
        Dim sSql As String = ""
        Try
            strConnectionString = objClassconnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            strcental = System.Web.HttpContext.Current.Session("CentralHospital")
            sSql = "Select Nvl(Max(REM_NO),0)  Rmno From EclaimRemitance "
            ' Only "Y" adds the hospital condition, and hoCode is placed inside quotes as a text
            ' literal.
            If strcental = "Y" Then
                sSql = sSql & " where MH_CODE='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If
            objDbCommand.CommandText = sSql
            ' Nvl turns the empty-table null into 0. Assigning the number to a String converts it,
            ' so 42 becomes "42".
            MaxFile = objDbCommand.ExecuteScalar()
            retval = MaxFile
            Return retval

        Catch ex As Exception
            objClassconnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Loads one remittance XML document in one transaction. It rejects a file already loaded,
    ''' takes the next REM_NO, and writes the EclaimRemitance header. It then walks each Claim and
    ''' its Activity nodes, writing one ECLAIMDENIALMAST row per bill and one eClaimFullypaid or
    ''' ECLAIMDENIAL row per activity, and ends with a Remittancelog row. It returns Nothing on
    ''' success, "This File is already Processed.." for a duplicate, and the exception message after
    ''' a rollback.
    ''' </summary>
    Public Function LoadXMLfile(ByVal _EclaimRemitanceLoadxmlDto As Cylaza.Sysatro.CAS.Core.EclaimRemitanceLoadxmlDto, ByVal Rtnerrstr As String) As String

        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions

        Dim dtmulti As New DataTable
        Dim DsRemcheck As New DataTable

        Dim drmulti As DataRow
        Dim DsRem As New DataTable

        Dim dttrans As New DataTable
        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection
        Dim objdataReader1 As OleDbDataReader
        Dim objDbtransaction As OleDbTransaction

        Dim XMLDocUti As System.Xml.XmlDocument
        Dim XMLDocUtiDenial As System.Xml.XmlDocument
        Dim XMLDocUtiActivity As System.Xml.XmlDocument

        Dim Errappend As String
        Dim errdescr As String
        Dim Recount As Integer
        Dim Proclaimval As String
        Dim DenialClaimval As String
        Dim Timecount As Integer
        Dim billno As String
        Dim billdt As Date
        Dim insrefno As String
        Dim Netamt As String
        Dim ProdcptCode As String
        Dim DenialCode As String
        Dim RMAlllast As String
        Dim ActyEndtype As String
        Dim Actendate As String
        Dim Actenddt As Date
        Dim Submitdate As String
        Dim UnProcessedstr As Integer
        Dim UnProcessedstr1 As Nullable(Of Int32)
        Dim DenialNode As Nullable(Of Int32)
        Dim DenialNode1 As Nullable(Of Int32)
        Dim RemitNo As Long
        Dim RemitNo1 As Integer
        Dim mdmNo As String
        Dim Codevalue As String
        Dim DenialValue As String
        Dim cashptitem As Integer
        Dim cashnetamt As String
        Dim ninccode As String
        Dim mBillno As String
        Dim strMulti As String
        Dim ProdDesc As String
        Dim sDescr As String
        Dim insslno As String
        Dim tpa, incode, pocode As String
        Dim stype As String
        Dim oDBFunctions1 As New ClassDbFunctions
        Dim mpatno As String
        Dim sfilesubid As String
        Dim strDeductreward As String
        Dim copayamt As String
        Dim correctionamt As Double
        Dim Sserialno As Integer
        Dim mpatname As String
        Dim twohosCode As String = ""
        Dim rem_no As String


        dttrans = New DataTable
        DsRem = New DataTable
        DsRemcheck = New DataTable

        Dim copinres() As String
        Dim billsplit() As String
        Dim procode As String

        XMLDocUtiDenial = _EclaimRemitanceLoadxmlDto.XMLDoc
        Recount = 0
        Rtnerrstr = ""

        Dim hosCode As String = ""
        Dim strnetamt As String
        Dim zpt As String
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If
        'Database Connect
        strConnectionString = objclassConnection.GetConnectionString
        objDbConnection.ConnectionString = strConnectionString
        ' The connection is opened and the transaction started before the Try block. A failure at
        ' this point therefore reaches the caller as an exception, not as a returned message, and
        ' it is not logged here.
        objDbConnection.Open()
        objDbCommand.Connection = objDbConnection
        ' hosCode holds the CentralHospital flag, not a hospital code. Only "Y" makes the queries
        ' below filter on, and stamp rows with, the session hoCode.
        hosCode = System.Web.HttpContext.Current.Session("CentralHospital")

        ' Every command below is enlisted in this transaction. A failure at any claim therefore
        ' undoes the header and every line written before it, and a half-loaded file is never
        ' committed.
        objDbtransaction = objDbConnection.BeginTransaction()
        objDbCommand.Transaction = objDbtransaction
        Try
            If hosCode = "Y" Then
                ' A file counts as already loaded when a header exists with the same file name
                ' (compared upper-cased and trimmed), the same record count, the same transaction
                ' time to the minute and the same sender. For a central hospital only the session
                ' hospital's headers count. Ttansdate must be in the form dd/MM/yyyy hh24:mi.
                sSql = "Select Count(*) Count From EclaimRemitance where Upper(Trim(Filename))='" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename.ToUpper()) & "' and  REC_COUNT = " & _EclaimRemitanceLoadxmlDto.RecordCount & " and  TRANS_DATE =  To_Date('" & SqlText(_EclaimRemitanceLoadxmlDto.Ttansdate) & "','dd/MM/yyyy hh24:mi ') and  SENDERID = '" & SqlText(_EclaimRemitanceLoadxmlDto.SenderID) & "' and mh_code= '" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            Else
                sSql = "Select Count(*) Count From EclaimRemitance where Upper(Trim(Filename))='" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename.ToUpper()) & "' and  REC_COUNT = " & _EclaimRemitanceLoadxmlDto.RecordCount & " and  TRANS_DATE =  To_Date('" & SqlText(_EclaimRemitanceLoadxmlDto.Ttansdate) & "','dd/MM/yyyy hh24:mi ') and  SENDERID = '" & SqlText(_EclaimRemitanceLoadxmlDto.SenderID) & "' "

            End If
            objDbCommand.CommandText = sSql
            ' Reset clears both the rows and the columns, so the table can be loaded again from a
            ' query of a different shape. DsRem relies on the same reset each time it is reused
            ' below.
            DsRemcheck.Reset()

            Using objdataReader = objDbCommand.ExecuteReader()
                DsRemcheck.Load(objdataReader)
            End Using

            If DsRemcheck.Rows.Count > 0 Then
                RemitNo1 = IIf(IsDBNull(DsRemcheck.Rows(0)("Count")) = True, 0, DsRemcheck.Rows(0)("Count"))
            End If
            If RemitNo1 > 0 Then
                Rtnerrstr = "This File is already Processed.."
                ' Exit Function still runs Finally, which closes the connection. Nothing has been
                ' written yet, so the uncommitted transaction holds no changes.
                LoadXMLfile = Rtnerrstr
                Exit Function
            End If

            ' The new number is the highest existing REM_NO plus one, counted per hospital in a
            ' central setup, so two hospitals can each hold a remittance 1. This value is used for
            ' the header, the master rows, every line and the log row.
            sSql = "Select Nvl(Max(REM_NO),0)+1  Rmno From EclaimRemitance "
            If hosCode = "Y" Then
                sSql = sSql & " where MH_CODE='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If

            objDbCommand.CommandText = sSql
            DsRem.Reset()

            Using objdataReader = objDbCommand.ExecuteReader()
                DsRem.Load(objdataReader)
            End Using
            If DsRem.Rows.Count > 0 Then
                RemitNo = IIf(IsDBNull(DsRem.Rows(0)("Rmno")) = True, 1, DsRem.Rows(0)("Rmno"))
            End If

            ' The duplicate check used minute precision, but the inserts use an hh24:mi:ss mask.
            ' Appending ":00" fills the seconds, so a transaction time of 14:30 is stored as
            ' 14:30:00.
            Submitdate = _EclaimRemitanceLoadxmlDto.Ttansdate + ":00"

            If hosCode = "Y" Then
                ' A central header also records the session hoCode. That is what lets the
                ' per-hospital duplicate check and the REM_NO numbering find it again later.
                sSql = "Insert into EclaimRemitance (REM_NO,SENDERID,FILENAME,Trans_Date,Rec_Count,ERC_UScode,MH_CODE) "
                sSql = sSql & "Values  ("
                sSql = sSql & RemitNo & ","
                sSql = sSql & "'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','"
                sSql = sSql & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "',"
                sSql = sSql & "To_date('" & SqlText(Submitdate) & "','dd/MM/yyyy hh24:mi:ss'),"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.RecordCount & ",'"
                ' UserID and RecordCount are written as they stand. RecordCount lands unquoted in
                ' a numeric column, and UserID lands inside quotes as ERC_UScode.
                sSql = sSql & _EclaimRemitanceLoadxmlDto.UserID & "','"
                sSql = sSql & System.Web.HttpContext.Current.Session("hoCode") & "')"
            Else
                sSql = "Insert into EclaimRemitance (REM_NO,SENDERID,FILENAME,Trans_Date,Rec_Count,ERC_UScode) "
                sSql = sSql & "Values  ("
                sSql = sSql & RemitNo & ","
                sSql = sSql & "'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','"
                sSql = sSql & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "',"
                sSql = sSql & "To_date('" & SqlText(Submitdate) & "','dd/MM/yyyy hh24:mi:ss'),"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.RecordCount & ",'"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.UserID & "')"
            End If
            objDbCommand.CommandText = sSql
            objDbCommand.ExecuteNonQuery()

            Dim hosid2 As String = ""
            sSql = ""
            ' Only Claim elements directly under the Remittance.Advice root are read. If there are
            ' none, the load still commits, with just the header and the log row.
            For Each valNode As Xml.XmlNode In _EclaimRemitanceLoadxmlDto.XMLDoc.SelectNodes("/Remittance.Advice/Claim")
                hosid2 = ""
                billno = ""
                ProdcptCode = ""
                DenialCode = ""
                ninccode = ""
                ninccode = valNode.Item("ID").InnerText
                ninccode = Trim(ninccode)
                ' A claim is handled only when its ID starts with one of the five module codes,
                ' and every other claim is skipped without error. An ID shorter than three
                ' characters makes Substring throw, which rolls back the whole load.
                mBillno = ninccode.Substring(0, 3)
                If mBillno = "OPC" Or mBillno = "IPC" Or mBillno = "OPR" Or mBillno = "BIL" Or mBillno = "PBL" Then
                    ' The ID is split on "-", and at least four parts are needed. Part 0 is the
                    ' module, part 2 is the bill prefix that is compared with the first four
                    ' characters of a serial number, and part 3 is the bill number. For
                    ' "OPC-X-XX01-A500" this gives module "OPC", prefix "XX01" and number "A500".
                    ' Part 1 is not read.
                    billsplit = Split(ninccode, "-")
                    mBillno = Trim(billsplit(2))
                    mBillno = Trim(mBillno)
                    Dim runnoflag As String

                    Dim refbillno As String = ""
                    runnoflag = "N"
                    mdmNo = billsplit(3)
                    ' A leading "A" marks a top-up claim. The letter is dropped, so "A500" becomes
                    ' "500", and runnoflag "Y" is stored as ECC_TopUpClaim and selects the
                    ' copay-deducted insurance link in the patient lookups.
                    If mdmNo.StartsWith("A") Then
                        mdmNo = mdmNo.Substring(1)
                        runnoflag = "Y"
                    End If
                    ' Line breaks inside the XML text are removed before trimming, so a number
                    ' split across lines still joins to its bill.
                    mdmNo = mdmNo.Replace(vbCrLf, "")
                    mdmNo = Trim(mdmNo)

                    If hosCode = "Y" Then
                        Dim filehoc As String = ""
                        ' The first two characters of the prefix name the hospital that produced
                        ' the bill. Part 2 needs at least four characters here, or the Substring
                        ' calls throw and the load rolls back.
                        filehoc = billsplit(2).Substring(0, 2)

                        '-----------------------------
                        If filehoc = System.Web.HttpContext.Current.Session("hoCode") Then
                            refbillno = billsplit(2) & mdmNo
                            hosid2 = ""
                        Else
                            ' A bill from another hospital is stored under the session hospital:
                            ' its two-character code replaces the first two characters of the
                            ' prefix. With hoCode "H1", prefix "H2AB" and number "500", refbillno
                            ' becomes "H1AB500", hosid2 keeps "H2AB500", and mBillno becomes
                            ' "H1AB" for the bill-table lookups.
                            refbillno = System.Web.HttpContext.Current.Session("hoCode") & billsplit(2).Substring(2, 2) & mdmNo
                            hosid2 = billsplit(2) & mdmNo
                            mBillno = refbillno.Substring(0, 4)
                        End If

                    Else
                        ' Outside a central setup the prefix is kept as it is, so prefix "XX01"
                        ' and number "500" give refbillno "XX01500". Getwriteoffdetails later
                        ' splits this back into its first four characters and the rest.
                        refbillno = billsplit(2) & mdmNo
                    End If
                    ' These values are later placed inside single-quoted SQL literals, so their
                    ' apostrophes are doubled first. refbillno is quoted without a second SqlText
                    ' call further on.
                    refbillno = SqlText(refbillno)
                    hosid2 = SqlText(hosid2)
                    mdmNo = SqlText(mdmNo)
                    mBillno = SqlText(mBillno)

                    refbillno = refbillno.Replace(vbCrLf, "")

                    stype = billsplit(0)
                    ' PaymentReference and IDPayer are required. A claim without either makes Item
                    ' return Nothing, InnerText then throws, and the whole file is rolled back.
                    insrefno = valNode.Item("PaymentReference").InnerText
                    mpatno = valNode.Item("IDPayer").InnerText

                    Dim dpayDate As Date
                    Dim spayDate As String
                    ' Item returns Nothing when the claim has no DateSettlement element. Reading
                    ' InnerText then throws, and the catch treats that as an absent date instead
                    ' of failing the load.
                    Try
                        spayDate = valNode.Item("DateSettlement").InnerText
                    Catch ex As Exception
                        spayDate = ""
                    End Try


                    If Not spayDate = "" Then
                        ' Only the first ten characters, the dd/MM/yyyy part, are converted, so
                        ' any time in the element is dropped. Getwriteoffdetails matches PAYDATE
                        ' to the second, so its caller must pass the same value that is stored
                        ' here.
                        spayDate = spayDate.Substring(0, 10)
                    End If
                    If Not spayDate = "" Then
                        oDBFunctions.ConvertToDate(spayDate, dpayDate, "dd/MM/yyyy")
                    Else
                        ' Without a settlement date, the pay date stored for every master row of
                        ' this claim comes from the DTO's Trdate.
                        dpayDate = _EclaimRemitanceLoadxmlDto.Trdate
                    End If

                    For Each actNode As System.Xml.XmlNode In valNode.SelectNodes("Activity")
                        ' SelectSingleNode returns Nothing when the activity has no DenialCode
                        ' child. That absence, not an empty code, is what sends the activity to
                        ' the fully-paid table below.
                        Dim element As System.Xml.XmlElement = actNode.SelectSingleNode("DenialCode")
                        Dim aa As String = actNode.Item("Start").InnerText.Trim
                        Dim sActyEnddate As String
                        Dim aa1 As String
                        sActyEnddate = aa
                        ' Start must hold at least ten characters after trimming. A shorter value
                        ' makes Substring throw and rolls back the load. Only the date part
                        ' becomes BILLDATE on the line rows.
                        aa1 = sActyEnddate.Substring(0, 10)
                        ActyEndtype = actNode.Item("Code").InnerText


                        Dim strFileID As String
                        strFileID = actNode.Item("ID").InnerText
                        Dim sinssplit As String()
                        Dim firstpart As String
                        ' An activity ID such as "7-3" is stored as EFC/EDC_Activityno "7" and
                        ' Activityid "3". An ID without "-" goes whole into Activityid, with an
                        ' empty activity number.
                        If strFileID.Contains("-") Then
                            sinssplit = Split(strFileID, "-")
                            firstpart = sinssplit(1)
                            sfilesubid = sinssplit(0)
                        Else
                            firstpart = strFileID
                            sfilesubid = ""
                        End If
                        If (element Is Nothing) Then
                            DenialCode = ""
                        Else
                            DenialCode = actNode.Item("DenialCode").InnerText
                        End If

                        ' Net and PaymentAmount must be present on every activity. They are kept
                        ' as text here and read with Val, so a non-numeric value counts as 0.
                        Netamt = actNode.Item("Net").InnerText
                        copayamt = actNode.Item("PaymentAmount").InnerText  'correction copayamt

                        'ProcedureCode
                        ProdcptCode = actNode.Item("Code").InnerText
                        ' Both description lookups open their own connections, so they run outside
                        ' this transaction and see only committed code tables.
                        sDescr = Getprodesc(actNode.Item("Code").InnerText, ProdDesc)
                        If Not ProdDesc = "" Then
                            Rtnerrstr = ProdDesc
                            Exit Function
                        End If
                        sDescr = Getdenialdesc(DenialCode, ProdDesc)
                        If Not ProdDesc = "" Then
                            Rtnerrstr = ProdDesc
                            Exit Function
                        End If
                        'End of ProcedureCode

                        If Not aa1 = "" Then
                            oDBFunctions.ConvertToDate(aa1, Actenddt, "dd/MM/yyyy")
                        Else
                            Rtnerrstr = "Enter Agreement From Date.."
                            LoadXMLfile = Rtnerrstr
                            Exit Function
                        End If
                        ' rem_no holds the bill number of the previous activity. A master row is
                        ' written only when the number changes, so consecutive activities of one
                        ' bill share a single ECLAIMDENIALMAST row.
                        If Not rem_no = mdmNo Then
                            UnProcessedstr = 0
                            If hosCode = "Y" Then
                                sSql = "Select  Count(BILLNO) subcount  from   ECLAIMDENIALMAST  where billno= '" & Trim(refbillno) & "' and MODULE='" & SqlText(stype) & "' and mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "'"
                            Else
                                sSql = "Select  Count(BILLNO) subcount  from   ECLAIMDENIALMAST  where billno= '" & Trim(refbillno) & "' and MODULE='" & SqlText(stype) & "' "
                            End If

                            objDbCommand.CommandText = sSql
                            ' DsRem is reset before each reuse, so columns from the header query
                            ' or an earlier lookup do not carry over into the count.
                            DsRem.Reset()

                            Using objdataReader = objDbCommand.ExecuteReader()
                                DsRem.Load(objdataReader)
                            End Using
                            If DsRem.Rows.Count > 0 Then
                                UnProcessedstr = IIf(IsDBNull(DsRem.Rows(0)("subcount")) = True, 0, DsRem.Rows(0)("subcount"))

                            End If
                            ' INSSUBNO is the number of earlier master rows for this bill and
                            ' module plus two. The first remittance for a bill is stored as 2, the
                            ' next as 3, and so on.
                            UnProcessedstr = UnProcessedstr + 2
                            ' The name and insurer codes are cleared so that a bill matching no
                            ' row below is written with empty values instead of those of the
                            ' previous bill.
                            mpatname = ""
                            incode = ""
                            tpa = ""
                            pocode = ""
                            If stype = "IPC" Then
                                'Discharge
                                sSql = "select   patient.pt_no ,(patient.PTC_PTNAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from   Disbillmast  ,Patinsurance, Ipadmiss ,patient where Disbillmast.Ip_No = Ipadmiss.Ip_No and  PATIENT.PT_NO=DISBILLMAST.PT_NO "
                                ' For a top-up line the insurer is taken from the copay-deducted
                                ' insurance serial on the discharge bill. Otherwise it comes from
                                ' the admission's insurance serial.
                                If runnoflag = "Y" Then
                                    sSql = sSql + " and Disbillmast.DMC_COPAYDED_INSSLNO = Patinsurance.Ins_Slno "
                                Else
                                    sSql = sSql + " and Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno "
                                End If
                                sSql = sSql + " And Disbillmast.dm_no='" + mdmNo + "'"
                                ' Matching on the first four characters of DMC_SLNO as well as
                                ' DM_NO separates bills that share a number but belong to
                                ' different series or hospitals.
                                sSql = sSql + " And substr(disbillmast.dmc_slno,1,4)='" + mBillno + "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and Disbillmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If


                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using

                                ' Only the first matching row is used, and DBNull columns become
                                ' empty strings so that the string concatenation in the inserts
                                ' does not fail.
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If


                            ElseIf stype = "OPC" Then
                                'Reciepts
                                sSql = "Select   patient.pt_no ,(patient.PTC_PTNAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code   "
                                sSql = sSql + " from opbillmast ,Patinsurance,patient where  PATIENT.PT_NO=OPBILLMAST.PT_NO and OPBILLMAST.OP_NO='" & Trim(mdmNo) & "'  "
                                ' Outpatient bills choose between the copay-deducted and the
                                ' ordinary insurance serial in the same way as discharge bills.
                                If runnoflag = "Y" Then
                                    sSql = sSql + " and  OPBILLMAST.OPC_COPAYDED_INSSLNO=PATINSURANCE.INS_SLNO "
                                Else
                                    sSql = sSql + " and  OPBILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO "
                                End If
                                sSql = sSql + " and substr(OPBILLMAST.OPC_SLNO,1,4)='" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and opbillmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If
                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using

                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            ElseIf stype = "PBL" Then
                                ' Pharmacy bills carry their own patient number and name, so no
                                ' patient table join is needed.
                                sSql = " Select   Pbillmast.pt_no ,(Pbillmast.HOC_PTNAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from Pbillmast ,Patinsurance where  PBILLMAST.BM_NO= '" & Trim(mdmNo) & "'  "
                                If runnoflag = "Y" Then
                                    sSql = sSql + "  and PBILLMAST.BMC_COPAYDED_INSSLNO=PATINSURANCE.INS_SLNO "
                                Else
                                    sSql = sSql + "  and PBILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO "
                                End If
                                sSql = sSql + " and substr(Pbillmast.BMC_SLNO,1,4 )= '" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and pbillmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If

                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            ElseIf stype = "BIL" Then
                                sSql = " Select   billmast.pt_no ,(billmast.PTC_NAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from billmast ,Patinsurance where   BILLMAST.BM_NO= '" & Trim(mdmNo) & "' "
                                ' Billing and receipt lookups always join on the bill's own
                                ' INS_SLNO, whatever runnoflag holds.
                                sSql = sSql + " and  BILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO "
                                sSql = sSql + " and substr(billmast.BMC_SLNO,1,4 )= '" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and billmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If
                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            ElseIf stype = "OPR" Then
                                sSql = " Select   Receiptmast.pt_no ,(Receiptmast.PTC_NAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from Receiptmast ,Patinsurance where    Receiptmast.RPC_NO= '" & Trim(mdmNo) & "' "
                                sSql = sSql + " and Receiptmast.INS_SLNO=PATINSURANCE.INS_SLNO "
                                sSql = sSql + "   and substr(Receiptmast.RPC_SLNO,1,4 )= '" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and Receiptmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If
                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            End If


                            If hosCode = "Y" Then
                                ' SUBMISSIONDATE is the server's current time and paydate is the
                                ' settlement date worked out above. Both use an invariant-culture
                                ' AM/PM designator to fit the hh:mi:ss AM mask, so 14:30:00 is
                                ' written as "02:30:00 PM". ecc_xmlBillno keeps the original
                                ' number of a bill from another hospital.
                                sSql = "insert into ECLAIMDENIALMAST(SENDERID,Filename,SUBMISSIONDATE,billno,REM_NO,INSSUBNO,MODULE,paydate,ECC_TopUpClaim,MH_CODE,ecc_xmlBillno  ) " _
                                 & "values('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) _
                                 & "','" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "'," _
                                 & "To_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) _
                                 & "','dd/MM/yyyy hh:mi:ss AM'),'" & Trim(refbillno) & "'," _
                                 & RemitNo & "," & UnProcessedstr & ",'" & SqlText(Trim(stype)) & "',To_date('" & dpayDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) _
                                 & "','dd/MM/yyyy hh:mi:ss AM'),'" & runnoflag & "','" & System.Web.HttpContext.Current.Session("hoCode") & "','" & hosid2 & "') "

                            Else
                                sSql = "insert into ECLAIMDENIALMAST(SENDERID,Filename,SUBMISSIONDATE,billno,REM_NO,INSSUBNO,MODULE,paydate,ECC_TopUpClaim ) " _
                              & "values('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) _
                              & "','" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "'," _
                              & "To_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) _
                              & "','dd/MM/yyyy hh:mi:ss AM'),'" & Trim(refbillno) & "'," _
                              & RemitNo & "," & UnProcessedstr & ",'" & SqlText(Trim(stype)) & "',To_date('" & dpayDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),'" & runnoflag & "') "

                            End If

                            objDbCommand.CommandText = sSql
                            objDbCommand.ExecuteNonQuery()


                        End If


                        ' An activity without a DenialCode element is treated as fully paid. Its
                        ' Net amount goes into eClaimFullypaid, and no serial number or correction
                        ' amount is recorded.
                        If DenialCode = "" Then
                            ''Response with full paid 
                            strnetamt = Netamt
                            ' The patient name is inserted without SqlText, so apostrophes are
                            ' removed instead of doubled, and a stored name never contains one.
                            mpatname = mpatname.Replace("'", "")
                            If hosCode = "Y" Then
                                sSql = "insert into eClaimFullypaid(SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,IDPAYER,NETAMOUNT,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo,Po_code,Activityid,ECC_TopUpClaim,EFC_Activityno,MH_CODE,efc_xmlBillno  )" _
                                 & "values ('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                 & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), " _
                                 & "'" & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(mpatno) & "'," _
                                 & Val(strnetamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & ",'" _
                                 & Trim(pocode) & "','" & SqlText(Trim(firstpart)) & "','" & runnoflag & "','" & SqlText(sfilesubid) & "','" & System.Web.HttpContext.Current.Session("hoCode") & "','" & hosid2 & "')"
                            Else
                                sSql = "insert into eClaimFullypaid(SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,IDPAYER,NETAMOUNT,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo,Po_code,Activityid,ECC_TopUpClaim,EFC_Activityno )" _
                                 & "values ('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                 & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), '" _
                                 & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(mpatno) & "'," _
                                 & Val(strnetamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & ",'" _
                                 & Trim(pocode) & "','" & SqlText(Trim(firstpart)) & "','" & runnoflag & "','" & SqlText(sfilesubid) & "')"
                            End If
                            objDbCommand.CommandText = sSql
                            objDbCommand.ExecuteNonQuery()

                        Else
                            ' The serial number restarts at each new bill, so the denial lines of
                            ' one bill are numbered 1, 2, 3 in file order.
                            If Not rem_no = mdmNo Then
                                Sserialno = 0
                            End If
                            correctionamt = 0
                            ' In this branch NETAMOUNT must end up as the unpaid part of Net. The
                            ' calculation differs depending on whether PaymentAmount is negative.
                            If Val(copayamt) < 0 Then
                                strDeductreward = Math.Abs(Val(copayamt))
                                If Not (Math.Abs(Val(Netamt)) = Val(strDeductreward)) Then
                                    Dim strdeduct As String
                                    strdeduct = Val(Netamt) - Val(copayamt)

                                    ' Net 100 with PaymentAmount -20 gives strdeduct 120, which
                                    ' exceeds 100, so Netamt stays 100. Net -100 with -20 gives
                                    ' -80, which exceeds -100, so Netamt becomes 100.
                                    If Val(strdeduct) > Val(Netamt) Then
                                        Netamt = Math.Abs(Val(Netamt))
                                    Else
                                        Netamt = Val(Netamt) - Val(copayamt)
                                    End If

                                Else
                                    ' When Net and PaymentAmount have the same size, for example
                                    ' -50 and -50, Netamt is the absolute value, 50.
                                    Netamt = Math.Abs(Val(Netamt))
                                End If

                            Else
                                ' With a zero or positive payment, the unpaid part is Net minus
                                ' the payment. Net 100 with PaymentAmount 60 stores NETAMOUNT 40,
                                ' and Getloadremitance later shows net 100 and rejected 40.
                                Netamt = Val(Netamt) - Val(copayamt)
                            End If

                            Sserialno = Sserialno + 1

                            ' An overpayment leaves Netamt negative, and its size is kept as
                            ' CORRECTIONCOPAY. Net 30 with PaymentAmount 50 stores NETAMOUNT -20
                            ' and CORRECTIONCOPAY 20.
                            If Val(Netamt) < 0 Then
                                correctionamt = Math.Abs(Val(Netamt))
                            Else
                                correctionamt = 0
                            End If

                            'response with partial pay
                            mpatname = mpatname.Replace("'", "")
                            If hosCode = "Y" Then
                                ' copay receives PaymentAmount exactly as read, including a
                                ' negative value, while NETAMOUNT receives the adjusted Netamt.
                                ' The summary queries add the two to rebuild the claimed amount.
                                sSql = "insert into ECLAIMDENIAL(serialno,SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,DENIALCODE,IDPAYER,NETAMOUNT,copay,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo " _
                                 & ",Po_code,Activityid,CORRECTIONCOPAY,ECC_TopUpClaim,EDC_Activityno,MH_CODE,edc_xmlBillno )" _
                                 & "values (" & Sserialno & ",'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                 & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), " _
                                 & "'" & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(Trim(DenialCode)) & "','" & SqlText(Trim(mpatno)) & "'," _
                                 & Netamt & "," & Val(copayamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & "," _
                                 & "'" & Trim(pocode) & "', '" & SqlText(Trim(firstpart)) & "'," & correctionamt & ",'" & runnoflag & "','" & SqlText(sfilesubid) & "','" & System.Web.HttpContext.Current.Session("hoCode") & "','" & hosid2 & "')"
                            Else
                                sSql = "insert into ECLAIMDENIAL(serialno,SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,DENIALCODE,IDPAYER,NETAMOUNT,copay,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo " _
                                     & ",Po_code,Activityid,CORRECTIONCOPAY,ECC_TopUpClaim,EDC_Activityno)" _
                                     & "values (" & Sserialno & ",'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                     & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), " _
                                     & "'" & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(Trim(DenialCode)) & "','" & SqlText(Trim(mpatno)) & "'," _
                                     & Netamt & "," & Val(copayamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & "," _
                                     & "'" & Trim(pocode) & "', '" & SqlText(Trim(firstpart)) & "'," & correctionamt & ",'" & runnoflag & "','" & SqlText(sfilesubid) & "')"
                            End If
                            objDbCommand.CommandText = sSql
                            objDbCommand.ExecuteNonQuery()
                        End If
                        ' rem_no is never cleared between claims. A claim whose bill number equals
                        ' the previous claim's therefore adds its lines under the existing master
                        ' row and continues its serial numbers.
                        rem_no = mdmNo
                    Next

                End If
            Next

            '----------------------------------------------------------------------------------------------
            Proclaimval = "Success"
            ' The log row is written only after every claim has succeeded, inside the same
            ' transaction, so it is committed or rolled back together with the data it describes.
            sSql = "Insert into Remittancelog (REM_NO,SENDERID,FILEID,FILENAME,Trans_Date,Rec_Count,RLC_UScode,RLC_DOWNLOADSTATUS,RLC_REASON,MH_CODE) "
            sSql = sSql & "Values  ("
            sSql = sSql & RemitNo & ","
            sSql = sSql & "'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','"
            ' FileID is not passed through SqlText, unlike the sender and file name, so it is
            ' inserted exactly as the DTO holds it.
            sSql = sSql & _EclaimRemitanceLoadxmlDto.FileID & "','"
            sSql = sSql & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "',"
            sSql = sSql & "To_date('" & SqlText(Submitdate) & "','dd/MM/yyyy hh24:mi:ss'),"
            sSql = sSql & _EclaimRemitanceLoadxmlDto.RecordCount & ",'"
            sSql = sSql & _EclaimRemitanceLoadxmlDto.UserID & "','"
            sSql = sSql & Proclaimval & "','"
            sSql = sSql & Rtnerrstr & "','"
            ' MH_CODE takes the session hoCode even when the setup is not central, unlike the
            ' header insert above.
            sSql = sSql & System.Web.HttpContext.Current.Session("hoCode") & "')"

            objDbCommand.CommandText = sSql
            objDbCommand.ExecuteNonQuery()
            '------------------------------------------------------------------------------------------------


            objDbtransaction.Commit()
            ' Nothing tells the caller that the load committed. Any returned text is either the
            ' duplicate message or an exception message.
            LoadXMLfile = Nothing
        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback undoes the header, master, line and log inserts together, so a failed file
            ' can be loaded again later without tripping the duplicate check.
            objDbtransaction.Rollback()
            errdescr = ex.Message
            Proclaimval = "Failed"
            LoadXMLfile = errdescr
        Finally
            ' Closing here also covers the duplicate-file exit. The Dispose calls that follow
            ' release the command and the connection.
            objDbConnection.Close()
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same loading steps as LoadXMLfile but writes to the dummy copies of the header,
    ''' master, fully-paid and denial tables, which GetRemitanceDummyDetails reads. No Remittancelog
    ''' row is written. It returns Nothing on success, the duplicate message for a file already in
    ''' the dummy header table, or the exception message after a rollback.
    ''' </summary>
    Public Function LoaddummyXMLfile(ByVal _EclaimRemitanceLoadxmlDto As Cylaza.Sysatro.CAS.Core.EclaimRemitanceLoadxmlDto, ByVal Rtnerrstr As String) As String

        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions

        Dim dtmulti As New DataTable
        Dim DsRemcheck As New DataTable

        Dim drmulti As DataRow
        Dim DsRem As New DataTable

        Dim dttrans As New DataTable
        Dim sSql As String = ""
        Dim strConnectionString As String 'Database Connection
        Dim objdataReader1 As OleDbDataReader
        Dim objDbtransaction As OleDbTransaction

        Dim XMLDocUti As System.Xml.XmlDocument
        Dim XMLDocUtiDenial As System.Xml.XmlDocument
        Dim XMLDocUtiActivity As System.Xml.XmlDocument

        Dim Errappend As String
        Dim errdescr As String
        Dim Recount As Integer
        Dim Proclaimval As String
        Dim DenialClaimval As String
        Dim Timecount As Integer
        Dim billno As String
        Dim billdt As Date
        Dim insrefno As String
        Dim Netamt As String
        Dim ProdcptCode As String
        Dim DenialCode As String
        Dim RMAlllast As String
        Dim ActyEndtype As String
        Dim Actendate As String
        Dim Actenddt As Date
        Dim Submitdate As String
        Dim UnProcessedstr As Integer
        Dim UnProcessedstr1 As Nullable(Of Int32)
        Dim DenialNode As Nullable(Of Int32)
        Dim DenialNode1 As Nullable(Of Int32)
        Dim RemitNo As Long
        Dim RemitNo1 As Integer
        Dim mdmNo As String
        Dim Codevalue As String
        Dim DenialValue As String
        Dim cashptitem As Integer
        Dim cashnetamt As String
        Dim ninccode As String
        Dim mBillno As String
        Dim strMulti As String
        Dim ProdDesc As String
        Dim sDescr As String
        Dim insslno As String
        Dim tpa, incode, pocode As String
        Dim stype As String
        Dim oDBFunctions1 As New ClassDbFunctions
        Dim mpatno As String
        Dim sfilesubid As String
        Dim strDeductreward As String
        Dim copayamt As String
        Dim correctionamt As Double
        Dim Sserialno As Integer
        Dim mpatname As String
        Dim twohosCode As String = ""
        Dim rem_no As String


        dttrans = New DataTable
        DsRem = New DataTable
        DsRemcheck = New DataTable

        Dim copinres() As String
        Dim billsplit() As String
        Dim procode As String

        XMLDocUtiDenial = _EclaimRemitanceLoadxmlDto.XMLDoc
        Recount = 0
        Rtnerrstr = ""

        Dim hosCode As String = ""
        Dim strnetamt As String
        Dim zpt As String
        strMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If
        'Database Connect
        strConnectionString = objclassConnection.GetConnectionString
        objDbConnection.ConnectionString = strConnectionString
        objDbConnection.Open()
        objDbCommand.Connection = objDbConnection
        hosCode = System.Web.HttpContext.Current.Session("CentralHospital")

        ' As in the live loader, all dummy inserts share this transaction, so a failure at any
        ' claim leaves the dummy tables unchanged.
        objDbtransaction = objDbConnection.BeginTransaction()
        objDbCommand.Transaction = objDbtransaction
        Try
            If hosCode = "Y" Then
                ' The duplicate check looks only at the dummy header table, so a file already
                ' loaded for real can still be loaded here, and the other way round.
                sSql = "Select Count(*) Count From EclaimRemitancedummy where Upper(Trim(Filename))='" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename.ToUpper()) & "' and  REC_COUNT = " & _EclaimRemitanceLoadxmlDto.RecordCount & " and  TRANS_DATE =  To_Date('" & SqlText(_EclaimRemitanceLoadxmlDto.Ttansdate) & "','dd/MM/yyyy hh24:mi ') and  SENDERID = '" & SqlText(_EclaimRemitanceLoadxmlDto.SenderID) & "' and mh_code= '" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            Else
                sSql = "Select Count(*) Count From EclaimRemitancedummy where Upper(Trim(Filename))='" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename.ToUpper()) & "' and  REC_COUNT = " & _EclaimRemitanceLoadxmlDto.RecordCount & " and  TRANS_DATE =  To_Date('" & SqlText(_EclaimRemitanceLoadxmlDto.Ttansdate) & "','dd/MM/yyyy hh24:mi ') and  SENDERID = '" & SqlText(_EclaimRemitanceLoadxmlDto.SenderID) & "' "

            End If
            objDbCommand.CommandText = sSql
            DsRemcheck.Reset()

            Using objdataReader = objDbCommand.ExecuteReader()
                DsRemcheck.Load(objdataReader)
            End Using

            If DsRemcheck.Rows.Count > 0 Then
                RemitNo1 = IIf(IsDBNull(DsRemcheck.Rows(0)("Count")) = True, 0, DsRemcheck.Rows(0)("Count"))
            End If
            If RemitNo1 > 0 Then
                Rtnerrstr = "This File is already Processed.."
                LoaddummyXMLfile = Rtnerrstr
                Exit Function
            End If


            ' Dummy numbers come from the dummy header table alone, counted per hospital when
            ' central, and do not depend on the live remittance numbers.
            sSql = "Select Nvl(Max(REM_NO),0)+1  Rmno From EclaimRemitancedummy "
            If hosCode = "Y" Then
                sSql = sSql & " where MH_CODE='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
            End If

            objDbCommand.CommandText = sSql
            DsRem.Reset()

            Using objdataReader = objDbCommand.ExecuteReader()
                DsRem.Load(objdataReader)
            End Using
            If DsRem.Rows.Count > 0 Then
                RemitNo = IIf(IsDBNull(DsRem.Rows(0)("Rmno")) = True, 1, DsRem.Rows(0)("Rmno"))
            End If

            ' The seconds are filled in the same way as for the live header, so the stored time
            ' matches the hh24:mi:ss mask.
            Submitdate = _EclaimRemitanceLoadxmlDto.Ttansdate + ":00"

            If hosCode = "Y" Then
                sSql = "Insert into EclaimRemitancedummy (REM_NO,SENDERID,FILENAME,Trans_Date,Rec_Count,ERC_UScode,MH_CODE) "
                sSql = sSql & "Values  ("
                sSql = sSql & RemitNo & ","
                sSql = sSql & "'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','"
                sSql = sSql & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "',"
                sSql = sSql & "To_date('" & SqlText(Submitdate) & "','dd/MM/yyyy hh24:mi:ss'),"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.RecordCount & ",'"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.UserID & "','"
                sSql = sSql & System.Web.HttpContext.Current.Session("hoCode") & "')"
            Else
                sSql = "Insert into EclaimRemitancedummy (REM_NO,SENDERID,FILENAME,Trans_Date,Rec_Count,ERC_UScode) "
                sSql = sSql & "Values  ("
                sSql = sSql & RemitNo & ","
                sSql = sSql & "'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','"
                sSql = sSql & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "',"
                sSql = sSql & "To_date('" & SqlText(Submitdate) & "','dd/MM/yyyy hh24:mi:ss'),"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.RecordCount & ",'"
                sSql = sSql & _EclaimRemitanceLoadxmlDto.UserID & "')"
            End If
            objDbCommand.CommandText = sSql
            objDbCommand.ExecuteNonQuery()

            Dim hosid2 As String = ""
            sSql = ""
            ' Claims and activities are parsed by the same rules as the live loader, including the
            ' skip for unknown module codes and the leading "A" top-up marker.
            For Each valNode As Xml.XmlNode In _EclaimRemitanceLoadxmlDto.XMLDoc.SelectNodes("/Remittance.Advice/Claim")
                hosid2 = ""
                billno = ""
                ProdcptCode = ""
                DenialCode = ""
                ninccode = ""
                ninccode = valNode.Item("ID").InnerText
                ninccode = Trim(ninccode)
                mBillno = ninccode.Substring(0, 3)
                If mBillno = "OPC" Or mBillno = "IPC" Or mBillno = "OPR" Or mBillno = "BIL" Or mBillno = "PBL" Then
                    billsplit = Split(ninccode, "-")
                    mBillno = Trim(billsplit(2))
                    mBillno = Trim(mBillno)
                    Dim runnoflag As String
                    Dim refbillno As String = ""
                    runnoflag = "N"
                    mdmNo = billsplit(3)
                    If mdmNo.StartsWith("A") Then
                        mdmNo = mdmNo.Substring(1)
                        runnoflag = "Y"
                    End If
                    mdmNo = mdmNo.Replace(vbCrLf, "")
                    mdmNo = Trim(mdmNo)

                    ' The same re-prefixing applies: a bill from another hospital is stored under
                    ' the session hoCode, and its original number is kept in the xmlBillno column.
                    If hosCode = "Y" Then
                        Dim filehoc As String = ""
                        filehoc = billsplit(2).Substring(0, 2)

                        '-----------------------------
                        If filehoc = System.Web.HttpContext.Current.Session("hoCode") Then
                            refbillno = billsplit(2) & mdmNo
                            hosid2 = ""
                        Else
                            refbillno = System.Web.HttpContext.Current.Session("hoCode") & billsplit(2).Substring(2, 2) & mdmNo
                            hosid2 = billsplit(2) & mdmNo
                            mBillno = refbillno.Substring(0, 4)
                        End If


                    Else
                        refbillno = billsplit(2) & mdmNo
                    End If
                    refbillno = SqlText(refbillno)
                    hosid2 = SqlText(hosid2)
                    mdmNo = SqlText(mdmNo)
                    mBillno = SqlText(mBillno)

                    refbillno = refbillno.Replace(vbCrLf, "")

                    stype = billsplit(0)
                    insrefno = valNode.Item("PaymentReference").InnerText
                    mpatno = valNode.Item("IDPayer").InnerText

                    Dim dpayDate As Date
                    Dim spayDate As String
                    Try
                        spayDate = valNode.Item("DateSettlement").InnerText
                    Catch ex As Exception
                        spayDate = ""
                    End Try


                    If Not spayDate = "" Then
                        spayDate = spayDate.Substring(0, 10)
                    End If
                    If Not spayDate = "" Then
                        oDBFunctions.ConvertToDate(spayDate, dpayDate, "dd/MM/yyyy")
                    Else
                        dpayDate = _EclaimRemitanceLoadxmlDto.Trdate
                    End If

                    For Each actNode As System.Xml.XmlNode In valNode.SelectNodes("Activity")
                        Dim element As System.Xml.XmlElement = actNode.SelectSingleNode("DenialCode")
                        Dim aa As String = actNode.Item("Start").InnerText.Trim
                        Dim sActyEnddate As String
                        Dim aa1 As String
                        sActyEnddate = aa
                        aa1 = sActyEnddate.Substring(0, 10)
                        ActyEndtype = actNode.Item("Code").InnerText


                        Dim strFileID As String
                        strFileID = actNode.Item("ID").InnerText
                        Dim sinssplit As String()
                        Dim firstpart As String
                        If strFileID.Contains("-") Then
                            sinssplit = Split(strFileID, "-")
                            firstpart = sinssplit(1)
                            sfilesubid = sinssplit(0)
                        Else
                            firstpart = strFileID
                            sfilesubid = ""
                        End If
                        If (element Is Nothing) Then
                            DenialCode = ""
                        Else
                            DenialCode = actNode.Item("DenialCode").InnerText
                        End If

                        Netamt = actNode.Item("Net").InnerText
                        copayamt = actNode.Item("PaymentAmount").InnerText  'correction copayamt

                        'ProcedureCode
                        ProdcptCode = actNode.Item("Code").InnerText
                        sDescr = Getprodesc(actNode.Item("Code").InnerText, ProdDesc)
                        If Not ProdDesc = "" Then
                            Rtnerrstr = ProdDesc
                            Exit Function
                        End If
                        sDescr = Getdenialdesc(DenialCode, ProdDesc)
                        If Not ProdDesc = "" Then
                            Rtnerrstr = ProdDesc
                            Exit Function
                        End If
                        'End of ProcedureCode

                        If Not aa1 = "" Then
                            oDBFunctions.ConvertToDate(aa1, Actenddt, "dd/MM/yyyy")
                        Else
                            Rtnerrstr = "Enter Agreement From Date.."
                            LoaddummyXMLfile = Rtnerrstr
                            Exit Function
                        End If
                        If Not rem_no = mdmNo Then
                            UnProcessedstr = 0
                            If hosCode = "Y" Then
                                ' INSSUBNO here counts only earlier dummy master rows for the
                                ' bill, so a bill's first dummy load is stored as 2, whatever live
                                ' loads exist.
                                sSql = "Select  Count(BILLNO) subcount  from   ECLAIMDENIALMASTDUMMY  where billno= '" & Trim(refbillno) & "' and MODULE='" & SqlText(stype) & "' and mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "'"
                            Else
                                sSql = "Select  Count(BILLNO) subcount  from   ECLAIMDENIALMASTDUMMY  where billno= '" & Trim(refbillno) & "' and MODULE='" & SqlText(stype) & "' "
                            End If

                            objDbCommand.CommandText = sSql
                            DsRem.Reset()

                            Using objdataReader = objDbCommand.ExecuteReader()
                                DsRem.Load(objdataReader)
                            End Using
                            If DsRem.Rows.Count > 0 Then
                                UnProcessedstr = IIf(IsDBNull(DsRem.Rows(0)("subcount")) = True, 0, DsRem.Rows(0)("subcount"))

                            End If
                            UnProcessedstr = UnProcessedstr + 2
                            mpatname = ""
                            incode = ""
                            tpa = ""
                            pocode = ""
                            If stype = "IPC" Then
                                'Discharge
                                sSql = "select   patient.pt_no ,(patient.PTC_PTNAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from   Disbillmast  ,Patinsurance, Ipadmiss ,patient where Disbillmast.Ip_No = Ipadmiss.Ip_No and  PATIENT.PT_NO=DISBILLMAST.PT_NO "
                                If runnoflag = "Y" Then
                                    sSql = sSql + " and Disbillmast.DMC_COPAYDED_INSSLNO = Patinsurance.Ins_Slno "
                                Else
                                    sSql = sSql + " and Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno "
                                End If
                                sSql = sSql + " And Disbillmast.dm_no='" + mdmNo + "'"
                                sSql = sSql + " And substr(disbillmast.dmc_slno,1,4)='" + mBillno + "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and Disbillmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If


                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using

                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If


                            ElseIf stype = "OPC" Then
                                'Reciepts
                                sSql = "Select   patient.pt_no ,(patient.PTC_PTNAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code   "
                                sSql = sSql + " from opbillmast ,Patinsurance,patient where  PATIENT.PT_NO=OPBILLMAST.PT_NO and OPBILLMAST.OP_NO='" & Trim(mdmNo) & "'  "
                                If runnoflag = "Y" Then
                                    sSql = sSql + " and  OPBILLMAST.OPC_COPAYDED_INSSLNO=PATINSURANCE.INS_SLNO "
                                Else
                                    sSql = sSql + " and  OPBILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO "
                                End If
                                sSql = sSql + " and substr(OPBILLMAST.OPC_SLNO,1,4)='" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and opbillmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If
                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using

                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            ElseIf stype = "PBL" Then
                                sSql = " Select   Pbillmast.pt_no ,(Pbillmast.HOC_PTNAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from Pbillmast ,Patinsurance where  PBILLMAST.BM_NO= '" & Trim(mdmNo) & "'  "
                                If runnoflag = "Y" Then
                                    sSql = sSql + "  and PBILLMAST.BMC_COPAYDED_INSSLNO=PATINSURANCE.INS_SLNO "
                                Else
                                    sSql = sSql + "  and PBILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO "
                                End If
                                sSql = sSql + " and substr(Pbillmast.BMC_SLNO,1,4 )= '" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and pbillmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If

                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            ElseIf stype = "BIL" Then
                                sSql = " Select   billmast.pt_no ,(billmast.PTC_NAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from billmast ,Patinsurance where   BILLMAST.BM_NO= '" & Trim(mdmNo) & "' "
                                sSql = sSql + " and  BILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO "
                                sSql = sSql + " and substr(billmast.BMC_SLNO,1,4 )= '" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and billmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If
                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            ElseIf stype = "OPR" Then
                                sSql = " Select   Receiptmast.pt_no ,(Receiptmast.PTC_NAME)   patname ,Patinsurance.IN_CODE ,Patinsurance.Tp_code ,Patinsurance.Po_code "
                                sSql = sSql + " from Receiptmast ,Patinsurance where    Receiptmast.RPC_NO= '" & Trim(mdmNo) & "' "
                                sSql = sSql + " and Receiptmast.INS_SLNO=PATINSURANCE.INS_SLNO "
                                sSql = sSql + "   and substr(Receiptmast.RPC_SLNO,1,4 )= '" & Trim(mBillno) & "' "
                                If hosCode = "Y" Then
                                    sSql = sSql + " and Receiptmast.mh_code='" & System.Web.HttpContext.Current.Session("hoCode") & "' "
                                End If
                                objDbCommand.CommandText = sSql
                                DsRem.Reset()

                                Using objdataReader = objDbCommand.ExecuteReader()
                                    DsRem.Load(objdataReader)
                                End Using
                                If DsRem.Rows.Count > 0 Then
                                    zpt = IIf(IsDBNull(DsRem.Rows(0)("pt_no")) = True, "", DsRem.Rows(0)("pt_no"))
                                    mpatname = IIf(IsDBNull(DsRem.Rows(0)("patname")) = True, "", DsRem.Rows(0)("patname"))
                                    tpa = IIf(IsDBNull(DsRem.Rows(0)("Tp_code")) = True, "", DsRem.Rows(0)("Tp_code"))
                                    incode = IIf(IsDBNull(DsRem.Rows(0)("IN_CODE")) = True, "", DsRem.Rows(0)("IN_CODE"))
                                    pocode = IIf(IsDBNull(DsRem.Rows(0)("Po_code")) = True, "", DsRem.Rows(0)("Po_code"))
                                End If

                            End If


                            ' The dummy master row records the same submission time, pay date,
                            ' top-up flag and hospital columns as the live master row.
                            If hosCode = "Y" Then
                                sSql = "insert into ECLAIMDENIALMASTDUMMY(SENDERID,Filename,SUBMISSIONDATE,billno,REM_NO,INSSUBNO,MODULE,paydate,ECC_TopUpClaim,MH_CODE,ecc_xmlBillno  ) " _
                                 & "values('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) _
                                 & "','" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "'," _
                                 & "To_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) _
                                 & "','dd/MM/yyyy hh:mi:ss AM'),'" & Trim(refbillno) & "'," _
                                 & RemitNo & "," & UnProcessedstr & ",'" & SqlText(Trim(stype)) & "',To_date('" & dpayDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) _
                                 & "','dd/MM/yyyy hh:mi:ss AM'),'" & runnoflag & "','" & System.Web.HttpContext.Current.Session("hoCode") & "','" & hosid2 & "') "

                            Else
                                sSql = "insert into ECLAIMDENIALMASTDUMMY(SENDERID,Filename,SUBMISSIONDATE,billno,REM_NO,INSSUBNO,MODULE,paydate,ECC_TopUpClaim ) " _
                              & "values('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) _
                              & "','" & SqlText(_EclaimRemitanceLoadxmlDto.txtfilename) & "'," _
                              & "To_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) _
                              & "','dd/MM/yyyy hh:mi:ss AM'),'" & Trim(refbillno) & "'," _
                              & RemitNo & "," & UnProcessedstr & ",'" & SqlText(Trim(stype)) & "',To_date('" & dpayDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),'" & runnoflag & "') "

                            End If

                            objDbCommand.CommandText = sSql
                            objDbCommand.ExecuteNonQuery()


                        End If


                        ' Activities without a DenialCode element go to the dummy fully-paid
                        ' table, with Net stored as given.
                        If DenialCode = "" Then
                            ''Response with full paid 
                            strnetamt = Netamt
                            mpatname = mpatname.Replace("'", "")
                            If hosCode = "Y" Then
                                sSql = "insert into eClaimFullypaiddummy(SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,IDPAYER,NETAMOUNT,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo,Po_code,Activityid,ECC_TopUpClaim,EFC_Activityno,MH_CODE,efc_xmlBillno  )" _
                                 & "values ('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                 & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), " _
                                 & "'" & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(mpatno) & "'," _
                                 & Val(strnetamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & ",'" _
                                 & Trim(pocode) & "','" & SqlText(Trim(firstpart)) & "','" & runnoflag & "','" & SqlText(sfilesubid) & "','" & System.Web.HttpContext.Current.Session("hoCode") & "','" & hosid2 & "')"
                            Else
                                sSql = "insert into eClaimFullypaiddummy(SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,IDPAYER,NETAMOUNT,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo,Po_code,Activityid,ECC_TopUpClaim,EFC_Activityno )" _
                                 & "values ('" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                 & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), '" _
                                 & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(mpatno) & "'," _
                                 & Val(strnetamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & ",'" _
                                 & Trim(pocode) & "','" & SqlText(Trim(firstpart)) & "','" & runnoflag & "','" & SqlText(sfilesubid) & "')"
                            End If
                            objDbCommand.CommandText = sSql
                            objDbCommand.ExecuteNonQuery()

                        Else
                            If Not rem_no = mdmNo Then
                                Sserialno = 0
                            End If
                            correctionamt = 0
                            ' Netamt and CORRECTIONCOPAY come from the same PaymentAmount rules as
                            ' the live loader: Net 100 with a payment of 60 stores 40, and Net 30
                            ' with 50 stores -20 with a correction of 20.
                            If Val(copayamt) < 0 Then
                                strDeductreward = Math.Abs(Val(copayamt))
                                If Not (Math.Abs(Val(Netamt)) = Val(strDeductreward)) Then
                                    Dim strdeduct As String
                                    strdeduct = Val(Netamt) - Val(copayamt)

                                    If Val(strdeduct) > Val(Netamt) Then
                                        Netamt = Math.Abs(Val(Netamt))
                                    Else
                                        Netamt = Val(Netamt) - Val(copayamt)
                                    End If

                                Else
                                    Netamt = Math.Abs(Val(Netamt))
                                End If

                            Else
                                Netamt = Val(Netamt) - Val(copayamt)
                            End If

                            Sserialno = Sserialno + 1

                            If Val(Netamt) < 0 Then
                                correctionamt = Math.Abs(Val(Netamt))
                            Else
                                correctionamt = 0
                            End If

                            'response with partial pay
                            mpatname = mpatname.Replace("'", "")
                            If hosCode = "Y" Then
                                sSql = "insert into ECLAIMDENIALDUMMY(serialno,SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,DENIALCODE,IDPAYER,NETAMOUNT,copay,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo " _
                                 & ",Po_code,Activityid,CORRECTIONCOPAY,ECC_TopUpClaim,EDC_Activityno,MH_CODE,edc_xmlBillno )" _
                                 & "values (" & Sserialno & ",'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                 & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), " _
                                 & "'" & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(Trim(DenialCode)) & "','" & SqlText(Trim(mpatno)) & "'," _
                                 & Netamt & "," & Val(copayamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & "," _
                                 & "'" & Trim(pocode) & "', '" & SqlText(Trim(firstpart)) & "'," & correctionamt & ",'" & runnoflag & "','" & SqlText(sfilesubid) & "','" & System.Web.HttpContext.Current.Session("hoCode") & "','" & hosid2 & "')"
                            Else
                                sSql = "insert into ECLAIMDENIALDUMMY(serialno,SenderId,MODULE,BILLNO,BILLDATE,CPT_CODE,REFERENCENO,DENIALCODE,IDPAYER,NETAMOUNT,copay,REM_NO,PT_NO,PTC_PTNAME,IN_CODE,Tp_code,InssubNo " _
                                     & ",Po_code,Activityid,CORRECTIONCOPAY,ECC_TopUpClaim,EDC_Activityno)" _
                                     & "values (" & Sserialno & ",'" & SqlText(_EclaimRemitanceLoadxmlDto.txtsenderID) & "','" & SqlText(Trim(stype)) & "','" _
                                     & Trim(refbillno) & "',To_date('" & Actenddt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), " _
                                     & "'" & SqlText(Trim(ProdcptCode)) & "','" & SqlText(Trim(insrefno)) & "','" & SqlText(Trim(DenialCode)) & "','" & SqlText(Trim(mpatno)) & "'," _
                                     & Netamt & "," & Val(copayamt) & "," & RemitNo & ",'" & Trim(zpt) & "','" & Trim(mpatname) & "','" & Trim(incode) & "','" & Trim(tpa) & "'," & UnProcessedstr & "," _
                                     & "'" & Trim(pocode) & "', '" & SqlText(Trim(firstpart)) & "'," & correctionamt & ",'" & runnoflag & "','" & SqlText(sfilesubid) & "')"
                            End If
                            objDbCommand.CommandText = sSql
                            objDbCommand.ExecuteNonQuery()
                        End If
                        ' As in the live loader, the last bill number carries across claims, and
                        ' it decides when the next master row and serial restart happen.
                        rem_no = mdmNo
                    Next

                End If
            Next


            ' The commit comes before the explicit Close. On the failure path no Close is called,
            ' and the Dispose calls in Finally release the connection.
            objDbtransaction.Commit()
            objDbConnection.Close()

            ' Nothing means the dummy load committed. Any other return is a message for the caller
            ' to show.
            LoaddummyXMLfile = Nothing
        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back leaves no dummy header behind, so the same file passes the dummy
            ' duplicate check on a later try.
            objDbtransaction.Rollback()
            errdescr = ex.Message
            Proclaimval = "Failed"
            LoaddummyXMLfile = errdescr
        Finally

            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Normalises a day/month/year text and parses it exactly with the invariant culture. It
    ''' returns True and sets dReturnDate on success, and returns False for text it cannot split or
    ''' parse. LoadXMLfile calls the ClassDbFunctions ConvertToDate, not this one.
    ''' </summary>
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As DateTime, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        Dim arr() As String
        Try
            ' Dashes are turned into slashes so that both separators are accepted.
            sDate = sDate.Replace("-", "/")
            arr = sDate.Split("/")
            ' A one-digit day or month gets a leading zero to fit "dd/MM": day 5 and month 3 given
            ' as "5-3" become "05/03" before the year part is added.
            If arr(0).Length = 1 Then
                sDate = "0" & arr(0) & "/"
            Else
                sDate = arr(0) & "/"
            End If
            If arr(1).Length = 1 Then
                sDate = sDate & "0" & arr(1) & "/"
            Else
                sDate = sDate & arr(1) & "/"
            End If
            ' The third part is added unchanged, so with the default format it must be exactly
            ' four digits with no time after it. Text with fewer than three parts throws inside
            ' the Try and returns False.
            sDate = sDate & arr(2)

            ' ParseExact-style matching rejects anything that does not fit sDateFormat exactly, so
            ' a value such as "05/03/yy" returns False rather than a guessed century.
            If DateTime.TryParseExact(sDate, sDateFormat, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, dReturnDate) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Every exception, including a missing part, is turned into False, so callers only
            ' ever see True or False.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the description stored for one denial code, read with a single parameterised scalar
    ''' query on a separate connection. The result is Nothing when the code has no row, and Nothing
    ''' after logging when the query fails.
    ''' </summary>
    Public Function Getdenialdesc(ByVal denialcode As String, ByVal Errstr As String) As String
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim strConnectionString As String
        Dim Maxdenialdesc As String
        Dim DenialDesc As String
        Dim sSql As String = ""
        Errstr = ""
        Try
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            ' LoadXMLfile calls this with an empty code for fully-paid activities. An empty string
            ' bound here compares as null in Oracle, so it matches no row and returns Nothing.
            sSql = "select denial_descr from eclaimdenialcode where denial_code=? "
            objDbCommand.Parameters.AddWithValue("?", If(denialcode, ""))
            objDbCommand.CommandText = sSql
            ' Only the first column of the first row is read. A code stored twice gives whichever
            ' description the database returns first.
            Maxdenialdesc = objDbCommand.ExecuteScalar()
            DenialDesc = Maxdenialdesc
            Return DenialDesc

        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errstr is a ByVal copy, so the message set here stays inside this method. The logged
            ' entry and the Nothing result are what remain after a failure.
            Errstr = ex.Message
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the description for a CPT code from prodescription, with each word given a leading
    ''' capital. The result is Nothing when the code is unknown, and Nothing after logging when the
    ''' query fails. It uses its own connection, outside any transaction of the caller.
    ''' </summary>
    Public Function Getprodesc(ByVal cptcode As String, ByVal Errstr As String) As String
        Dim objclassConnection As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim strConnectionString As String
        Dim Maxdenialdesc As String
        Dim Deniaandprocodedldesc As String
        Dim sSql As String = ""
        Errstr = ""
        Try
            strConnectionString = objclassConnection.GetConnectionString
            objDbConnection.ConnectionString = strConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection
            ' The alias keeps the column name pdc_desc after InitCap, though ExecuteScalar reads
            ' it by position anyway.
            sSql = "select initcap(pdc_desc)pdc_desc from prodescription where cpt_code=?"
            objDbCommand.Parameters.AddWithValue("?", If(cptcode, ""))
            objDbCommand.CommandText = sSql
            ' ExecuteScalar yields Nothing when no procedure matches, and that value is returned
            ' unchanged.
            Maxdenialdesc = objDbCommand.ExecuteScalar()
            Deniaandprocodedldesc = Maxdenialdesc
            Return Deniaandprocodedldesc

        Catch ex As Exception
            objclassConnection.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Errstr = ex.Message
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Prepares a value for insertion inside a single-quoted Oracle literal. Nothing becomes an
    ''' empty string, so concatenation never meets a null reference.
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        ' Each apostrophe is doubled, so "a'b" is written as 'a''b' in SQL and is stored as "a'b".
        Return sValue.Replace("'", "''")
    End Function
End Class
