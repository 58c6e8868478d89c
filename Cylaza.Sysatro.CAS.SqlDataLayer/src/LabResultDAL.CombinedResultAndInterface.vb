' Reads and writes laboratory test data through OleDb against an Oracle-style database. Each
' public method opens its own connection from the AppSettings connection string, runs one
' statement, and then disposes the command and the connection in Finally. Any error is logged
' through SaveTextToFile, and the method returns Nothing (or False for the update).
' GetCombinedResult binds its filter lists as positional parameters built by
' AddTypedInListParameters. The other methods embed caller values as quoted literals with single
' quotes doubled. UpdateLabResultFromInterface is the only writer, and it runs its procedure call
' inside a transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

#Region "Fields Decleration"

#End Region


#Region "Functions"
    ''' <summary>
    ''' Each argument is a comma list in the format AddTypedInListParameters accepts. Any failure is
    ''' logged and returns Nothing rather than an empty table.
    ''' </summary>
    Public Function GetCombinedResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String) As DataTable
        ' These are created before Try so that the Finally block can dispose them on every path,
        ' including when Open fails.
        Dim oAppSettings As New AppSettings
        Dim DbConObj As New OleDbConnection
        Dim DbCmdObj As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strSQLstr As String = ""
        Try
            DbConObj.ConnectionString = oAppSettings.GetConnectionString()
            DbConObj.Open()
            ' Side effect: this assigns the instance field sClinicalUser on every call, even
            ' though the query below never reads it.
            sClinicalUser = oAppSettings.GetClinicalUser()
            DbCmdObj.Connection = DbConObj


            strSQL = " SELECT TESTRESULT.BMC_SLNO, "
            strSQL &= "       TESTRESULT.BMC_CNT, "
            strSQL &= "       TESTRESULT.PD_CODE, "
            strSQL &= "       TESTRESULT.TSC_PDCODESUB, "
            strSQL &= "       TESTRESULT.TSC_UNITS, "
            strSQL &= "       TESTRESULT.TSC_RESULT, "
            strSQL &= "       TESTRESULT.TSN_RESULT, "
            strSQL &= "       TESTRESULT.TSC_NORMAL, "
            ' A missing normal-range bound comes back as 0, so a result with no range reads as 0
            ' to 0 rather than DBNull.
            strSQL &= "       nvl(TESTRESULT.TSN_FROM_NORM,0) TSN_FROM_NORM, "
            strSQL &= "       nvl(TESTRESULT.TSN_TO_NORM,0) TSN_TO_NORM, "
            strSQL &= "       TESTRESULT.LT_CODE, "
            strSQL &= "       TESTRESULT.TSC_ENTERED, "
            strSQL &= "       TESTRESULT.TSC_CHECKED, "
            strSQL &= "       TESTRESULT.TSC_PRINTED, "
            strSQL &= "       TESTRESULT.TSC_PREPUSCODE, "
            strSQL &= "       TESTRESULT.TSC_CHEKUSCODE, "
            strSQL &= "       TESTRESULT.TSD_ENTDATE, "
            strSQL &= "       TESTRESULT.TSC_COMP, "
            strSQL &= "       PROGROUP.PGC_DESC, "
            strSQL &= "       PRODESCRIPTION.PDC_DESC, "
            ' This is the effective report type. NVL turns a null TESTRESULT.PDC_TESTREPTYPE into
            ' '-', and DECODE then falls back to PRODESCRIPTION.PDC_REPTYPE. For example, null
            ' gives the procedure's type, while 'N' stays 'N'. A stored '-' is treated the same as
            ' null.
            strSQL &= "       DECODE (NVL (TESTRESULT.PDC_TESTREPTYPE, '-'), "
            strSQL &= "               '-', PRODESCRIPTION.PDC_REPTYPE, "
            strSQL &= "               TESTRESULT.PDC_TESTREPTYPE) "
            strSQL &= "          PRODESCRIPTION_PDC_REPTYPE, "
            strSQL &= "       NVL(TESTRESULT.TDC_RESULTFLAG,'N') TDC_RESULTFLAG, "
            strSQL &= "       TESTRESULT.BDC_FILMNO, "
            strSQL &= "       TESTRESULT.XRD_TOTCNT, "
            strSQL &= "       TESTRESULT.BMD_COLL, "
            strSQL &= "       PRODESCRIPTION.PDC_PRINT, "
            strSQL &= "       TESTRESULT.TESTREMARKS, "
            strSQL &= "       TESTRESULT.SMC_SLNO, "
            strSQL &= "       TRUNC (TSN_RESULT) NUMRESULT, "
            strSQL &= "       NVL (TESTRESULT.TGN_NO, 0) TGN_NO, "
            strSQL &= "       NVL (PROGROUP.PGN_ORDER, 0) PGN_ORDER, "
            strSQL &= "       NVL (PRODESCRIPTION.PDN_ORDER, 0) PDN_ORDER, "
            strSQL &= "       TSC_MAIN_PDCODESUB, "
            strSQL &= "       PROGROUP.PG_CODE, "
            ' These are constant columns, so every returned row carries IMAGENUMBER and
            ' RPC_DETAILS1 with the same fixed values.
            strSQL &= "       0 IMAGENUMBER, "
            strSQL &= "       '' RPC_DETAILS1, "
            strSQL &= "       NVL (TESTRESULT.TSC_DOUBLEVERIFICATION, 'N') TSC_DOUBLEVERIFICATION, "
            strSQL &= "       TESTRESULT.TSC_ADVICE, "
            strSQL &= "       TESTRESULT.TSC_METHOD, "
            strSQL &= "       TESTRESULT.TSC_INTERPRETATION, "
            strSQL &= "       TESTRESULT.TSC_TESTGROUPREMARK PDC_RESULTREMARK, "
            strSQL &= "       NVL (TESTRESULT.TSC_RESULTSYMBOL, ' ') TSC_RESULTSYMBOL, "
            strSQL &= "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE,TSC_NORMTYPE,  "
            ' These are scalar subqueries on PD_CODE. A code with no PRODESCRIPTION row yields
            ' null, and a code matching more than one row makes Oracle raise an error, which sends
            ' the whole call to the catch path.
            strSQL &= "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE,(SELECT PRODESCRIPTION.PDC_PRINT FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE ) TESTGROUPRESULT,(SELECT PRODESCRIPTION.PDC_PRINT FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_MAIN_PDCODESUB ) TESTSUBGROUPRESULT,NVL(TSC_PANIC,'N') TSC_PANIC ,"
            ' MAINPDCODEORDER takes the TESTGROUP position of the main sub-code under this
            ' PD_CODE. When no such TESTGROUP row exists, it falls back to the main sub-code's own
            ' PDN_ORDER. The rounding flag defaults to 'N' and the rounding digits default to 3.
            ' The interpretation status is looked up per BILLDETL.MH_CODE and defaults to 'N'.
            strSQL &= "   NVL((SELECT PDC_INTERPRETATION FROM VW_PRODESCRIPTION WHERE VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE AND VW_PRODESCRIPTION.MH_CODE=BILLDETL.MH_CODE),'N') PDC_INTERPRETATIONSTATUS,NVL(PDC_RESULTROUND,'N') PDC_RESULTROUND ,NVL(PDN_RESULTROUND,3) PDN_RESULTROUND,NVL((SELECT NVL(TESTGROUP.TGN_NO,0) FROM   TESTGROUP WHERE  TESTGROUP.TG_PDCODE = TESTRESULT.TSC_MAIN_PDCODESUB AND TESTGROUP.PD_CODE= TESTRESULT.PD_CODE),(SELECT NVL(PRODESCRIPTION.PDN_ORDER,0) FROM   PRODESCRIPTION WHERE  PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_MAIN_PDCODESUB)) MAINPDCODEORDER,(SELECT NVL(PRODESCRIPTION.PDN_ORDER,0) FROM   PRODESCRIPTION WHERE  PRODESCRIPTION.PD_CODE = TESTRESULT.PD_CODE) PDCODEORDER,NVL(TSC_ABNORMAL,'N') TSC_ABNORMAL, NVL (TESTRESULT.TGN_NO, 0) TESTRESULTTGN_NO, "
            strSQL &= "   Sampletype.Smc_Desc "
            ' The joins use old Oracle syntax: (+) marks the optional side. A result without a
            ' sample type or test group still appears, with nulls. A result lacking a matching
            ' BILLDETL, PRODESCRIPTION or PROGROUP row is dropped. Several TESTGROUP matches
            ' repeat the result row.
            strSQL &= "  FROM TESTRESULT, "
            strSQL &= "       PRODESCRIPTION, "
            strSQL &= "       PROGROUP, "
            strSQL &= "       BILLDETL, "
            strSQL &= "       TESTGROUP, "
            strSQL &= "       Sampletype "
            strSQL &= " WHERE     TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
            strSQL &= "       AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
            strSQL &= "       AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            strSQL &= "       AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            strSQL &= "       And Prodescription.Sm_Code = Sampletype.Sm_Code(+) "
            strSQL &= "       AND PROGROUP.PG_CODE = TESTRESULT.PG_CODE "
            strSQL &= "       AND TESTGROUP.TG_PDCODE(+) = TESTRESULT.TSC_PDCODESUB "
            strSQL &= "       AND TESTGROUP.PD_CODE(+) = TESTRESULT.PD_CODE "
            ' Placeholders are positional, so parameters must be added in the order their "?"
            ' marks appear in the text. The left-to-right concatenation of these four calls keeps
            ' that order. For example, "'A1', 2" yields "?,?" plus a string and a Decimal
            ' parameter. An empty or Nothing list throws, and the method then returns Nothing.
            strSQL &= "       AND TESTRESULT.BMC_SLNO IN (" & AddTypedInListParameters(DbCmdObj, bmcslno) & ") "
            strSQL &= "       AND TESTRESULT.BMC_CNT IN(" & AddTypedInListParameters(DbCmdObj, bmccnt) & " ) "
            strSQL &= "       AND TESTRESULT.PD_CODE IN (" & AddTypedInListParameters(DbCmdObj, pdcode) & " ) "
            strSQL &= "       AND TESTRESULT.TSC_PDCODESUB IN (" & AddTypedInListParameters(DbCmdObj, pdcodesub) & ") "
            ' The DECODE is repeated here because Oracle does not allow the select-list alias in
            ' WHERE. Only rows whose effective report type is one of the listed codes are
            ' returned.
            strSQL &= "       AND DECODE (NVL (TESTRESULT.PDC_TESTREPTYPE, '-'), "
            strSQL &= "                   '-', PRODESCRIPTION.PDC_REPTYPE, "
            strSQL &= "                   TESTRESULT.PDC_TESTREPTYPE) IN "
            strSQL &= "              ('N', 'D', 'B', 'U', 'S', 'A', 'Y', 'X', 'I','M','P') "

            strSQL &= " ORDER BY BMC_SLNO,PGN_ORDER,PGC_DESC,PDN_ORDER,PD_CODE,TGN_NO,BMC_CNT "

            DbCmdObj.CommandText = strSQL
            ' Load drains the reader into dt before Using closes it. The table therefore holds
            ' every row even after the connection is gone.
            Using dr As OleDbDataReader = DbCmdObj.ExecuteReader
                dt.Load(dr)
            End Using
            ' Close only runs on success. The Dispose calls in Finally release the connection when
            ' an exception skips this line.
            DbConObj.Close()
            GetCombinedResult = dt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this catch path expects to
            ' run inside a web request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetCombinedResult = Nothing
        Finally
            DbCmdObj.Dispose()
            DbConObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Parses a comma-separated list, adding one OleDb parameter per item and returning matching
    ''' "?" marks. A single-quoted item becomes a String parameter, and a doubled quote inside it
    ''' stands for one quote. A bare item must parse as a Decimal. Whitespace around items is
    ''' skipped. An empty list, an empty item, an unterminated quote, junk after an item, or a
    ''' non-numeric bare token throws ArgumentException. For example, " 'x' , 1.5e2 " gives "?,?"
    ''' with the values "x" and 150.
    ''' </summary>
    Private Shared Function AddTypedInListParameters(ByVal cmd As OleDbCommand, ByVal list As String) As String
        ' Nothing is treated as an empty string. That hits the empty-value check on the first
        ' pass, so at least one item is always required.
        Dim s As String = If(list, String.Empty)
        Dim pos As Integer = 0
        Dim marks As New System.Collections.Generic.List(Of String)
        Do
            While pos < s.Length AndAlso Char.IsWhiteSpace(s(pos))
                pos += 1
            End While
            ' Reaching the end here means an item was expected but missing. This covers empty
            ' input as well as "1," and "1, ,2".
            If pos >= s.Length Then Throw New ArgumentException("Empty value in list.")
            If s(pos) = "'"c Then
                Dim sb As New System.Text.StringBuilder
                pos += 1
                Do
                    If pos >= s.Length Then Throw New ArgumentException("Unterminated value in list.")
                    If s(pos) = "'"c Then
                        ' A doubled quote is an escaped quote and does not end the item. For
                        ' example, 'O''Brien' yields O'Brien.
                        If pos + 1 < s.Length AndAlso s(pos + 1) = "'"c Then
                            sb.Append("'"c)
                            pos += 2
                        Else
                            pos += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(s(pos))
                        pos += 1
                    End If
                Loop
                ' OleDb ignores parameter names and binds by position, which is why every
                ' parameter is named "?".
                cmd.Parameters.AddWithValue("?", sb.ToString())
            Else
                Dim start As Integer = pos
                ' A bare token runs up to the next comma. Inner spaces therefore stay in the
                ' token, so "1 2" later fails to parse.
                While pos < s.Length AndAlso s(pos) <> ","c
                    pos += 1
                End While
                Dim token As String = s.Substring(start, pos - start).Trim()
                Dim number As Decimal
                ' NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding
                ' spaces. InvariantCulture makes "2.5" parse the same on any server locale. For
                ' example, "-3" is accepted but "abc" throws.
                If Not Decimal.TryParse(token, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
                    Throw New ArgumentException("Invalid value in list.")
                End If
                cmd.Parameters.AddWithValue("?", number)
            End If
            marks.Add("?")
            ' After an item only whitespace, the end of the text, or a comma may follow. So "'a'b"
            ' throws, while a trailing comma loops back and fails on the empty-value check.
            While pos < s.Length AndAlso Char.IsWhiteSpace(s(pos))
                pos += 1
            End While
            If pos >= s.Length Then Exit Do
            If s(pos) <> ","c Then Throw New ArgumentException("Invalid value in list.")
            pos += 1
        Loop
        Return String.Join(",", marks.ToArray())
    End Function
    ''' <summary>
    ''' Returns the INTERFACE_SMPLIST rows inserted at or after SampleDate for one lab outlet. The
    ''' rows are loaded into a table, or Nothing is returned on any error.
    ''' </summary>
    Public Function GetPendingLabProceduresForInterface(ByVal SampleDate As Date, ByVal LabOutlet As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim DbCmdObj As New OleDbCommand
        Dim DbConObj As New OleDbConnection
        Dim strSQL As String = ""
        'To Make As Table Object
        Dim dt As New DataTable
        Try
            DbConObj.ConnectionString = oAppSettings.GetConnectionString()
            DbConObj.Open()
            DbCmdObj.Connection = DbConObj
            strSQL = "SELECT "
            strSQL &= "  SMC_SLNO, "
            strSQL &= "  PD_CODE, "
            strSQL &= "  TSC_PDCODESUB, "
            strSQL &= "  BMC_SLNO, "
            strSQL &= "  PT_NO, "
            strSQL &= "  PTC_PTNAME, "
            strSQL &= "  PTC_SEX, "
            strSQL &= "  PTN_DAYAGE, "
            strSQL &= "  PTN_MONTHAGE, "
            strSQL &= "  PTN_YEARAGE, "
            strSQL &= "  PTC_REPEAT, "
            strSQL &= "  PTC_PROCESSED, "
            strSQL &= "  DEVICENAME, "
            strSQL &= "  INSTANCENAME, "
            strSQL &= "  BMC_HL7UPDATE, "
            strSQL &= "  SM_CODE, "
            strSQL &= "  IFC_MHCODE, "
            strSQL &= "  BMC_CNT, "
            strSQL &= "  SMD_INSDATE "
            strSQL &= "FROM "
            strSQL &= "  INTERFACE_SMPLIST "
            strSQL &= "WHERE "
            ' The .NET mask "dd/MM/yyyy hh:mm:ss tt" writes a 12-hour time with AM/PM, and the
            ' Oracle mask parses that same layout. The two masks must change together; for
            ' example, 14:05:09 is written as 02:05:09 PM.
            strSQL &= "  SMD_INSDATE >= TO_DATE('" & New ClassDbFunctions().GetDateString(SampleDate, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM')"
            ' The outlet is embedded as a literal with single quotes doubled, and it must match
            ' IFC_LABOUTLET exactly.
            strSQL &= "  AND IFC_LABOUTLET='" & Replace(LabOutlet, "'", "''") & "'"
            DbCmdObj.CommandText = strSQL
            Using dr As OleDbDataReader = DbCmdObj.ExecuteReader
                dt.Load(dr)
            End Using
            DbConObj.Close()
            GetPendingLabProceduresForInterface = dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPendingLabProceduresForInterface = Nothing
        Finally
            DbCmdObj.Dispose()
            DbConObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Calls the LAB_TWOWAY_UPDATION_NEW procedure in an anonymous PL/SQL block, passing the nine
    ''' LabResultUpdation values in a fixed positional order. The call runs inside a transaction
    ''' that is committed on success and rolled back on error.
    ''' </summary>
    Public Function UpdateLabResultFromInterface(ByVal LabResultUpdation As LabResultUpdation) As Boolean
        Dim oAppSettings As New AppSettings
        Dim DbConObj As New OleDbConnection
        Dim DbCmdObj As New OleDbCommand
        Dim trnRecords As OleDbTransaction = Nothing
        Dim ClsDiagDB As New ClassDbFunctions
        Dim strSQL As String = ""
        Dim rowsAffected As Integer

        Try
            DbConObj.ConnectionString = oAppSettings.GetConnectionString()
            DbConObj.Open()
            DbCmdObj.Connection = DbConObj

            'Instantiating OleDb transaction object
            trnRecords = DbConObj.BeginTransaction
            DbCmdObj.Transaction = trnRecords

            With LabResultUpdation
                ' Every argument except the numeric result is quoted with single quotes doubled.
                ' Val turns NumericResult into a number, so it is written unquoted.
                strSQL = "BEGIN LAB_TWOWAY_UPDATION_NEW('" & Replace(.EquipmentID, "'", "''") & "','" & Replace(.PortNo, "'", "''") & "','" & Replace(.SampleNo, "'", "''") & "','" & Replace(.SubTestCode, "'", "''") & "','" & Replace(.CharacterResult, "'", "''") & "'," & Val(.NumericResult) & ",'" & Replace(.SerialNo, "'", "''") & "','" & Replace(.BillNo, "'", "''") & "','" & Replace(.MainTestCode, "'", "''") & "'); END; "
            End With

            DbCmdObj.CommandText = strSQL
            rowsAffected = DbCmdObj.ExecuteNonQuery()

            ' The commit happens before the row count is checked. Work done by the procedure is
            ' kept even when this method returns False.
            trnRecords.Commit()
            DbConObj.Close()

            ' The method returns True only when the provider reports at least one affected row. A
            ' count of 0 gives False although no error occurred.
            If rowsAffected >= 1 Then
                UpdateLabResultFromInterface = True
            Else
                UpdateLabResultFromInterface = False
            End If
        Catch ex As Exception
            ' The rollback only runs if BeginTransaction succeeded. A failure during Open leaves
            ' trnRecords as Nothing.
            If trnRecords IsNot Nothing Then trnRecords.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            UpdateLabResultFromInterface = False
        Finally
            DbCmdObj.Dispose()
            DbConObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists procedures whose category type is 'L'. When ProcedureCode is non-blank, the list
    ''' narrows to that one code.
    ''' </summary>
    Public Function GetLabProcedureListForInterface(ByVal ProcedureCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim DbCmdObj As New OleDbCommand
        Dim DbConObj As New OleDbConnection
        Dim strSQL As String = ""

        'To Make As Table Object
        Dim dt As New DataTable
        Try
            DbConObj.ConnectionString = oAppSettings.GetConnectionString()
            DbConObj.Open()
            DbCmdObj.Connection = DbConObj
            strSQL = "SELECT "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "  PRODESCRIPTION.PG_CODE, "
            strSQL &= "  PRODESCRIPTION.PDN_AMOUNT, "
            strSQL &= "  PRODESCRIPTION.PDN_RATE, "
            strSQL &= "  PRODESCRIPTION.PDN_COST, "
            strSQL &= "  PRODESCRIPTION.PDC_NORMTYPE, "
            strSQL &= "  PRODESCRIPTION.PDC_REPTYPE, "
            strSQL &= "  PRODESCRIPTION.CLINICALPROCCODE, "
            strSQL &= "  PRODESCRIPTION.PRD_HL7, "
            strSQL &= "  PRODESCRIPTION.OU_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_REQINBILLSCRN, "
            strSQL &= "  PRODESCRIPTION.COUCODE, "
            strSQL &= "  PRODESCRIPTION.PDC_STATUS, "
            strSQL &= "  PRODESCRIPTION.PDN_ORDER, "
            strSQL &= "  PRODESCRIPTION.PDC_DEDCONS, "
            strSQL &= "  PRODESCRIPTION.CPT_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_RESULTENTRY, "
            strSQL &= "  PRODESCRIPTION.PDN_MINIMUMRATE, "
            strSQL &= "  PRODESCRIPTION.PDN_MAXIMUMRATE, "
            strSQL &= "  PRODESCRIPTION.PDC_HOUR, "
            strSQL &= "  PRODESCRIPTION.EQUIPMENT, "
            strSQL &= "  PRODESCRIPTION.PDC_MINHOUR, "
            strSQL &= "  PRODESCRIPTION.PDC_NURSPROCEDURE, "
            strSQL &= "  PRODESCRIPTION.PDC_INTERPRETATION, "
            strSQL &= "  PRODESCRIPTION.PDC_GROUP "
            strSQL &= "FROM "
            strSQL &= "  PRODESCRIPTION, "
            strSQL &= "  PROGROUP, "
            strSQL &= "  PROCATEGORY "
            strSQL &= "WHERE "
            strSQL &= "  PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE(+) "
            ' Comparing PCC_TYPE without (+) requires a PROCATEGORY match. Procedures whose group
            ' or category is missing are therefore excluded, despite the outer joins above.
            strSQL &= "AND PROGROUP.PC_CODE        = PROCATEGORY.PC_CODE(+) "
            strSQL &= "AND PROCATEGORY.PCC_TYPE    = 'L'"

            ' A blank or all-space code returns every matching procedure. A Nothing code throws at
            ' Trim, so the method logs the error and returns Nothing.
            If ProcedureCode.Trim.Length > 0 Then
                strSQL &= "AND PRODESCRIPTION.PD_CODE   = '" & Replace(ProcedureCode, "'", "''") & "'"
            End If

            DbCmdObj.CommandText = strSQL
            Using dr As OleDbDataReader = DbCmdObj.ExecuteReader
                dt.Load(dr)
            End Using
            DbConObj.Close()
            GetLabProcedureListForInterface = dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetLabProcedureListForInterface = Nothing
        Finally
            DbCmdObj.Dispose()
            DbConObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the ExecuteScalar value of a COUNT over APIUSERS, or Nothing on error. The user name
    ''' is matched case-insensitively after trimming, while the authorization ID is matched exactly
    ''' after trimming. A count above zero means at least one row matched both values.
    ''' </summary>
    Public Function AuthenticateUser(ByVal UserName As String, ByVal gAuthorizationID As String) As Object
        Dim oAppSettings As New AppSettings
        Dim DbCmdObj As New OleDbCommand
        Dim DbConObj As New OleDbConnection
        Dim strSQL As String = ""
        'To Make As Table Object
        Dim dt As New DataTable
        Try
            DbConObj.ConnectionString = oAppSettings.GetConnectionString()
            DbConObj.Open()
            DbCmdObj.Connection = DbConObj
            ' A Nothing UserName or gAuthorizationID throws here, before any query runs, and the
            ' method returns Nothing.
            strSQL = " SELECT COUNT(AUC_USERNAME) FROM APIUSERS WHERE UPPER(AUC_USERNAME)='" & UserName.Trim.ToUpper.Replace("'", "''") & "' AND AUC_AUTHID='" & gAuthorizationID.Trim.Replace("'", "''") & "'"
            DbCmdObj.CommandText = strSQL
            Dim objresult As Object = DbCmdObj.ExecuteScalar
            AuthenticateUser = objresult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            AuthenticateUser = Nothing
        Finally
            DbCmdObj.Dispose()
            DbConObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For one result row this returns the sample number, the worklist number and the elapsed time
    ''' since collection as text. It also returns the same elapsed time cut to the duration unit,
    ''' and the allowed duration, both in minutes.
    ''' </summary>
    Public Function GetHeaderResultScreenSampleNo(ByVal Bookno As String, ByVal Billno As String, ByVal Procode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim DbConObj As New OleDbConnection
        Dim DbCmdObj As New OleDbCommand
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            DbConObj.ConnectionString = oAppSettings.GetConnectionString()
            DbConObj.Open()
            DbCmdObj.Connection = DbConObj
            ' The aliases are quoted, so Oracle keeps their mixed case and the table columns are
            ' exactly Sampleno and Worklistno. Unquoted aliases such as Elapsetime come back upper
            ' case.
            strSQL += "SELECT SMC_SLNO ""Sampleno"", "
            strSQL += "  TSC_WORKLISTNO  ""Worklistno"", "
            ' Total hours are days × 24 plus hours, so 1 day 3 hours 20 minutes reads "27 Hours,
            ' 20 Minutes". Cancelled collections are skipped. If non-cancelled collections give
            ' more than one distinct value, the scalar subquery raises an error.
            strSQL += "(Select Distinct (Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date))||' Hours, '||Extract(Minute From Systimestamp - Smc_Date) ||' Minutes' From Samplecollection Where Smc_Slno = Testresult.Smc_Slno And Nvl(Smc_Cancel,'N') = 'N' And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime, "
            ' The elapsed time is turned into minutes down to the duration type's unit. For 1 day 3
            ' hours 20 minutes, 'D' gives 1440, 'H' gives 1620 and 'M' gives 1640. Any other
            ' type gives 0.
            strSQL += "(Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60,"
            strSQL += "'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            strSQL += "From Samplecollection "
            strSQL += "Where Smc_Slno = Testresult.Smc_Slno "
            strSQL += "And Nvl(Smc_Cancel,'N') = 'N' "
            strSQL += "And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno "
            strSQL += "And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime, "
            ' The allowed duration is converted to minutes, the same unit as Actelapsetime. For
            ' example, 2 with 'H' gives 120 and 1 with 'D' gives 1440, while an unknown unit gives
            ' 0.
            strSQL += "Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60,"
            strSQL += "'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration "
            strSQL += "FROM testresult,Prodescription "
            strSQL += "WHERE Testresult.Tsc_Pdcodesub = Prodescription.Pd_Code "
            ' All three keys are compared as quoted text literals with single quotes doubled.
            ' Several matching TESTRESULT rows each produce one output row.
            strSQL += "And BMC_SLNO   ='" & Replace(Bookno, "'", "''") & "' "
            strSQL += "AND BMC_CNT      ='" & Replace(Billno, "'", "''") & "' "
            strSQL += "AND TSC_PDCODESUB='" & Replace(Procode, "'", "''") & "'"
            DbCmdObj.CommandText = strSQL
            Using dr As OleDbDataReader = DbCmdObj.ExecuteReader
                dt.Load(dr)
            End Using
            DbConObj.Close()
            GetHeaderResultScreenSampleNo = dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetHeaderResultScreenSampleNo = Nothing
        Finally
            DbCmdObj.Dispose()
            DbConObj.Dispose()
        End Try
    End Function
#End Region
End Class
