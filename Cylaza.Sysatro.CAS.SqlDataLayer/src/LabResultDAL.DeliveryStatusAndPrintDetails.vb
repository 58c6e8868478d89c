' Records the delivery of lab results and reads the rows that result printing and selection
' screens need. Each public method opens its own OleDb connection from the AppSettings connection
' string and builds SQL text with positional ? placeholders. Delivery updates TESTRESULT and
' appends TESTRESULTDELIVERY history inside one transaction. The read methods load a DataTable; on
' failure they write the exception to the AppSettings log file and return Nothing, or False for
' the delivery method. The three print-detail queries share BindInListValues, which turns
' comma-separated argument lists into placeholders. Because OleDb binds ? by position, every
' method must add parameters in the same order as the placeholders appear in the text.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Globalization
Partial Public Class LabResultDAL
    ''' <summary>
    ''' Sets TSC_DELIVERED to 'Y' and adds one TESTRESULTDELIVERY row for each delivered sub-test of
    ''' every item in the list, all in one transaction. It returns True after the commit, or False
    ''' after a rollback and a log entry. With groupwisepdcode "Y", the sub-test codes are looked up
    ''' for each item. Otherwise, the item's own PDcodeSub is used. DeliveryStatus only shapes the
    ''' group-wise lookup. An empty list commits nothing and still returns True.
    ''' </summary>
    Public Function UpdateResultDeliveryStatus(_ReadyToDeliverResults As ReadyToDeliverResults, Optional DeliveryStatus As Char = "Y", Optional groupwisepdcode As Char = "N") As Boolean

        Dim appSttings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dbTrans As OleDbTransaction
        Dim sSql As String = ""
        Dim bReturn As Boolean


        ' Opening happens before the Try, so a bad connection string or an unreachable database
        ' raises an exception to the caller instead of being logged and returned as False.
        dbConnection.ConnectionString = appSttings.GetConnectionString()
        dbConnection.Open()


        dbCommand.Connection = dbConnection
        ' One command object carries the transaction for every statement below, so all items in
        ' the batch commit or roll back together.
        dbTrans = dbConnection.BeginTransaction
        dbCommand.Transaction = dbTrans

        Try

            If groupwisepdcode = "Y" Then

                For Each bd As ResultDelivery In _ReadyToDeliverResults.ListItems

                    ' A new table for each item keeps sub-codes found for the previous item from
                    ' being processed again.
                    Dim dtPDCodeSub As New DataTable
                    sSql = "SELECT TSC_PDCODESUB "
                    sSql = sSql & "FROM testresult "
                    sSql = sSql & "WHERE pd_code                           =? "
                    sSql = sSql & "AND BMC_SLNO                            =? "
                    sSql = sSql & "AND NVL (testresult.TSC_ENTERED, 'N')   = 'Y' "
                    sSql = sSql & "AND NVL (testresult.TSC_CHECKED, 'N')   = 'Y' "
                    sSql = sSql & "AND NVL (testresult.TSC_PRINTED, 'N')   = 'Y' "
                    ' "Y" selects sub-tests that are already delivered; any other value selects
                    ' undelivered ones. In both cases the rows must already be entered, checked
                    ' and printed.
                    If DeliveryStatus = "Y" Then
                        sSql = sSql & "AND NVL (testresult.TSC_DELIVERED, 'N') = 'Y'   "
                    Else
                        sSql = sSql & "AND NVL (testresult.TSC_DELIVERED, 'N') = 'N'   "
                    End If
                    ' The lab outlet comes from the web session key "LbCode", so this branch needs
                    ' a live HttpContext with session state; & "" turns a missing session value
                    ' into an empty string.
                    sSql = sSql & "AND testresult.LABOUTLET                =  ?"


                    dbCommand.CommandText = sSql
                    ' The shared command still holds the previous statement's parameters, so they
                    ' are cleared. The three values are then added in the same order as their ?
                    ' marks: pd_code, BMC_SLNO, LABOUTLET.
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("pd_code", bd.PDcode & "")
                    dbCommand.Parameters.AddWithValue("BMC_SLNO", bd.BMCSlno & "")
                    dbCommand.Parameters.AddWithValue("LABOUTLET", HttpContext.Current.Session("LbCode") & "")
                    ' The Using block closes the reader before the same connection runs the UPDATE
                    ' and INSERT statements below.
                    Using dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                        dtPDCodeSub.Load(dbReader)
                    End Using


                    ' When no sub-test matches the flags and outlet, the item is skipped silently:
                    ' nothing is updated or logged, and the method can still return True.
                    If dtPDCodeSub.Rows.Count > 0 Then

                        For Each drow As DataRow In dtPDCodeSub.Rows

                            ' The lookup did not filter on BMC_CNT, so each sub-code it found is
                            ' narrowed to the item's own BMCcnt here. A sub-code that exists only
                            ' under another count updates no row, but its history row below is
                            ' still inserted.
                            sSql = "UPDATE TESTRESULT "
                            sSql = sSql & "SET TSC_DELIVERED = 'Y' "
                            sSql = sSql & "WHERE BMC_SLNO = ? "
                            sSql = sSql & "AND BMC_CNT = ? "
                            sSql = sSql & "AND PD_CODE = ? "
                            sSql = sSql & "AND TSC_PDCODESUB = ? "

                            dbCommand.CommandText = sSql
                            dbCommand.Parameters.Clear()
                            dbCommand.Parameters.AddWithValue("BMC_SLNO", bd.BMCSlno & "")
                            dbCommand.Parameters.AddWithValue("BMC_CNT", bd.BMCcnt & "")
                            dbCommand.Parameters.AddWithValue("PD_CODE", bd.PDcode & "")
                            dbCommand.Parameters.AddWithValue("TSC_PDCODESUB", drow("TSC_PDCODESUB") & "")
                            dbCommand.ExecuteNonQuery()

                            ' Each sub-code gets its own history row, so a group with three
                            ' sub-tests produces three TESTRESULTDELIVERY rows with the same
                            ' deliverer, recipient and time.
                            sSql = "INSERT INTO TESTRESULTDELIVERY (BMC_SLNO, "
                            sSql = sSql & "BMC_CNT, "
                            sSql = sSql & "PD_CODE, "
                            sSql = sSql & "TSC_PDCODESUB, "
                            sSql = sSql & "TSC_DELIVEREDBY, "
                            sSql = sSql & "TSC_DELIVEREDTO, "
                            sSql = sSql & "TSD_DELIVERYTIME, "
                            sSql = sSql & "TSC_TYPE, "
                            sSql = sSql & "TSC_TRANSMODE) "
                            sSql = sSql & "VALUES (?, "
                            sSql = sSql & "?, "
                            sSql = sSql & "?, "
                            sSql = sSql & " ?, "
                            sSql = sSql & "?, "
                            sSql = sSql & "?, "
                            ' The Oracle mask 'dd/MM/yyyy hh24:mi:ss' must match the .NET format
                            ' "dd/MM/yyyy HH:mm:ss" used for the value. The date is day-first with
                            ' a 24-hour clock, formatted with InvariantCulture so the server
                            ' culture cannot change the separators. Changing either side alone
                            ' makes TO_DATE fail and rolls back the batch.
                            sSql = sSql & "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss'), "
                            sSql = sSql & "?, "
                            sSql = sSql & "?)"

                            dbCommand.CommandText = sSql
                            dbCommand.Parameters.Clear()
                            dbCommand.Parameters.AddWithValue("BMC_SLNO", bd.BMCSlno & "")
                            dbCommand.Parameters.AddWithValue("BMC_CNT", bd.BMCcnt & "")
                            dbCommand.Parameters.AddWithValue("PD_CODE", bd.PDcode & "")
                            dbCommand.Parameters.AddWithValue("TSC_PDCODESUB", drow("TSC_PDCODESUB") & "")
                            dbCommand.Parameters.AddWithValue("TSC_DELIVEREDBY", bd.DeliveredBy & "")
                            ' DeliveredTo has its single quotes removed. Unlike the other values,
                            ' it is not joined with "", so a Nothing recipient raises an
                            ' exception, and that rolls back every item in the batch.
                            dbCommand.Parameters.AddWithValue("TSC_DELIVEREDTO", bd.DeliveredTo.Replace("'", ""))
                            dbCommand.Parameters.AddWithValue("TSD_DELIVERYTIME", bd.DeliveredTime.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                            dbCommand.Parameters.AddWithValue("TSC_TYPE", bd.TSCtype & "")
                            dbCommand.Parameters.AddWithValue("TSC_TRANSMODE", bd.TSCtransmode & "")
                            dbCommand.ExecuteNonQuery()

                        Next

                    End If


                Next

            Else

                ' Without group-wise lookup, each item updates the row matching its four keys
                ' whatever that row's entered, checked, printed or outlet values are. A history
                ' row is inserted even when the update matches nothing.
                For Each bd As ResultDelivery In _ReadyToDeliverResults.ListItems

                    sSql = "UPDATE TESTRESULT "
                    sSql = sSql & "SET TSC_DELIVERED = 'Y' "
                    sSql = sSql & "WHERE BMC_SLNO = ? "
                    sSql = sSql & "AND BMC_CNT = ? "
                    sSql = sSql & "AND PD_CODE = ? "
                    sSql = sSql & "AND TSC_PDCODESUB = ? "

                    dbCommand.CommandText = sSql
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("BMC_SLNO", bd.BMCSlno & "")
                    dbCommand.Parameters.AddWithValue("BMC_CNT", bd.BMCcnt & "")
                    dbCommand.Parameters.AddWithValue("PD_CODE", bd.PDcode & "")
                    dbCommand.Parameters.AddWithValue("TSC_PDCODESUB", bd.PDcodeSub & "")
                    dbCommand.ExecuteNonQuery()


                    sSql = "INSERT INTO TESTRESULTDELIVERY (BMC_SLNO, "
                    sSql = sSql & "BMC_CNT, "
                    sSql = sSql & "PD_CODE, "
                    sSql = sSql & "TSC_PDCODESUB, "
                    sSql = sSql & "TSC_DELIVEREDBY, "
                    sSql = sSql & "TSC_DELIVEREDTO, "
                    sSql = sSql & "TSD_DELIVERYTIME, "
                    sSql = sSql & "TSC_TYPE, "
                    sSql = sSql & "TSC_TRANSMODE) "
                    sSql = sSql & "VALUES (?, "
                    sSql = sSql & "?, "
                    sSql = sSql & "?, "
                    sSql = sSql & "?, "
                    sSql = sSql & "?, "
                    sSql = sSql & "?, "
                    sSql = sSql & "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss'), "
                    sSql = sSql & "?, "
                    sSql = sSql & "?)"

                    dbCommand.CommandText = sSql
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("BMC_SLNO", bd.BMCSlno & "")
                    dbCommand.Parameters.AddWithValue("BMC_CNT", bd.BMCcnt & "")
                    dbCommand.Parameters.AddWithValue("PD_CODE", bd.PDcode & "")
                    dbCommand.Parameters.AddWithValue("TSC_PDCODESUB", bd.PDcodeSub & "")
                    dbCommand.Parameters.AddWithValue("TSC_DELIVEREDBY", bd.DeliveredBy & "")
                    dbCommand.Parameters.AddWithValue("TSC_DELIVEREDTO", bd.DeliveredTo.Replace("'", ""))
                    dbCommand.Parameters.AddWithValue("TSD_DELIVERYTIME", bd.DeliveredTime.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    dbCommand.Parameters.AddWithValue("TSC_TYPE", bd.TSCtype & "")
                    dbCommand.Parameters.AddWithValue("TSC_TRANSMODE", bd.TSCtransmode & "")
                    dbCommand.ExecuteNonQuery()

                Next

            End If


            ' The commit comes only after every item has been processed. An exception on any
            ' statement reaches the Catch first, so no earlier item's changes are kept.
            dbTrans.Commit()

            dbConnection.Close()

            bReturn = True
        Catch ex As Exception


            ' The rollback discards every UPDATE and INSERT made by this call, across all items.
            dbTrans.Rollback()

            ' The log text includes the request's RawUrl, so this path also depends on
            ' HttpContext.Current being available.
            appSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
               & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            bReturn = False

        Finally

            ' Dispose runs on success and on failure; it also closes the connection when the Close
            ' in the Try was skipped by an exception.
            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Returns the DO_CODE and SIG columns of SIGNATURE rows whose SIG_TYPE equals SigType, which
    ''' defaults to "L". No match gives an empty table; an error is logged and gives Nothing.
    ''' </summary>
    Public Function GetLabTechnicianSignatures(Optional ByVal SigType As Char = "L") As DataTable

        Dim appSettings As New AppSettings

        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtLabSignatures As New DataTable

        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            ' Sets the class-level sClinicalUser from AppSettings; the query in this method does
            ' not use it.
            sClinicalUser = appSettings.GetClinicalUser()

            dbCommand.Connection = dbConnection

            sSql = " SELECT DO_CODE, SIG "
            sSql = sSql & "  FROM SIGNATURE "
            sSql = sSql & " WHERE SIG_TYPE = ? "


            dbCommand.CommandText = sSql
            ' The Char is bound as a one-character string so it compares with the SIG_TYPE text
            ' column.
            dbCommand.Parameters.AddWithValue("SIG_TYPE", SigType.ToString())

            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                dtLabSignatures.Load(dbReader)
            End Using

            dbConnection.Close()

            Return dtLabSignatures

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
               & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Returns active GROSSMAST rows (grc_status 'Y'), filtered to a single gr_code when one is
    ''' given. An empty or all-blank code returns every active row. A Nothing code fails at Trim
    ''' inside the Try, so it is logged and Nothing is returned.
    ''' </summary>
    Public Function GerGrossMaster(Optional gr_code As String = "") As DataTable

        Dim appSettings As New AppSettings

        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtLabSignatures As New DataTable

        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()

            dbCommand.Connection = dbConnection


            ' Every row gets a constant chk column with the value 'N'.
            sSql = "         select gr_code,grc_desc,grc_alias,'N' chk "
            sSql = sSql & "         from GROSSMAST where grc_status='Y' "

            If gr_code.Trim.Length > 0 Then

                sSql = sSql & " and gr_code=? "
                ' The parameter is added only when its placeholder is appended, so the number of ?
                ' marks and parameters always matches.
                dbCommand.Parameters.AddWithValue("gr_code", gr_code.Trim)

            End If

            dbCommand.CommandText = sSql

            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                dtLabSignatures.Load(dbReader)
            End Using

            dbConnection.Close()

            Return dtLabSignatures

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
               & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns RH-type group results for printing. It joins PATIENTGROUP to the technician named in
    ''' BGC_DONE and to the TestResult row with the same slno, count and sub-code. BillNo and Test
    ''' are comma-separated lists. BillBookNo is a list only when _From is non-blank; otherwise it
    ''' is a single value.
    ''' </summary>
    Public Function GetRHTypeResultPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, Optional _From As String = "") As DataTable
        Dim appSettings As New AppSettings

        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtLabApproval As New DataTable

        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            ' Len of Nothing is 0, so a missing argument is rejected just like an empty one. The
            ' exception is thrown inside the Try, so the caller gets Nothing and a log entry
            ' rather than an exception.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If


            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()

            dbCommand.Connection = dbConnection

            sSql = "SELECT PATIENTGROUP.BGC_RHTYPE, R.TSC_CHECKED, R.TSC_PRINTED, "
            sSql = sSql & "nvl(PATIENTGROUP.BGC_REMARKS_TYPE,' ') BGC_REMARKS_TYPE, "
            sSql = sSql & "PATIENTGROUP.BGC_DONE, "
            sSql = sSql & "PATIENTGROUP.OU_CODE, "
            sSql = sSql & "PATIENTGROUP.BGD_DATE, "
            sSql = sSql & "PATIENTGROUP.PTC_SLNO, "
            sSql = sSql & "PATIENTGROUP.BMC_SLNO, "
            sSql = sSql & "PATIENTGROUP.US_CODE, "
            sSql = sSql & "PATIENTGROUP.PD_CODE, "
            sSql = sSql & "PATIENTGROUP.bmc_cnt, "
            sSql = sSql & "T.LTC_DESC, "
            sSql = sSql & "NVL ( "
            ' DECODE maps 'P', 'N' and 'D' to text. Any other code gives null, and because Oracle
            ' treats '' as null, NVL leaves RHdesc null rather than an empty string.
            sSql = sSql & "DECODE (PATIENTGROUP.BGC_RHTYPE, "
            sSql = sSql & "'P', 'Positive', "
            sSql = sSql & "'N', 'Negative', "
            sSql = sSql & "'D', 'Du Positive'), "
            sSql = sSql & "'') "
            sSql = sSql & "RHdesc, "
            ' Each scalar subquery must return at most one row for a given result row; a duplicate
            ' PG_CODE, or a duplicate PD_CODE with PG_CODE, makes Oracle fail the whole query.
            sSql = sSql & "(SELECT PROGROUP.PGC_DESC "
            sSql = sSql & "FROM progroup "
            sSql = sSql & "WHERE PROGROUP.PG_CODE = R.PG_CODE) "
            sSql = sSql & "PGC_DESC, "
            sSql = sSql & "(SELECT PRODESCRIPTION.PDC_DESC "
            sSql = sSql & "FROM prodescription "
            sSql = sSql & "WHERE PRODESCRIPTION.PD_CODE = R.TSC_PDCODESUB "
            sSql = sSql & "AND PRODESCRIPTION.PG_CODE = R.PG_CODE) "
            sSql = sSql & "PDC_DESC,R.LT_CODE,R.SMC_SLNO  "
            sSql = sSql & "FROM PATIENTGROUP, labtechnician T, TestResult R "
            sSql = sSql & "WHERE (T.LT_CODE = PATIENTGROUP.BGC_DONE) "
            sSql = sSql & "AND R.BMC_SLNO = PATIENTGROUP.BMC_SLNO "
            sSql = sSql & "AND R.BMC_CNT = PATIENTGROUP.BMC_CNT "
            sSql = sSql & "AND R.TSC_PDCODESUB = PATIENTGROUP.PD_CODE "
            ' With _From set, "101, 102" becomes two placeholders, "?, ?", bound as bmc_slno0 and
            ' bmc_slno1. Without it, "101,102" is bound as one string and matches only a bmc_slno
            ' equal to that whole text.
            If _From.Trim.Length > 0 Then
                sSql = sSql & "and ( PATIENTGROUP.bmc_slno in ( " & BindInListValues(dbCommand, "bmc_slno", BillBookNo) & " )) and  "
            Else
                sSql = sSql & "and ( PATIENTGROUP.bmc_slno in ( ?)) and  "
                dbCommand.Parameters.AddWithValue("bmc_slno", BillBookNo)
            End If

            ' The parameters are added in text order: the slno value or values first, then the
            ' pd_code list, then the bmc_cnt list. These concatenations must stay in this order so
            ' the positional binding lines up.
            sSql = sSql & "( PATIENTGROUP.pd_code in ( " & BindInListValues(dbCommand, "pd_code", Test) & "))  and "
            sSql = sSql & "( PATIENTGROUP.bmc_cnt in (" & BindInListValues(dbCommand, "bmc_cnt", BillNo) & ")) "


            dbCommand.CommandText = sSql

            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                dtLabApproval.Load(dbReader)
            End Using

            dbConnection.Close()

            Return dtLabApproval

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
               & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns urine microscopy results for printing, joined to the TestResult row with the same
    ''' slno, count and sub-code. The technician here is the one recorded on the result (R.LT_CODE).
    ''' BillBookNo is always bound as a single value, while BillNo and Test are comma-separated
    ''' lists.
    ''' </summary>
    Public Function GetUrineMicroscopyPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim appSettings As New AppSettings

        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtLabApproval As New DataTable

        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If


            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()

            dbCommand.Connection = dbConnection

            ' Unqualified columns such as URC_PUS, OU_CODE and REMARKS resolve to whichever joined
            ' table holds them. If another joined table gains a column with the same name, Oracle
            ' rejects the query as ambiguous.
            sSql = "SELECT R.TSC_CHECKED, R.TSC_PRINTED, nvl(URC_PUS,' ') URC_PUS,  "
            sSql = sSql & "nvl(URC_RBC,' ') URC_RBC,  "
            sSql = sSql & "nvl(URC_EPITH,' ') URC_EPITH,  "
            sSql = sSql & "nvl(URC_CRYSTAL,' ') URC_CRYSTAL,  "
            sSql = sSql & "nvl(URC_CAST,' ') URC_CAST,  "
            sSql = sSql & "nvl(URC_PARASITE,' ') URC_PARASITE ,  "
            sSql = sSql & "nvl(REMARKS,' ') REMARKS,   "
            sSql = sSql & "URD_DONE,  "
            sSql = sSql & "URC_SLNO,   "
            sSql = sSql & "OU_CODE,  "
            sSql = sSql & "URD_DATE,  "
            sSql = sSql & "URINEMICRO.BMC_SLNO,  "
            sSql = sSql & "urinemicro.US_CODE,  "
            sSql = sSql & "URINEMICRO.PD_CODE, URINEMICRO.bmc_cnt,  "
            ' Every row carries the constant report type 'U' in PDC_REPTYPE.
            sSql = sSql & "'U' PDC_REPTYPE, T.LTC_DESC,  "
            sSql = sSql & "(SELECT PROGROUP.PGC_DESC "
            sSql = sSql & "FROM progroup "
            sSql = sSql & "WHERE PROGROUP.PG_CODE = R.PG_CODE) "
            sSql = sSql & "PGC_DESC, "
            sSql = sSql & "(SELECT PRODESCRIPTION.PDC_DESC "
            sSql = sSql & "FROM prodescription "
            sSql = sSql & "WHERE PRODESCRIPTION.PD_CODE = R.TSC_PDCODESUB "
            sSql = sSql & "AND PRODESCRIPTION.PG_CODE = R.PG_CODE) "
            sSql = sSql & "PDC_DESC, R.LT_CODE  "
            sSql = sSql & "FROM urinemicro, labtechnician T, testresult R  where  "
            sSql = sSql & "(T.LT_CODE=R.LT_CODE) and  "
            sSql = sSql & "R.BMC_SLNO = URINEMICRO.BMC_SLNO and  "
            sSql = sSql & "R.BMC_CNT = URINEMICRO.BMC_CNT  and "
            sSql = sSql & "R.TSC_PDCODESUB = URINEMICRO.PD_CODE  and "

            ' The single slno parameter is added before the two list calls, matching the order of
            ' the ? marks in the finished text.
            sSql = sSql & "( URINEMICRO.bmc_slno in ( ?)) and  "
            dbCommand.Parameters.AddWithValue("bmc_slno", BillBookNo)
            sSql = sSql & "( URINEMICRO.pd_code in ( " & BindInListValues(dbCommand, "pd_code", Test) & "))  and "
            sSql = sSql & "( URINEMICRO.bmc_cnt in (" & BindInListValues(dbCommand, "bmc_cnt", BillNo) & ")) "


            dbCommand.CommandText = sSql

            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                dtLabApproval.Load(dbReader)
            End Using

            dbConnection.Close()

            Return dtLabApproval

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
               & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns semen analysis results for printing. It joins SEMENANALYSIS to the TestResult row
    ''' with the same slno, count and sub-code, and has no technician join, so there is no LTC_DESC
    ''' column. BillBookNo is a single value, while BillNo and Test are comma-separated lists.
    ''' </summary>
    Public Function GetSemenAnalysisResultPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim appSettings As New AppSettings

        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtLabApproval As New DataTable

        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter saved information")
            End If


            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()

            dbCommand.Connection = dbConnection

            ' Columns defaulted with ' ' always come back as a single space. Those defaulted with
            ' '' are still null in Oracle, so SMN_SLNO, the motility columns,
            ' FRUCT_ESTIMATION_NORMAL and the two descriptions can arrive as DBNull in the
            ' DataTable.
            sSql = "SELECT R.TSC_CHECKED, R.TSC_PRINTED, nvl(SMN_SLNO,'') SMN_SLNO,  "
            sSql = sSql & " nvl(PROV_DIAG,' ') PROV_DIAG,  "
            sSql = sSql & " SMN_COLLCTDT,  "
            sSql = sSql & " SMN_EXAMNDT,  "
            sSql = sSql & " nvl(COLOUR,' ') COLOUR,  "
            sSql = sSql & " nvl(ODOUR,' ') ODOUR,  "
            sSql = sSql & " nvl(LIQUIFICATION,' ') LIQUIFICATION,  "
            sSql = sSql & " nvl(VOLUME,' ') VOLUME,  "
            sSql = sSql & " nvl(VISCOSITY,' ') VISCOSITY,  "
            sSql = sSql & " nvl(REACTION,' ') REACTION,  "
            sSql = sSql & " nvl(ACT_MOTLE_FIRST,'') ACT_MOTLE_FIRST,  "
            sSql = sSql & " nvl(ACT_MOTLE_SECOND,'') ACT_MOTLE_SECOND,nvl(MOD_MOTLE_FIRST,'') MOD_MOTLE_FIRST ,nvl(MOD_MOTLE_SECOND,'') MOD_MOTLE_SECOND,   "
            sSql = sSql & " nvl(SLUG_MOTLE_FIRST,'') SLUG_MOTLE_FIRST,  "
            sSql = sSql & " nvl(SLUG_MOTLE_SECOND,'') SLUG_MOTLE_SECOND,  "
            sSql = sSql & " nvl(NON_MOTLE_FIRST,'') NON_MOTLE_FIRST,  "
            sSql = sSql & " nvl(NON_MOTLE_SECOND,'') NON_MOTLE_SECOND,  "
            sSql = sSql & " nvl(NORMAL_FORMS,' ') NORMAL_FORMS,  "
            sSql = sSql & " nvl(NORMFROM_RANGE,' ') NORMFROM_RANGE,  "
            sSql = sSql & " nvl(ABNORMAL_FORMS,' ') ABNORMAL_FORMS,  "
            sSql = sSql & " nvl(ABNORMFROM_RANGE,' ') ABNORMFROM_RANGE,  "
            sSql = sSql & " nvl(GIANT_HEAD,' ') GIANT_HEAD,  "
            sSql = sSql & " nvl(DOUBLE_HEAD,' ') DOUBLE_HEAD,  "
            sSql = sSql & " nvl(MICRO_HEAD,' ') MICRO_HEAD,  "
            sSql = sSql & " nvl(LONG_NECK,' ') LONG_NECK,  "
            sSql = sSql & " nvl(LONG_BIFID_TAIL,' ') LONG_BIFID_TAIL,  "
            sSql = sSql & " nvl(PUS_CELLS,' ') PUS_CELLS,  "
            sSql = sSql & " nvl(PUC_CELLS_UNIT,' ') PUC_CELLS_UNIT,  "
            sSql = sSql & " nvl(PUC_CELLS_NORMAL,' ') PUC_CELLS_NORMAL,  "
            sSql = sSql & " nvl(RBCS,' ') RBCS,  "
            sSql = sSql & " nvl(RBCS_UNIT,' ') RBCS_UNIT,  "
            sSql = sSql & " nvl(RBCS_NORMAL,' ') RBCS_NORMAL,  "
            sSql = sSql & " nvl(PARASITES,' ') PARASITES,  "
            sSql = sSql & " nvl(PARASITES_UNIT,' ') PARASITES_UNIT,  "
            sSql = sSql & " nvl(PARASITES_NORMAL,' ') PARASITES_NORMAL,  "
            sSql = sSql & " nvl(EPITH_CELLS,' ') EPITH_CELLS,  "
            sSql = sSql & " nvl(EPITH_CELLS_UNIT,' ') EPITH_CELLS_UNIT,  "
            sSql = sSql & " nvl(EPITH_CELLS_NORMAL,' ') EPITH_CELLS_NORMAL,  "
            sSql = sSql & " nvl(IMMATURE_CELLS,' ') IMMATURE_CELLS,  "
            sSql = sSql & " nvl(APPROX_SPERM,' ') APPROX_SPERM,  "
            sSql = sSql & " nvl(APRX_SPERM_UNIT,' ') APRX_SPERM_UNIT,  "
            sSql = sSql & " nvl(APRX_SPERM_NORMAL,' ') APRX_SPERM_NORMAL,  "
            sSql = sSql & " nvl(ABS_SPERM_COUNT,' ') ABS_SPERM_COUNT,  "
            sSql = sSql & " nvl(ABS_SPERM_UNIT,' ') ABS_SPERM_UNIT,  "
            sSql = sSql & " nvl(ABS_SPERM_NORMAL,' ') ABS_SPERM_NORMAL,  "
            sSql = sSql & " nvl(FRUCT_ESTIMATION,' ') FRUCT_ESTIMATION,  "
            sSql = sSql & " nvl(FRUCT_ESTIMATION_NORMAL,'') FRUCT_ESTIMATION_NORMAL,  "
            sSql = sSql & " nvl(SMN_COMMENTS,' ') SMN_COMMENTS,  "
            sSql = sSql & " nvl(CLINIC_DETLS,' ') CLINIC_DETLS , "
            sSql = sSql & "(SELECT nvl(PROGROUP.PGC_DESC,'')  PGC_DESC  "
            sSql = sSql & "FROM progroup  "
            sSql = sSql & "WHERE PROGROUP.PG_CODE = R.PG_CODE)  "
            sSql = sSql & "PGC_DESC,  "
            sSql = sSql & "(SELECT nvl(PRODESCRIPTION.PDC_DESC,'')  PDC_DESC "
            sSql = sSql & "FROM prodescription  "
            sSql = sSql & "WHERE PRODESCRIPTION.PD_CODE = R.TSC_PDCODESUB  "
            sSql = sSql & "AND PRODESCRIPTION.PG_CODE = R.PG_CODE)  "
            sSql = sSql & "PDC_DESC,R.LT_CODE,S.SAC_OVAL, S.SAC_OVALRANGE, S.SAC_ROUND, S.SAC_ROUNDRANGE, S.SAC_DOUBLE,"
            sSql = sSql & " S.SAC_TAPERING, S.SAC_RUDIMENTARY, S.SAC_SPERMAUG, S.SAC_SPERMAUGNORMAL   "
            sSql = sSql & "FROM semenanalysis  S, testresult R where  "
            sSql = sSql & "R.BMC_SLNO = S.BMC_SLNO and   "
            sSql = sSql & "R.BMC_CNT =  S.BMC_CNT  and  "
            ' This fragment ends in "and" with no trailing space. The query still parses only
            ' because the next fragment begins with "(".
            sSql = sSql & "R.TSC_PDCODESUB =  S.PD_CODE and"

            sSql = sSql & "( s.bmc_slno in ( ?)) and  "
            dbCommand.Parameters.AddWithValue("bmc_slno", BillBookNo)
            sSql = sSql & "( s.pd_code in ( " & BindInListValues(dbCommand, "pd_code", Test) & "))  and "
            sSql = sSql & "( s.bmc_cnt in (" & BindInListValues(dbCommand, "bmc_cnt", BillNo) & ")) "


            dbCommand.CommandText = sSql

            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                dtLabApproval.Load(dbReader)
            End Using

            dbConnection.Close()

            Return dtLabApproval

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
               & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Splits sValues on commas, adds one parameter per item and returns the matching placeholder
    ''' text. For example, "'A', 'O''B',C" adds A, O'B and C as pd_code0 to pd_code2 and returns "?,
    ''' ?, ?". An empty string still yields one empty-string parameter and a single "?". A Nothing
    ''' value raises an exception that the calling method catches.
    ''' </summary>
    Private Function BindInListValues(ByVal dbCommand As OleDbCommand, ByVal sName As String, ByVal sValues As String) As String
        ' A comma inside a quoted value is split too, so "'a,b'" becomes the two items 'a and b',
        ' each keeping its stray quote.
        Dim sItems() As String = sValues.Split(","c)
        Dim sMarks(sItems.Length - 1) As String
        For i As Integer = 0 To sItems.Length - 1
            Dim sValue As String = sItems(i).Trim()
            ' The length check keeps a lone "'" from being stripped into a negative-length
            ' substring. Only one pair of outer quotes is removed, and doubled quotes inside are
            ' turned back into single ones.
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
            End If
            ' OleDb binds ? by position, so these names only need to be distinct. The index is
            ' formatted with InvariantCulture so each name is the plain sName followed by digits.
            dbCommand.Parameters.AddWithValue(sName & i.ToString(CultureInfo.InvariantCulture), sValue)
            sMarks(i) = "?"
        Next
        Return String.Join(", ", sMarks)
    End Function
End Class
