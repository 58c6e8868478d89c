' Reads and updates radiology billing-detail rows and inpatient patient records with
' Oracle-dialect SQL (NVL, DECODE, SYSDATE, (+) outer joins) sent through OleDb. Each public
' method opens its own connection from AppSettings.GetConnectionString, disposes command and
' connection in Finally, and on failure logs through AppSettings.SaveTextToFile before returning
' False or Nothing. The patient search runs in two steps: GetFilterConditions turns Criteria items
' into WHERE-clause text, checked by IsColumnName, IsComparisonOperator and IsLinkOperator, and
' GetDatatable embeds that text in a fixed join. Both steps share the table aliases A (PATIENT)
' and C (IPADMISS), so a field mapping must use an alias that the FROM clause defines.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Resources
Imports System.Data.OleDb
Imports System.Web

Partial Public Class RadiologyDAL

#Region "Result Ready"


    ''' <summary>
    ''' Method which updates the processed / result completed status of a bill detail
    ''' </summary>
    ''' <returns>True when the update succeeded, otherwise False</returns>
    Public Function UpdateResultReady(ByVal BkSlno As String, _
                                      ByVal BmcCnt As String, _
                                      ByVal UsCode As String, _
                                      ByVal doCode As String, _
                                      ByVal docName As String, _
                                      ByVal nurCode As String, _
                                      ByVal nurName As String, _
                                      Optional ByVal Type As String = "R") As Object
        ' Type selects the update: "R" marks the result completed and records the radiology doctor
        ' and nurse, "S" marks only the processed status, and "U" resets the processed status,
        ' user and date. Returns True when the statement runs and commits, and False after a
        ' rollback.
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim oTransaction As OleDb.OleDbTransaction
        Dim CmdTxt As String = ""
        Dim dsResultReady As New DataTable
        Dim nRowsEffected As Integer

        oConnection.ConnectionString = oAppSettings.GetConnectionString()
        oConnection.Open()
        oCommand.Connection = oConnection
        ' The processed-count query and the update run on this one transaction, so both are
        ' committed together or rolled back together.
        oTransaction = oConnection.BeginTransaction
        oCommand.Transaction = oTransaction

        Try
            ' In result mode the processed columns are written only if the row is not yet
            ' processed, so an earlier processed user and date are kept.
            If Type = "R" Then
                CmdTxt = " SELECT COUNT(*) FROM  BILLDETL WHERE BMC_SLNO = ? AND BMC_CNT=? AND NVL(BDC_PROCESSED,'N')='Y' "
                oCommand.CommandText = CmdTxt
                ' OleDb binds "?" placeholders by the order the parameters are added, not by name,
                ' so each AddWithValue must follow the placeholder order in the SQL text.
                oCommand.Parameters.AddWithValue("?", BkSlno.Trim())
                oCommand.Parameters.AddWithValue("?", If(BmcCnt, ""))
                Dim oProcessedCount As Object = oCommand.ExecuteScalar
                ' The count query's two parameters must be cleared, or they would bind to the
                ' first placeholders of the update built next.
                oCommand.Parameters.Clear()
                ' A count of 0 means no matching row has BDC_PROCESSED = 'Y' (NULL counts as 'N').
                ' The row is then marked processed and result-completed in one statement;
                ' otherwise only the result-completed and radiology columns change.
                If oProcessedCount = 0 Then
                    CmdTxt = " UPDATE BILLDETL "
                    CmdTxt += "   SET BDC_PROCESSED = 'Y', "
                    CmdTxt += "       BDC_PROCESSEDUSCODE = ?, "
                    CmdTxt += "       BDD_PROCESSEDDATE = SYSDATE, "
                    CmdTxt += "       BDC_RESULTCOMPLETED = 'Y', "
                    CmdTxt += "       BDC_RCOMPLETEDUSCODE = ?, "
                    CmdTxt += "       Bdc_Raddocode = ?, "
                    CmdTxt += "       Bdc_Raddoname = ?, "
                    CmdTxt += "       Bdc_RadNurcode = ?, "
                    CmdTxt += "       Bdc_RadNurname = ?, "
                    CmdTxt += "       BDD_RCOMPLETEDDATE = SYSDATE "
                    CmdTxt += " WHERE BMC_SLNO = ? AND BMC_CNT=?  "
                    ' UsCode is added twice because it fills both BDC_PROCESSEDUSCODE and
                    ' BDC_RCOMPLETEDUSCODE, the first two placeholders.
                    oCommand.Parameters.AddWithValue("?", If(UsCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(UsCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(doCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(docName, ""))
                    oCommand.Parameters.AddWithValue("?", If(nurCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(nurName, ""))
                Else
                    CmdTxt = " UPDATE BILLDETL "
                    CmdTxt += "  SET  BDC_RESULTCOMPLETED = 'Y', "
                    CmdTxt += "       BDC_RCOMPLETEDUSCODE = ?, "
                    CmdTxt += "       Bdc_Raddocode = ?, "
                    CmdTxt += "       Bdc_Raddoname = ?, "
                    CmdTxt += "       Bdc_RadNurcode = ?, "
                    CmdTxt += "       Bdc_RadNurname = ?, "
                    CmdTxt += "       BDD_RCOMPLETEDDATE = SYSDATE "
                    CmdTxt += " WHERE BMC_SLNO = ? AND BMC_CNT=? "
                    oCommand.Parameters.AddWithValue("?", If(UsCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(doCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(docName, ""))
                    oCommand.Parameters.AddWithValue("?", If(nurCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(nurName, ""))
                End If
            ElseIf Type = "S" Then
                ' Processed-only mode sets the processed flag, user and SYSDATE and leaves the
                ' result-completed columns untouched. Its one SET parameter is UsCode.
                CmdTxt = " UPDATE BILLDETL "
                CmdTxt += "   SET BDC_PROCESSED = 'Y', "
                CmdTxt += "       BDC_PROCESSEDUSCODE = ?, "
                CmdTxt += "       BDD_PROCESSEDDATE = SYSDATE "
                CmdTxt += " WHERE BMC_SLNO = ? AND BMC_CNT=? "
                oCommand.Parameters.AddWithValue("?", If(UsCode, ""))
            ElseIf Type = "U" Then
                ' Unprocess mode uses literal values and no SET parameters, so only the two WHERE
                ' parameters added below are bound.
                CmdTxt = " UPDATE BILLDETL "
                CmdTxt += "   SET BDC_PROCESSED = '', "
                CmdTxt += "       BDC_PROCESSEDUSCODE = '', "
                CmdTxt += "       BDD_PROCESSEDDATE = '' "
                CmdTxt += " WHERE BMC_SLNO = ? AND BMC_CNT=? "
            End If
            ' The WHERE parameters are appended last in every mode because BMC_SLNO and BMC_CNT
            ' are always the final two placeholders. A Nothing BmcCnt binds as an empty string.
            oCommand.Parameters.AddWithValue("?", BkSlno.Trim())
            oCommand.Parameters.AddWithValue("?", If(BmcCnt, ""))

            oCommand.CommandText = CmdTxt

            ' The affected-row count is not examined, so True means the statement ran without
            ' error, including when no row matched.
            nRowsEffected = oCommand.ExecuteNonQuery()
            oTransaction.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            ' Rolling back undoes any partial work in the transaction before the failure is logged
            ' with the class name, method name and request URL.
            oTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " _
                                         + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message _
                                         + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                            " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the DO_CODE of the USERS row whose US_CODE equals UserCode. The parameter has no
    ''' declared type, and a Nothing value binds as an empty string.
    ''' </summary>
    Public Function GetDoctorCodeByUserCode(UserCode) As String
        Dim oAppSettings As New AppSettings()
        Dim oCommand As OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim cmdText As String = ""
        oCommand = New OleDbCommand
        Dim dt As New DataTable

        Try

            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection

            cmdText = " SELECT DO_CODE "
            cmdText += "  FROM USERS "
            cmdText += " WHERE US_CODE = ? "
            oCommand.CommandText = cmdText
            oCommand.Parameters.AddWithValue("?", If(UserCode, ""))
            ' ExecuteScalar returns the first column of the first row, or Nothing when no user
            ' matches.
            Dim sdocCode As Object = oCommand.ExecuteScalar()
            oConnection.Close()

            Return sdocCode

        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " _
            + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message _
            + " Exception Path : " + HttpContext.Current.Request.RawUrl + _
               " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure is logged and returns Nothing, the same value as a missing user, so
            ' callers cannot tell the two apart.
            Return Nothing

        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function 'End of GetDoctorCodeByUserCode

#End Region

#Region "Procurement"

#Region "History"

#Region "Search Patient"

    ''' <summary>
    ''' This Procedure is used to SearchIPPatient 
    ''' </summary>
    ''' <param name="criteria">search criteria</param>
    ''' <returns>admitted patients matching the criteria</returns>
    Public Function SearchIPPatient(ByVal criteria As Core.Criteria) As DataTable

        ' The ArgumentException raised by GetFilterConditions for an unsupported field or operator
        ' is not caught here and reaches the caller. Query failures inside GetDatatable return
        ' Nothing instead.
        Dim sFilterConditions As String = GetFilterConditions(criteria)
        Return GetDatatable(sFilterConditions)

    End Function

    ''' <summary>
    ''' Method which builds the filter conditions for the given criteria
    ''' </summary>
    ''' <param name="criteria">search criteria</param>
    ''' <returns>System.String</returns>
    Private Function GetFilterConditions(ByVal criteria As Criteria) As String

        Dim filterConditions As String = ""
        Dim ls As String = ""

        Dim filter As CriteriaItem
        Dim ie As System.Collections.Generic.IEnumerator(Of CriteriaItem) = Nothing

        Try

            ' Each CriteriaItem becomes one condition, followed by its own link operator. The
            ' trailing link of the last item is trimmed after the loop.
            ie = criteria.GetCriteria.GetEnumerator
            While ie.MoveNext
                filter = ie.Current
                ' Logical field names map to PATIENT columns under alias A, except IpNo, which
                ' maps to IPADMISS under alias C. PtAddress matches against the four address lines
                ' joined with ||.
                Select Case filter.Field
                    Case "PtNo"
                        ls = "A.PT_NO"
                    Case "PtDate"
                        ls = "A.PTD_DATE"
                    Case "SalutationCode"
                        ls = "A.SA_CODE"
                    Case "PtFullName"
                        ls = "A.PTC_PTNAME"
                    Case "PtFirstName"
                        ls = "A.FIRSTNAME"
                    Case "PtMiddleName"
                        ls = "A.MIDDLENAME"
                    Case "PtLastName"
                        ls = "A.LASTNAME"
                    Case "PtGender"
                        ls = "A.PTC_SEX"
                    Case "PtDOB"
                        ls = "A.PTD_DOB"
                    Case "PtAddress"
                        ls = "A.PTC_LOADD1 || A.PTC_LOADD2 || A.PTC_LOADD3 || A.PTC_LOADD4"
                    Case "PtAddress1"
                        ls = "A.PTC_LOADD1"
                    Case "PtAddress2"
                        ls = "A.PTC_LOADD2"
                    Case "PtAddress3"
                        ls = "A.PTC_LOADD3"
                    Case "PtAddress4"
                        ls = "A.PTC_LOADD4"
                    Case "PtPinCode"
                        ls = "A.PTC_LOPIN"
                    Case "PtPhone"
                        ls = "A.PTC_LOPHONE"
                    Case "PtMobile"
                        ls = "A.PTC_MOBILE"
                    Case "PtEmail"
                        ls = "A.PTC_EMAIL"
                    Case "PtServiceNo"
                        ls = "A.PTC_SERVNO"
                    Case "PtCivilCardNo"
                        ls = "A.PTC_CIVILCARDNO"
                    Case "PtPhoto"
                        ls = "A.PTC_PATIENTIMAGENAME"
                    Case "EditDate"
                        ls = "A.PTD_EDDATE"
                    Case "PtNationality"
                        ls = "A.PTC_NATIONALITY"
                    Case "PtEmployeeID"
                        ls = "A.PTC_EMPID"
                    Case "Organisation"
                        ls = "A.ORGANISATIONCODE"
                    Case "PtRegionCode"
                        ls = "A.RG_CODE"
                    Case "PtReligionCode"
                        ls = "A.RL_CODE"
                    Case "OccupationCode"
                        ls = "A.OC_CODE"
                    Case "IpNo"
                        ls = "C.IP_NO"
                    Case Else
                        ' An unmapped field is used as raw SQL only if it passes IsColumnName, for
                        ' example "A.PT_CODE". Otherwise the whole search fails.
                        If Not IsColumnName(filter.Field) Then
                            Throw New ArgumentException("Unsupported search field.")
                        End If
                        ls = filter.Field
                End Select
                ' Operator and link text are validated before being pasted into the SQL, because
                ' neither can be passed as a bound parameter.
                If Not IsComparisonOperator(filter.Operators) Then
                    Throw New ArgumentException("Unsupported search operator.")
                End If
                If Not IsLinkOperator(filter.LinkOperators) Then
                    Throw New ArgumentException("Unsupported link operator.")
                End If
                ' Only a plain "LIKE" takes the case-insensitive contains form. "NOT LIKE" passes
                ' validation but falls to the typed comparison below.
                Select Case filter.Operators.ToUpper
                    Case "LIKE"
                        ' Example: field PtFullName, operator LIKE, value o'neil, link AND gives "
                        ' upper(A.PTC_PTNAME) LIKE '%O''NEIL%' AND". The value is uppercased and
                        ' single quotes are doubled to stay inside the literal.
                        ls = "upper(" & ls & ") " & filter.Operators & " '%" & filter.FieldValue.ToString.ToUpper.Replace("'", "''") & "%'"
                    Case Else
                        ' The literal format depends on the runtime type of FieldValue. For any
                        ' type not listed, no case matches and ls keeps only the column
                        ' expression.
                        Select Case filter.FieldValue.GetType.ToString
                            Case "System.String"
                                ls = ls & " " & filter.Operators & " '" & filter.FieldValue.ToString.Replace("'", "''") & "'"
                            Case "System.Decimal", "System.Int64", "System.Int32"
                                ls = ls & " " & filter.Operators & " " & filter.FieldValue & ""
                            Case "System.DateTime" 'DateTime
                                ' Dates are written as day, abbreviated English month and
                                ' four-digit year with the invariant culture, so the text does not
                                ' change with the server's regional settings.
                                ls = ls & " " & filter.Operators & " '" & CDate(filter.FieldValue).ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
                        End Select
                End Select
                If ls.Length > 0 Then
                    ' Nothing as LinkOperators concatenates as an empty string, so an item without
                    ' a link adds no connector.
                    filterConditions &= " " & ls & " " & filter.LinkOperators
                    ls = ""
                End If
            End While

        Finally
            ' The enumerator is disposed even when a validation exception leaves the loop early.
            If Not (ie Is Nothing) Then
                ie.Dispose()
            End If
        End Try

        ' The check is case-insensitive, so a trailing " and" or " or" from the last item is also
        ' removed. For example, " A.PT_NO = 5 AND" becomes " A.PT_NO = 5".
        If Right(filterConditions.ToUpper, 4) = " AND" Then
            filterConditions = filterConditions.Substring(0, filterConditions.Length - 4)
        ElseIf Right(filterConditions.ToUpper, 3) = " OR" Then
            filterConditions = filterConditions.Substring(0, filterConditions.Length - 3)
        End If

        Return filterConditions

    End Function

    ''' <summary>
    ''' Accepts an identifier that starts with a letter, followed by letters, digits, _, $ or #,
    ''' with at most one dot-qualified part. "A.PT_NO" passes; "A.B.C", "PT NO" and Nothing fail.
    ''' </summary>
    Private Function IsColumnName(ByVal field As String) As Boolean
        Return field IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(field, "^[A-Za-z][A-Za-z0-9_$#]*(\.[A-Za-z][A-Za-z0-9_$#]*)?$")
    End Function

    ''' <summary>
    ''' Comparison is made after Trim and ToUpper, so " like " is accepted. Nothing is rejected.
    ''' </summary>
    Private Function IsComparisonOperator(ByVal op As String) As Boolean
        If op Is Nothing Then Return False
        Select Case op.Trim().ToUpper()
            Case "=", "<>", "!=", "^=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Nothing and blank are accepted, which lets the last item, or a single item, carry no link.
    ''' </summary>
    Private Function IsLinkOperator(ByVal link As String) As Boolean
        If link Is Nothing Then Return True
        Select Case link.Trim().ToUpper()
            Case "", "AND", "OR"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' This Procedure is used to fetch the Patients List based on sFilterConditions
    ''' </summary>
    ''' <param name="sFilterConditions">filter conditions of the search</param>
    ''' <returns>patients list</returns>
    Private Function GetDatatable(ByVal sFilterConditions As String) As DataTable

        Dim oAppSettings As New AppSettings()
        Dim oCommand As OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sCmdString As String = ""
        oCommand = New OleDbCommand
        Dim dt As New DataTable

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' Rows are built from PATIENT A, with an outer join to salutation B through (+), so
            ' patients without a salutation still appear. The join to IPADMISS C is inner and
            ' keeps only admissions whose IPC_STATUS is NULL or a space.
            sCmdString = " SELECT  "
            sCmdString += "   A.PT_NO as PtNo,  A.PTD_DATE as PtDate, (SELECT HO_CODE  FROM HOSPITAL) as HospitalCode ,B.SA_CODE as SalutationCode,InitCap(B.SAC_ALIAS) as Salutation,   "
            ' DECODE maps sex codes M, F, T and O to words, and any other code falls back to
            ' "Other".
            sCmdString += "   InitCap(A.PTC_PTNAME) as PtFullName, A.FIRSTNAME as PtFirstName,  A.MIDDLENAME as PtMiddleName, A.LASTNAME as PtLastName ,DECODE(A.PTC_SEX, 'M','Male','F','Female','T','Transgender','O','Other','Other') as PtGender, A.PTD_DOB as PtDOB,    "
            ' Zero or NULL age parts are dropped. Example: year 34, month 0, day 5 gives "34Y 5D
            ' ".
            sCmdString += "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            sCmdString += "   A.PTC_LOADD1 as PtAddress1, A.PTC_LOADD2 as PtAddress2, A.PTC_LOADD3 as PtAddress3, A.PTC_LOADD4 as PtAddress4,A.PTC_LOADD1||','||A.PTC_LOADD2||','||A.PTC_LOADD3 as AddressAll, A.PTC_LOPIN as PtPinCode,     "
            sCmdString += "   A.PTC_LOPHONE as PtPhone, A.PTC_MOBILE as PtMobile, A.PTC_EMAIL as PtEmail, A.PTC_SERVNO as PtServiceNo,  "
            sCmdString += "   A.PTC_CIVILCARDNO as PtCivilCardNo, A.PTC_PATIENTIMAGENAME as PtPhoto,  A.PTD_EDDATE as EditDate , InitCap(A.PTC_NATIONALITY) as PtNationality, A.IS_CODE SourceInfoCode, "
            sCmdString += "   NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks, NVL(A.ptc_relation,'') ptc_relation,A.PT_CODE as PTCODE,C.IP_NO as IpNo "
            sCmdString += "  FROM PATIENT A,salutation B,IPADMISS C "

            ' The caller's conditions are wrapped in parentheses so an OR among them cannot escape
            ' the join and status predicates that follow.
            If sFilterConditions.Length > 0 Then
                sCmdString &= " where  (" & sFilterConditions & " )AND A.SA_CODE=B.SA_CODE(+) AND A.PT_NO=C.PT_NO AND NVL(C.IPC_STATUS,' ') = ' '  "
            Else
                sCmdString &= " where A.SA_CODE=B.SA_CODE(+) AND A.PT_NO=C.PT_NO AND NVL(C.IPC_STATUS,' ') = ' '  "
            End If
            ' Ordinal 6 is the sixth select-list column, InitCap(A.PTC_PTNAME) as PtFullName, so
            ' results sort by patient name.
            sCmdString += " order by 6"

            oCommand.CommandText = sCmdString

            Using oData As OleDbDataReader = oCommand.ExecuteReader
                dt.Load(oData)
            End Using
            ' The full query text is written to the log file on every successful search.
            oAppSettings.SaveTextToFile("SQL QUERY :" & sCmdString, Nothing, "", "")
            oConnection.Close()

            Return dt

        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Connection and query failures are logged and return Nothing rather than an empty
            ' table.
            Return Nothing

        Finally
            oCommand.Dispose()
            oConnection.Dispose()

        End Try

    End Function
#End Region
#End Region
#End Region

#Region "Procedure Exam Details"
    ''' <summary>
    ''' This Procedure is used to GetProcedureExamDetail 
    ''' </summary>
    ''' <param name="BmcSlNo">bill serial number</param>
    ''' <param name="BmcCount">bill count</param>
    ''' <returns>patient result details</returns>
    Public Function GetProcedureExamDetail(ByVal BmcSlNo As String, ByVal BmcCount As String) As DataTable

        ' Returns the exam description, instructions and remarks for one bill line, identified by
        ' serial number and count. A Nothing argument binds as an empty string.
        Dim oAppSettings As New AppSettings()
        Dim oCommand As OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sCmdString As String = ""
        oCommand = New OleDbCommand
        Dim dt As New DataTable

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' PATPROCDREQDET joins on BMC_SLNO alone, so each exam-detail row repeats once for
            ' every request row with that serial number.
            sCmdString += "SELECT PATPROCDREQDET.BMC_SLNO, "
            sCmdString += "  PATPROCDREQEXAMDETL.BMC_CNT, "
            sCmdString += "  PATPROCDREQEXAMDETL.PEC_DESC DESCRIPTION, "
            sCmdString += "  PATPROCDREQEXAMDETL.PEC_INSTRUCTIONS INSTRUCTIONS, "
            sCmdString += "  PATPROCDREQEXAMDETL.PE_REMARKS REMARKS "
            sCmdString += "FROM PATPROCDREQDET, "
            sCmdString += "  PATPROCDREQEXAMDETL, "
            sCmdString += "  BILLDETL "
            sCmdString += "WHERE PATPROCDREQDET.BMC_SLNO   =PATPROCDREQEXAMDETL.BMC_SLNO "
            sCmdString += "AND PATPROCDREQEXAMDETL.BMC_SLNO=BILLDETL.BMC_SLNO "
            sCmdString += "AND PATPROCDREQEXAMDETL.BMC_CNT =BILLDETL.BMC_CNT "
            ' Matching PD_CODE against BILLDETL keeps only exam details for the procedure billed
            ' on that exact bill line.
            sCmdString += "AND PATPROCDREQEXAMDETL.PD_CODE = BILLDETL.PD_CODE "
            sCmdString += "AND PATPROCDREQEXAMDETL.BMC_SLNO=? "
            sCmdString += "AND PATPROCDREQEXAMDETL.BMC_CNT =?"
            oCommand.CommandText = sCmdString
            ' The two values bind positionally to the BMC_SLNO and BMC_CNT placeholders, in that
            ' order.
            oCommand.Parameters.AddWithValue("?", If(BmcSlNo, ""))
            oCommand.Parameters.AddWithValue("?", If(BmcCount, ""))

            Using oData As OleDbDataReader = oCommand.ExecuteReader
                dt.Load(oData)
            End Using

            ' The query text is logged with its "?" placeholders, not the bound values.
            oAppSettings.SaveTextToFile("SQL QUERY :" & sCmdString, Nothing, "", "")

            oConnection.Close()

            Return dt

        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Failures are logged and return Nothing, while a bill line with no exam details
            ' returns an empty table.
            Return Nothing

        Finally
            oCommand.Dispose()
            oConnection.Dispose()

        End Try

    End Function

#End Region
End Class
