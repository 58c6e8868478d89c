' Builds, reads and deletes barcode print lists for collected samples and looks up the sample and
' bill data those lists are built from. SaveBarCodeData writes one BARCODEPRINTLIST row per sample
' under a newly made print code, stamps the barcode time on the sample and its test results, and
' returns the code; GetBarcodeData and DeleteBarcodeData take such codes back as a comma-separated
' list, which the shared AddInListParameters helper turns into positional parameters. Every public
' method opens its own OleDb connection from the AppSettings connection string and binds "?"
' parameters strictly by position. On an exception each method logs through SaveTextToFile and
' returns Nothing, except ExecuteLabProcedure, which returns False; command and connection are
' disposed in Finally. The write methods run their statements in a transaction that is committed
' before the connection closes.
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Exception
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.SaveReturns
Partial Public Class SampleCollectionDAL


    ''' <summary>
    ''' Inserts one print-list row per DTO, all sharing a single print code, and after each insert
    ''' stamps SYSDATE into SAMPLECOLLECTION.SMD_BARCODEGEN and TESTRESULT.TSD_BARCODEGEN. Every
    ''' statement runs in one transaction, so the batch is saved whole or rolled back whole. Returns
    ''' the print code on success and Nothing on failure.
    ''' </summary>
    Public Function SaveBarCodeData(ByVal SampleCollectionBarcode As List(Of SampleCollectionPrintDto)) As String

        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction
        Dim cmdText As String = ""

        Dim cmdState As String

        Dim _objSettingsDAL As New SettingsDAL

        ' The connection is opened and the transaction begun before the Try, so an exception at
        ' this point reaches the caller directly instead of being logged and turned into a Nothing
        ' return.
        _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction()
        _OleDbCommand.Transaction = _OleDbTransaction

        Try
            Dim Xsno As Integer
            Dim xr As System.Random = New System.Random
            ' Next(10000) yields a value from 0 to 9999, which forms the middle part of the print
            ' code.
            Xsno = xr.Next(10000)
            Dim printcode As String = ""
            Dim SampleNumList As List(Of String)

            ' Takes the distinct ToString values of the DTOs. An empty input list makes the index
            ' 0 access on the next line throw, which lands in the Catch, rolls back and returns
            ' Nothing.
            SampleNumList = (From c In SampleCollectionBarcode Select SampleNum = c.ToString Distinct).ToList
            ' Print code = first distinct value, then the random number (not zero-padded), then
            ' the 12-hour clock time as hhmmss. For example, value "S12", random 457 and 03:04:05
            ' give "S12457030405", so code length varies with the random number.
            printcode = SampleNumList(0).ToString & Xsno & Date.Now.ToString("hhmmss").Trim
            For Each flt As SampleCollectionPrintDto In SampleCollectionBarcode
                Dim sampleCollection As SampleCollectionPrintDto = flt
                ' The one command object is reused for all three statements in each iteration, so
                ' its parameters are cleared before every new statement.
                _OleDbCommand.Parameters.Clear()
                ' The text has 13 "?" placeholders, and OleDb binds them by position, so the
                ' AddWithValue calls below must follow this column order. Bilno fills BPN_BMNO,
                ' PType fills BPC_OPIP, SampleChar fills BPC_PROGROUPALIAS and SampleType fills
                ' BPC_SMCDESC. BPD_GENDATETIME, BPN_COPIES and BPD_SAMPLEDATE take no parameter.
                cmdText = " INSERT INTO BARCODEPRINTLIST (BPC_PRINTCODE, "
                cmdText = cmdText & "                                BPC_PTNO, "
                cmdText = cmdText & "                                BPC_PTNAME, "
                cmdText = cmdText & "                                BPC_GENDER, "
                cmdText = cmdText & "                                BPC_AGE, "
                cmdText = cmdText & "                                BPC_SMCSLNO, "
                cmdText = cmdText & "                                BPD_GENDATETIME, "
                cmdText = cmdText & "                                BPN_COPIES,BPN_BMNO,BPC_BILLTYPE,BPC_OPIP,BPC_PROGROUPALIAS,BPD_SAMPLEDATE,BPC_DOCTORNAME,PTC_SERVNO,BPC_SMCDESC) "
                cmdText = cmdText & "     VALUES (?, "
                cmdText = cmdText & "             ?, "
                cmdText = cmdText & "             ?, "
                cmdText = cmdText & "             ?, "
                cmdText = cmdText & "             ?, "
                cmdText = cmdText & "             ?, "
                cmdText = cmdText & "             SYSDATE, "
                ' NoCopy is concatenated into the SQL as a literal. SampleDate is rendered as text
                ' and parsed back by Oracle TO_DATE. The .NET pattern and the Oracle mask pair up
                ' field by field (hh with HH12, mm with MI, tt with AM), so a change to one must
                ' be mirrored in the other.
                cmdText = cmdText & "             " & sampleCollection.NoCopy & ",?,?,?,?,TO_DATE('" + New ClassDbFunctions().GetDateString(sampleCollection.SampleDate, "dd/MM/yyyy hh:mm tt") + "','" + "dd/MM/yyyy HH12:MI AM" + "'),?,?,?) "
                ' If(x, "") sends an empty string in place of Nothing for every bound value, so no
                ' parameter is added with a null value.
                _OleDbCommand.Parameters.AddWithValue("?", If(printcode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.Ptno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.Ptname, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.Gender, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.Age, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.SampleNo, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.Bilno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.BillType, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.PType, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.SampleChar, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.DocName, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.ServiceNo, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.SampleType, ""))

                _OleDbCommand.CommandText = cmdText
                Dim iRefNo As Integer
                iRefNo = _OleDbCommand.ExecuteNonQuery()
                _OleDbCommand.Parameters.Clear()
                ' Marks the specific sample of the bill whose SampleNo was just written to
                ' BPC_SMCSLNO.
                cmdText = " UPDATE  SAMPLECOLLECTION SET SMD_BARCODEGEN =SYSDATE WHERE BMC_SLNO=? AND SMC_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.bmcslno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.SampleNo, ""))
                _OleDbCommand.CommandText = cmdText
                _OleDbCommand.ExecuteNonQuery()
                _OleDbCommand.Parameters.Clear()
                ' This update matches on the bill serial alone, so it stamps every TESTRESULT row
                ' of the bill. When several DTOs share a bill, the stamp is rewritten once per
                ' DTO.
                cmdText = " UPDATE  TESTRESULT SET TSD_BARCODEGEN =SYSDATE WHERE BMC_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("?", If(sampleCollection.bmcslno, ""))
                _OleDbCommand.CommandText = cmdText
                _OleDbCommand.ExecuteNonQuery()
            Next

            ' Commit must come before Close. The Finally block then disposes the already closed
            ' command and connection, and it also runs after the Return.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return printcode
        Catch ex As Exception
            ' Rolling back undoes the inserts and updates of all earlier loop iterations, not just
            ' the failing statement.
            _OleDbTransaction.Rollback()
            ' The log line reads HttpContext.Current.Request.RawUrl, so this method and the others
            ' that log this way expect to run inside an ASP.NET request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must treat a Nothing return as failure.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every stored print-list row whose print code is in PrintId. PrintId is a
    ''' comma-separated list whose items may be single-quoted, as parsed by AddInListParameters.
    ''' </summary>
    Public Function GetBarcodeData(ByVal PrintId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim cmdText As String = ""
        Dim dtbBarCode As New DataTable
        Dim dtbBarcode_New As New DataTable

        Try
            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            cmdText = " SELECT BPC_PRINTCODE,BPC_PTNO,BPC_PTNAME,BPC_GENDER,BPC_AGE,BPC_SMCSLNO,BPD_GENDATETIME,BPN_COPIES,BPN_BMNO,BPC_BILLTYPE,BPC_OPIP,BPC_PROGROUPALIAS,"
            ' AddInListParameters adds the parameters to the command while it builds the
            ' placeholder text. This is the only parameterised part of the query, so no other
            ' parameter order has to line up with it.
            cmdText = cmdText & " BPD_SAMPLEDATE,BPC_DOCTORNAME,PTC_SERVNO,BPC_SMCDESC FROM BARCODEPRINTLIST WHERE BPC_PRINTCODE IN (" + AddInListParameters(_OleDbCommand, PrintId) + " ) "
            _OleDbCommand.CommandText = cmdText
            Using oleReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtbBarCode.Load(oleReader)
            End Using

            Return dtbBarCode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is Object: True when the delete commits and
    ''' Nothing on failure. Deletes every row of each listed print code inside a transaction.
    ''' </summary>
    Public Function DeleteBarcodeData(ByVal PrintId As String)

        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        ' The transaction is started inside the Try here, so the variable starts as Nothing and
        ' the Catch checks it before rolling back, for the case where the failure came from
        ' opening the connection.
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim cmdText As String = ""

        Dim cmdState As String

        Dim _objSettingsDAL As New SettingsDAL
        Try


            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTransaction

            Dim Xsno As Integer
            Dim xr As System.Random = New System.Random
            Xsno = xr.Next(10000)
            Dim printcode As String = ""

            Dim iRefNo As Integer


            printcode = ""
            cmdText = " DELETE FROM  BARCODEPRINTLIST  "
            cmdText = cmdText & "  WHERE  "
            cmdText = cmdText & "  BPC_PRINTCODE IN (" + AddInListParameters(_OleDbCommand, PrintId) + ") "

            _OleDbCommand.CommandText = cmdText
            ' A print code with no rows deletes nothing, and the method still commits and returns
            ' True.
            iRefNo = _OleDbCommand.ExecuteNonQuery()

            _OleDbTransaction.Commit()
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Four UNION ALL branches each end in a literal = ? guard, so only the branch whose literal
    ''' equals SearchType yields rows. "S" matches the sample number, "P" the patient number within
    ''' the bill-date range, "B" the bill number, and "SR" a partial service number within the date
    ''' range. Each branch returns one row per sample and bill with the latest SMC_DATE, SPRINT
    ''' fixed to 'N' and NOCOPY fixed to 1.
    ''' </summary>
    Public Function GetSamplesForBarcodePrint(ByVal SearchValue As String, ByVal FrmDate As Date, ByVal toDate As Date, ByVal SearchType As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim cmdText As String = ""
        Dim dtbBarCode As New DataTable
        Dim dtbBarcode_New As New DataTable
        Try
            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            cmdText = "  SELECT SMC_SLNO, "
            cmdText = cmdText & "         MAX (SMC_DATE) SMC_DATE, "
            cmdText = cmdText & "         'N' SPRINT, "
            cmdText = cmdText & "         1 NOCOPY, "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,NVL(SALUTATION.SAC_ALIAS,'') SAC_ALIAS,BILLMAST.bm_no "
            cmdText = cmdText & "    FROM SAMPLECOLLECTION, BILLMAST,SALUTATION "
            ' NVL maps a NULL cancel flag to 'N', so samples and bills count as active unless
            ' their flag is set to something other than 'N'.
            cmdText = cmdText & "   WHERE     NVL (SMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND SAMPLECOLLECTION.BMC_SLNO = BILLMAST.BMC_SLNO "
            cmdText = cmdText & "         AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND SMC_SLNO = ? "
            ' This guard compares a constant with the bound SearchType. For SearchType "P" it is
            ' false here and in the "B" and "SR" branches, leaving only the patient branch.
            cmdText = cmdText & "         AND 'S' = ? "
            cmdText = cmdText & "         AND SALUTATION.SA_CODE = BILLMAST.SA_CODE "
            cmdText = cmdText & "   GROUP BY SMC_SLNO, "
            cmdText = cmdText & "         'N', "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,SALUTATION.SAC_ALIAS,BILLMAST.bm_no "
            cmdText = cmdText & "UNION ALL "
            cmdText = cmdText & "  SELECT SMC_SLNO, "
            cmdText = cmdText & "         MAX (SMC_DATE) SMC_DATE, "
            cmdText = cmdText & "         'N' SPRINT, "
            cmdText = cmdText & "         1 NOCOPY, "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,NVL(SALUTATION.SAC_ALIAS,'') SAC_ALIAS ,BILLMAST.bm_no  "
            cmdText = cmdText & "    FROM SAMPLECOLLECTION, BILLMAST,SALUTATION "
            cmdText = cmdText & "   WHERE     NVL (SMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND SAMPLECOLLECTION.BMC_SLNO = BILLMAST.BMC_SLNO "
            cmdText = cmdText & "         AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND PT_NO = ? "
            ' TRUNC strips the time from BMD_DATE, so the range includes whole days at both ends:
            ' From 01/03 to 05/03 includes a bill at 23:59 on the 5th. The dates are inlined as
            ' text and take no "?" parameter.
            cmdText = cmdText & "         AND TRUNC(BMD_DATE)>= TO_DATE('" + New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") + "','" + "dd/MM/yyyy" + "') AND TRUNC(BMD_DATE)<= TO_DATE('" + New ClassDbFunctions().GetDateString(toDate, "dd/MM/yyyy") + "','" + "dd/MM/yyyy" + "') "
            cmdText = cmdText & "         AND 'P' = ? "
            cmdText = cmdText & "         AND SALUTATION.SA_CODE = BILLMAST.SA_CODE "
            cmdText = cmdText & "  GROUP BY SMC_SLNO, "
            cmdText = cmdText & "         'N', "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,SALUTATION.SAC_ALIAS "
            cmdText = cmdText & "UNION ALL "
            cmdText = cmdText & "  SELECT SMC_SLNO, "
            cmdText = cmdText & "         MAX (SMC_DATE) SMC_DATE, "
            cmdText = cmdText & "         'N' SPRINT, "
            cmdText = cmdText & "         1 NOCOPY, "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,NVL(SALUTATION.SAC_ALIAS,'') SAC_ALIAS,BILLMAST.bm_no "
            cmdText = cmdText & "    FROM SAMPLECOLLECTION, BILLMAST,SALUTATION "
            cmdText = cmdText & "   WHERE     NVL (SMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND SAMPLECOLLECTION.BMC_SLNO = BILLMAST.BMC_SLNO "
            cmdText = cmdText & "         AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND BILLMAST.bm_no = ? "
            cmdText = cmdText & "         AND 'B' = ? "
            cmdText = cmdText & "         AND SALUTATION.SA_CODE = BILLMAST.SA_CODE "
            cmdText = cmdText & "   GROUP BY SMC_SLNO, "
            cmdText = cmdText & "         'N', "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,SALUTATION.SAC_ALIAS "
            cmdText = cmdText & "UNION ALL "
            cmdText = cmdText & "  SELECT SMC_SLNO, "
            cmdText = cmdText & "         MAX (SMC_DATE) SMC_DATE, "
            cmdText = cmdText & "         'N' SPRINT, "
            cmdText = cmdText & "         1 NOCOPY, "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,NVL(SALUTATION.SAC_ALIAS,'') SAC_ALIAS,BILLMAST.bm_no "
            cmdText = cmdText & "    FROM SAMPLECOLLECTION, BILLMAST,SALUTATION "
            cmdText = cmdText & "   WHERE     NVL (SMC_CANCEL, 'N') = 'N' "
            cmdText = cmdText & "         AND SAMPLECOLLECTION.BMC_SLNO = BILLMAST.BMC_SLNO "
            cmdText = cmdText & "         AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            ' A scalar subquery looks up the patient's service number, upper-cased, and matches
            ' SearchValue anywhere inside it. The value itself is bound unchanged, so it only
            ' matches when its letters are upper case.
            cmdText = cmdText & "         AND (SELECT upper(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =BILLMAST.PT_NO) like '%' || ? || '%' "
            cmdText = cmdText & "         AND 'SR' = ? "
            cmdText = cmdText & "         AND TRUNC(BMD_DATE)>= TO_DATE('" + New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") + "','" + "dd/MM/yyyy" + "') AND TRUNC(BMD_DATE)<= TO_DATE('" + New ClassDbFunctions().GetDateString(toDate, "dd/MM/yyyy") + "','" + "dd/MM/yyyy" + "') "
            cmdText = cmdText & "         AND SALUTATION.SA_CODE = BILLMAST.SA_CODE "
            cmdText = cmdText & "   GROUP BY SMC_SLNO, "
            cmdText = cmdText & "         'N', "
            cmdText = cmdText & "         BILLMAST.PTC_NAME, "
            cmdText = cmdText & "         BILLMAST.SA_CODE, "
            cmdText = cmdText & "         BILLMAST.PTC_SEX, "
            cmdText = cmdText & "         BILLMAST.PTN_DAYAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_MONTHAGE, "
            cmdText = cmdText & "         BILLMAST.PTN_YEARAGE, "
            cmdText = cmdText & "         PT_NO, "
            cmdText = cmdText & "         BM_NO, "
            cmdText = cmdText & "         BMC_CACR, "
            cmdText = cmdText & "         BILLMAST.BMC_SLNO,SALUTATION.SAC_ALIAS "

            ' Eight parameters, a value and type pair for each branch in branch order. The value
            ' comes first because each branch's value condition precedes its guard. The inlined
            ' date literals take no slot, so a new "?" in any branch needs a new pair entry in the
            ' matching position.
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchValue, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchType, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchValue, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchType, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchValue, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchType, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchValue, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchType, ""))
            _OleDbCommand.CommandText = cmdText

            Using oleReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtbBarCode.Load(oleReader)
            End Using

            Return dtbBarCode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the sample date and procedure description for each SAMPLECOLLECTION row of the given
    ''' sample within the given bill. The join runs SMC_TSCPDCODE to PRODESCRIPTION.PD_CODE, so a
    ''' row with no matching procedure code is left out.
    ''' </summary>
    Public Function GetProcedureForSample(ByVal smcslno As String, ByVal bmcslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim cmdText As String = ""
        Dim dtbBarCode As New DataTable
        Dim dtbBarcode_New As New DataTable
        Try
            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            cmdText = " SELECT SMC_DATE, PDC_DESC "
            cmdText = cmdText & "  FROM SAMPLECOLLECTION, PRODESCRIPTION "
            cmdText = cmdText & " WHERE     SAMPLECOLLECTION.SMC_TSCPDCODE = PRODESCRIPTION.PD_CODE "
            cmdText = cmdText & "       AND SMC_SLNO = ? "
            cmdText = cmdText & "       AND BMC_SLNO = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(smcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.CommandText = cmdText

            Using oleReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtbBarCode.Load(oleReader)
            End Using

            Return dtbBarCode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs PROC_TESTRESULTUPDATION in an anonymous PL/SQL block inside a transaction and returns
    ''' True once it commits, or False after logging a failure.
    ''' </summary>
    Public Function ExecuteLabProcedure(ByVal ptno As String, ByVal BmcSlno As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim cmdText As String = ""

        Dim cmdState As String

        Dim _objSettingsDAL As New SettingsDAL
        Try
            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTransaction
            Dim iRefNo As Integer

            cmdText = "BEGIN PROC_TESTRESULTUPDATION(?,?) ;END;"
            ' The bill serial is bound first and the patient number second, matching the
            ' procedure's argument order in the block. BmcSlno is trimmed without a Nothing check,
            ' so a Nothing value throws inside the Try and the method returns False.
            _OleDbCommand.Parameters.AddWithValue("?", BmcSlno.Trim())
            _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))

            _OleDbCommand.CommandText = cmdText
            iRefNo = _OleDbCommand.ExecuteNonQuery()

            _OleDbTransaction.Commit()
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct OPC_SLNO values of the listed bills, together with each bill's BMC_CACR
    ''' and its BMC_ER flag (NULL reported as 'N'), limited to the given MH_CODE.
    ''' </summary>
    Public Function GetBillDetailsParam(ByVal billSlno As String, ByVal MhCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim cmdText As String = ""
        Dim dtbBarCode As New DataTable
        Dim dtbBarcode_New As New DataTable

        Try
            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            cmdText = "SELECT DISTINCT "
            cmdText = cmdText & "  BILLDETL.OPC_SLNO, "
            cmdText = cmdText & "  BILLMAST.BMC_CACR, "
            cmdText = cmdText & "  NVL(BILLMAST.BMC_ER,'N') BMC_ER "
            cmdText = cmdText & "FROM "
            cmdText = cmdText & "  BILLMAST, "
            cmdText = cmdText & "  BILLDETL "
            cmdText = cmdText & "WHERE "
            cmdText = cmdText & "  BILLMAST.BMC_SLNO  = BILLDETL.BMC_SLNO "
            ' The IN-list parameters are appended while this text is built, before MhCode is added
            ' below, which matches the placeholders' order in the text: IN list first, MH_CODE
            ' last. Moving the MH_CODE condition ahead of the IN list would require adding MhCode
            ' first.
            cmdText = cmdText & "AND BILLMAST.BMC_SLNO IN(" + AddInListParameters(_OleDbCommand, billSlno) + ") "
            cmdText = cmdText & "AND BILLMAST.MH_CODE =?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            _OleDbCommand.CommandText = cmdText

            Using oleReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtbBarCode.Load(oleReader)
            End Using

            Return dtbBarCode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                        "Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits valueList on commas, trims each item, removes one pair of surrounding single quotes
    ''' and turns doubled quotes back into single ones, then adds each item as a positional
    ''' parameter. Returns the matching "?,?,..." text. For example, "'A1', B2 ,'O''X'" binds A1, B2
    ''' and O'X and returns "?,?,?". Nothing or "" binds one empty string and returns "?".
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal valueList As String) As String
        Dim placeholders As New List(Of String)
        ' The split ignores quoting, so "'a,b'" becomes the items "'a" and "b'". Neither is both
        ' opened and closed by a quote, so both keep their quote characters.
        For Each item As String In If(valueList, "").Split(","c)
            Dim value As String = item.Trim()
            ' The length check keeps a lone "'" from counting as both the opening and closing
            ' quote.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            cmd.Parameters.AddWithValue("?", value)
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

End Class
