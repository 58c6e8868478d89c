' Data access for a pre-catheterization investigation checklist: it reads checklist master rows,
' the latest test results, the latest height and weight and saved checklist entries, and it saves
' one entry as a header row plus detail rows. Each method opens its own OleDb connection from the
' AppSettings connection string and builds Oracle-style SQL with positional "?" markers, so
' parameters must be added in the order the markers appear in the text. Reads load into a
' DataTable, and writes run inside one transaction. On any exception a method logs through
' SaveTextToFile and returns Nothing (False for the save), while Finally disposes the command and
' connection. SavePreCathInvestigation calls Gen_Slno_PreCathInvest to number new entries.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class PreCatherizationDAL
    ''' <summary>
    ''' Returns the checklist master rows of one PCC_TYPE, each with its description value and the
    ''' latest discharge-note verify flag and value for the given IP number. An empty pccType falls
    ''' back to type 'I'. A Nothing IpNo is sent as "".
    ''' </summary>
    Public Function GetProcedureDataForCath(Optional ByVal pccType As String = "", Optional ByVal IpNo As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            ' Each parenthesised SELECT in the column list is a scalar subquery, so if one finds
            ' more than one row Oracle raises an error and the catch returns Nothing.
            strQry = " SELECT  "
            strQry = strQry & "  PCN_SLNO AS Slno,PCC_DESCVALUE,PCC_DESC AS TestDet,PD_CODE,"
            strQry = strQry & "(SELECT PDC_DESC FROM PRODESCRIPTION WHERE "
            strQry = strQry & "PRECATHINVGSTCHECKLISTMAST.PD_CODE=PRODESCRIPTION.PD_CODE) AS TestVal,"
            ' CHECKSTATUS and DNCVALUE read the detail line for this checklist row from the single
            ' DISTRANSNOTE with the highest DNN_SLNO for the IP number, so only the most recent
            ' note counts.
            strQry = strQry & "(SELECT DNC_VERIFY FROM DISTRANSNOTEDET WHERE DISTRANSNOTEDET.PCN_SLNO=PRECATHINVGSTCHECKLISTMAST.PCN_SLNO"
            strQry = strQry & " AND DNN_SLNO IN (SELECT MAX(DNN_SLNO) FROM DISTRANSNOTE WHERE DISTRANSNOTE.IP_NO=?)) CHECKSTATUS,"
            strQry = strQry & "  (SELECT DNC_VALUES FROM DISTRANSNOTEDET WHERE DISTRANSNOTEDET.PCN_SLNO=PRECATHINVGSTCHECKLISTMAST.PCN_SLNO"
            strQry = strQry & " AND DNN_SLNO IN (SELECT MAX(DNN_SLNO) FROM DISTRANSNOTE WHERE DISTRANSNOTE.IP_NO=?)) DNCVALUE, "
            ' EntryDate and BILLNO do not depend on the checklist row, so every row returned
            ' carries the same two values.
            strQry = strQry & " (SELECT DND_ACTUALCHECKOUT"
            strQry = strQry & " FROM DISTRANSNOTE"
            strQry = strQry & " WHERE dnn_slno IN (SELECT MAX (DNN_SLNO) DNN_SLNO"
            strQry = strQry & " FROM(DISTRANSNOTE)"
            strQry = strQry & " WHERE DISTRANSNOTE.IP_NO = ?) ) EntryDate,"
            strQry = strQry & "   (SELECT DISBILLMAST.DM_NO FROM DISBILLMAST,IPADMISS"
            strQry = strQry & " WHERE DISBILLMAST.DMC_SLNO=IPADMISS.DMC_SLNO AND "
            strQry = strQry & " IPADMISS.IP_NO=?) BILLNO"
            strQry = strQry & "  FROM  PRECATHINVGSTCHECKLISTMAST "
            ' These four values fill the four "?" markers in the select list, in text order:
            ' CHECKSTATUS, DNCVALUE, EntryDate, then BILLNO. The PCC_TYPE marker comes after them
            ' in the WHERE clause, so its parameter must be added last.
            sqlComm.Parameters.AddWithValue("?", If(IpNo, ""))
            sqlComm.Parameters.AddWithValue("?", If(IpNo, ""))
            sqlComm.Parameters.AddWithValue("?", If(IpNo, ""))
            sqlComm.Parameters.AddWithValue("?", If(IpNo, ""))
            ' The type is only bound when supplied. The default is written as a literal, so the
            ' parameter count stays at four in that case.
            If pccType <> "" Then
                strQry = strQry & "  WHERE PCC_TYPE=? "
                sqlComm.Parameters.AddWithValue("?", pccType)
            Else
                strQry = strQry & "  WHERE PCC_TYPE='I' "
            End If
            strQry = strQry & "ORDER BY PCN_SORTORDER "

            sqlComm.CommandText = strQry
            ' dt.Load takes the reader's column names, including the aliases, so renaming an alias
            ' changes the DataTable columns that callers read.
            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using
            Return dt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this catch path expects to run
            ' inside a web request. Returning Nothing lets callers tell a failure apart from an
            ' empty result, which comes back as a DataTable with no rows.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the checked results (TSC_CHECKED='Y') for one test code from the patient's highest
    ''' BMC_SLNO for that code. The join to the checklist master limits the results to codes that
    ''' appear in the master.
    ''' </summary>
    Public Function GetTestValues(ByVal Pat_no As String, ByVal PD_Code As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn


            strQry = " SELECT  "
            strQry = strQry & "  TSC_RESULT AS TEST_CHAR_RES,TSN_RESULT AS TEST_NUM_RESULT,NVL(TSC_UNITS,'') AS TEST_UNIT "
            strQry = strQry & "  FROM TESTRESULT,PRECATHINVGSTCHECKLISTMAST "
            ' Markers in text order: TESTRESULT.PD_CODE, PT_NO, then the subquery's PT_NO and
            ' PD_CODE. The four parameters below follow exactly that order.
            strQry = strQry & "  WHERE  PRECATHINVGSTCHECKLISTMAST.PD_CODE=TESTRESULT.PD_CODE AND TSC_CHECKED='Y' AND TESTRESULT.PD_CODE=?  "
            strQry = strQry & "  AND PT_NO=? AND BMC_SLNO=(SELECT MAX(BMC_SLNO) FROM TESTRESULT WHERE TESTRESULT.PT_NO=? AND TESTRESULT.PD_CODE=?)   "

            sqlComm.CommandText = strQry
            ' The test code is bound as an explicitly typed VarChar parameter, while the patient
            ' number goes through AddWithValue. Both go in by position, so the empty name does not
            ' matter.
            Dim param As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            param.Value = PD_Code
            sqlComm.Parameters.Add(param)

            sqlComm.Parameters.AddWithValue("?", If(Pat_no, ""))
            sqlComm.Parameters.AddWithValue("?", If(Pat_no, ""))

            ' The second copy of the code fills the subquery's last marker. Moving it before the
            ' patient numbers would swap the bindings.
            Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            param1.Value = PD_Code
            sqlComm.Parameters.Add(param1)

            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the type 'C' checklist master rows with their control type. SLNO is numbered by
    ''' PCN_SLNO ascending, while the rows come back in PCN_SORTORDER, so SLNO is not sequential
    ''' when the two orders differ.
    ''' </summary>
    Public Function GetIstructionDataFromMaster() As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            strQry = " SELECT ROW_NUMBER() OVER(ORDER BY PCN_SLNO ASC) AS SLNO, PCN_SLNO, "
            strQry = strQry & "  PCC_DESC,PCC_DESCVALUE,PCC_CTRLTYPE "
            strQry = strQry & "  FROM PRECATHINVGSTCHECKLISTMAST "
            strQry = strQry & "  WHERE PCC_TYPE='C'  ORDER BY PCN_SORTORDER "

            sqlComm.CommandText = strQry
            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns weight and height from the patient's consult row with the highest VSC_SLNO. The
    ''' table is empty when the patient has no consult rows.
    ''' </summary>
    Public Function GetHeightWeightByPtNo(ByVal PatCode As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Dim strClinicalUser As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn
            ' The string from GetClinicalUser is put directly in front of the table name with
            ' nothing added between them, so any separator it needs must already be in that value.
            strClinicalUser = appSetting.GetClinicalUser()

            strQry = " SELECT "
            strQry = strQry & " OPN_WEIGHT,OPN_HEIGHT "
            strQry = strQry & "  FROM " & strClinicalUser & "OPPATIENTCONSULT "
            ' Both markers take the patient number: first the outer PT_NO, then the one in the MAX
            ' subquery.
            strQry = strQry & "  WHERE PT_NO=? AND VSC_SLNO=(SELECT MAX(VSC_SLNO) FROM " & strClinicalUser & "OPPATIENTCONSULT WHERE PT_NO=?) "

            sqlComm.CommandText = strQry
            sqlComm.Parameters.AddWithValue("?", If(PatCode, ""))
            sqlComm.Parameters.AddWithValue("?", If(PatCode, ""))
            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''Group Data
    Public Function GetGroupDataValues(ByVal Pat_no As String, ByVal PD_Code As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn


            ' Same lookup as GetTestValues, restricted to sub-test rows whose TSC_PDCODESUB
            ' differs from PD_CODE. Each sub-code is joined to PRODESCRIPTION so its description
            ' comes back as GRPDESC alongside the code as GrpCode.
            strQry = " SELECT  "
            strQry = strQry & "   TSC_RESULT AS TEST_CHAR_RES,TSN_RESULT AS TEST_NUM_RESULT,NVL(TSC_UNITS,'') AS TEST_UNIT,PRODESCRIPTION.PDC_DESC AS GRPDESC,TSC_PDCODESUB AS GrpCode "
            strQry = strQry & "  FROM TESTRESULT,PRECATHINVGSTCHECKLISTMAST,PRODESCRIPTION "
            strQry = strQry & "  WHERE  PRECATHINVGSTCHECKLISTMAST.PD_CODE=TESTRESULT.PD_CODE AND  PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_PDCODESUB AND TESTRESULT.TSC_PDCODESUB <> TESTRESULT.PD_CODE AND TSC_CHECKED='Y' AND TESTRESULT.PD_CODE=?  "
            strQry = strQry & "  AND PT_NO=? AND BMC_SLNO=(SELECT MAX(BMC_SLNO) FROM TESTRESULT WHERE TESTRESULT.PT_NO=? AND TESTRESULT.PD_CODE=?)   "

            sqlComm.CommandText = strQry
            ' The parameter order matches GetTestValues: code, patient, patient, code, which
            ' follows the marker order in the WHERE clause and the subquery.
            Dim param As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            param.Value = PD_Code
            sqlComm.Parameters.Add(param)

            sqlComm.Parameters.AddWithValue("?", If(Pat_no, ""))
            sqlComm.Parameters.AddWithValue("?", If(Pat_no, ""))

            Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            param1.Value = PD_Code
            sqlComm.Parameters.Add(param1)

            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Computes the next PIN_SLNO for a new checklist header. It runs on its own connection and is
    ''' not part of any transaction held by the caller.
    ''' </summary>
    Public Function Gen_Slno_PreCathInvest(Year As Integer) As String
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Dim strMaxSN0 As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            strQry = "SELECT MAX(PIN_SLNO) FROM PRECATHINVGSTCHECKLIST"
            sqlComm.CommandText = strQry
            ' MAX over an empty table returns NULL, which ExecuteScalar gives as DBNull, and
            ' DBNull.ToString is "", so the branch below runs only when no header exists yet.
            Dim SlnoM As String = sqlComm.ExecuteScalar.ToString
            If SlnoM = "" Then
                ' The first number is built as the four-digit year followed by a six-digit
                ' counter. TO_CHAR puts a sign space before the digits and LTRIM removes it. For
                ' example, a Year of 123 gives "0123", NVL(MAX,0)+1 gives 1 as "000001", and the
                ' result is "0123000001".
                strQry = "SELECT LTRIM(TO_CHAR(" & Year & ",'0000')) || LTRIM(TO_CHAR( NVL(MAX(PIN_SLNO),0)+1,'000000'))FROM PRECATHINVGSTCHECKLIST"
                sqlComm.CommandText = strQry
                strMaxSN0 = sqlComm.ExecuteScalar.ToString
            Else
                ' Once any row exists the year is no longer added. The number simply continues
                ' from the maximum, so a maximum of 1000 gives "1001".
                strQry = "SELECT NVL(MAX(PIN_SLNO),0)+1 FROM PRECATHINVGSTCHECKLIST"
                sqlComm.CommandText = strQry
                strMaxSN0 = sqlComm.ExecuteScalar.ToString
            End If
            Return strMaxSN0
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            ' On failure the caller receives Nothing. SavePreCathInvestigation then binds "" as
            ' PIN_SLNO through its If(..., "") fallback.
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one checklist entry and its detail rows in a single transaction and returns True only
    ''' after a commit. PageMode "E" edits the existing header named by Pin_Slno, and any other
    ''' value inserts a new header. In both modes the detail rows are written fresh from
    ''' ListPreCathDetData.
    ''' </summary>
    Public Function SavePreCathInvestigation(ByVal PreCathMastData As PreCatherizationDto, ByVal ListPreCathDetData As List(Of PreCatherizationDto), ByVal PageMode As String) As Boolean
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim sqlTrans As OleDbTransaction
        Dim strQry As String = ""
        Dim strPIN_SlNo As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn
            ' Every statement below runs on the same command. OleDb requires that command to carry
            ' the pending transaction, which is why it is assigned right after BeginTransaction.
            sqlTrans = sqlConn.BeginTransaction
            sqlComm.Transaction = sqlTrans

            If PageMode <> "E" Then
                ' The new serial comes from the current year and is reused below as PIN_SLNO for
                ' every detail row of this entry.
                strPIN_SlNo = Gen_Slno_PreCathInvest(Date.Now.Year)

                With PreCathMastData
                    strQry = "INSERT INTO PRECATHINVGSTCHECKLIST("
                    strQry = strQry & "PIN_SLNO,PT_NO,IP_NO,DO_CODE,PIN_WEIGHT,PIN_HEIGHT,PIC_NPOREMARK,PID_DATE,PID_EDDATE,PIC_US_CODE) "
                    strQry = strQry & " VALUES(?,?,?,?, "
                    strQry = strQry & " ?,?,'" & Nothing & "',"
                    ' Both dates are inlined as text rather than bound. The .NET pattern
                    ' "dd/MM/yyyy HH:mm:ss" with the invariant culture must stay in step with the
                    ' Oracle mask "dd/MM/yyyy hh24:mi:ss", or to_date fails or reads the wrong
                    ' time.
                    strQry = strQry & "to_date('" & .piddate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    strQry = strQry & "to_date('" & .pideditdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    strQry = strQry & "?"
                    strQry = strQry & ")"

                    ' Seven values for the seven markers, in column order: PIN_SLNO, PT_NO, IP_NO,
                    ' DO_CODE, weight, height and user code.
                    sqlComm.Parameters.AddWithValue("?", If(strPIN_SlNo, ""))
                    sqlComm.Parameters.AddWithValue("?", If(.PatientNo, ""))
                    sqlComm.Parameters.AddWithValue("?", If(.IpNo, ""))
                    sqlComm.Parameters.AddWithValue("?", If(.DoCode, ""))
                    ' A missing weight or height is stored as 0 rather than NULL.
                    sqlComm.Parameters.AddWithValue("?", IIf(.PWeight IsNot Nothing, .PWeight, 0))
                    sqlComm.Parameters.AddWithValue("?", IIf(.PHeight IsNot Nothing, .PHeight, 0))
                    sqlComm.Parameters.AddWithValue("?", If(.UserCode, ""))
                End With

                sqlComm.CommandText = strQry
                Dim intRes As Integer = sqlComm.ExecuteNonQuery
            Else
                With PreCathMastData
                    ' Edit mode only refreshes the edit date and user on the header. The original
                    ' PID_DATE is kept, and the lookups by EntryDate below depend on it.
                    strQry = "UPDATE PRECATHINVGSTCHECKLIST SET PID_EDDATE=to_date('" & .pideditdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    strQry = strQry & "PIC_US_CODE=?"
                    strQry = strQry & " WHERE PIN_SLNO=?"
                    sqlComm.CommandText = strQry
                    sqlComm.Parameters.AddWithValue("?", If(.UserCode, ""))
                    sqlComm.Parameters.AddWithValue("?", If(.Pin_Slno, ""))
                    sqlComm.ExecuteNonQuery()

                    ' The old detail rows are deleted and then re-inserted by the loop, so an edit
                    ' replaces the whole set of detail rows rather than merging into it.
                    strQry = "DELETE FROM PRECATHINVGSTCHECKLIST_INVGST WHERE PIN_SLNO=?"

                    sqlComm.CommandText = strQry
                    ' Clearing is required because the command still holds the two UPDATE
                    ' parameters, which would otherwise be bound to the DELETE's single marker.
                    sqlComm.Parameters.Clear()
                    sqlComm.Parameters.AddWithValue("?", If(.Pin_Slno, ""))
                    Dim intRes As Integer = sqlComm.ExecuteNonQuery
                    strPIN_SlNo = .Pin_Slno
                End With
            End If

            ' With an empty list, a new entry commits as a header with no detail rows, and an edit
            ' commits with all of its detail rows removed.
            For Each item As PreCatherizationDto In ListPreCathDetData
                With item
                    strQry = "INSERT INTO PRECATHINVGSTCHECKLIST_INVGST"
                    strQry = strQry & "(PIN_SLNO,PT_NO,IP_NO,DO_CODE,PIN_PDCODE,PCN_SLNO,PIN_VERIFY,PIN_VALUES,PIC_NPOREMARK)"
                    strQry = strQry & " VALUES(?,?,?,?,"
                    strQry = strQry & " ?,?,?,?,? )"

                    sqlComm.CommandText = strQry

                    ' The command is reused for every row, so the previous row's parameters are
                    ' cleared before this row's nine are added.
                    sqlComm.Parameters.Clear()
                    Dim Param As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    Param.Value = .PD_Code
                    Dim Param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    Param1.Value = .Pdn_values
                    Dim Param3 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    Param3.Value = .NpoRemark

                    ' Binding order follows the column list: the header's serial, patient, IP and
                    ' doctor, then the item's test code, checklist serial, verify flag, values and
                    ' remark.
                    sqlComm.Parameters.AddWithValue("?", If(strPIN_SlNo, ""))
                    sqlComm.Parameters.AddWithValue("?", If(PreCathMastData.PatientNo, ""))
                    sqlComm.Parameters.AddWithValue("?", If(PreCathMastData.IpNo, ""))
                    sqlComm.Parameters.AddWithValue("?", If(PreCathMastData.DoCode, ""))
                    sqlComm.Parameters.Add(Param)
                    sqlComm.Parameters.AddWithValue("?", If(.PC_SLNO, ""))
                    sqlComm.Parameters.AddWithValue("?", If(CStr(.PN_Verify), ""))
                    sqlComm.Parameters.Add(Param1)
                    sqlComm.Parameters.Add(Param3)

                    Dim intRes As Integer = sqlComm.ExecuteNonQuery
                End With
            Next
            ' The commit happens only after every detail insert has succeeded. Any exception
            ' before this point leaves the whole entry unchanged.
            sqlTrans.Commit()
            sqlConn.Close()
            Return True
        Catch ex As Exception
            ' sqlTrans stays Nothing if the failure happens before BeginTransaction, for example
            ' when opening the connection fails, so rollback is attempted only when a transaction
            ' exists.
            If sqlTrans IsNot Nothing Then
                If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            End If
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return False
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every saved checklist header for one patient and IP number, newest PID_DATE first,
    ''' with the entry date formatted as text.
    ''' </summary>
    Public Function GetMasterDataForPatient(ByVal Pt_No As String, ByVal IP_No As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            strQry = " SELECT ROW_NUMBER() OVER(ORDER BY PIN_SLNO DESC) AS SL_N0, "
            ' ENTRYDATE uses the 12-hour mask with AM/PM. GetChildDataValues and
            ' GetSavedProcValues rebuild their date filters in the same 12-hour form, down to the
            ' second.
            strQry = strQry & "  PIN_SLNO AS ReqNo,PT_NO AS  PT_NO,IP_NO AS IP_NO,  to_char(PID_DATE,'dd/MM/yyyy hh:mi:ss AM') as ENTRYDATE"
            strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST "
            strQry = strQry & "  WHERE PT_NO=? AND IP_NO=? ORDER BY PID_DATE DESC "

            sqlComm.CommandText = strQry
            sqlComm.Parameters.AddWithValue("?", If(Pt_No, ""))
            sqlComm.Parameters.AddWithValue("?", If(IP_No, ""))
            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the saved detail values with PCN_SLNO from 13 to 20 for one entry. The entry is
    ''' chosen by the first applicable option: EntryDate, then Pic_slno, then the latest entry that
    ''' has rows in that range for the patient and IP number.
    ''' </summary>
    Public Function GetChildDataValues(ByVal pic_pt_no As String, ByVal pic_Ip_No As String, Optional Pic_slno As String = "", Optional ByVal EntryDate As Date = Nothing) As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            ' For a Date, Nothing is the type's default value, so passing that default, or
            ' omitting EntryDate, moves on to the Pic_slno and latest-entry cases.
            If EntryDate <> Nothing Then
                strQry = " SELECT PIN_VALUES,PIC_NPOREMARK "
                strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST_INVGST "
                strQry = strQry & "  WHERE PIN_SLNO = (select PIN_SLNO  from PRECATHINVGSTCHECKLIST"
                ' The entry is matched on PID_DATE exactly to the second. With "=" the subquery
                ' must find a single header, so two headers with the same timestamp raise an error
                ' that ends in Nothing.
                strQry = strQry & " where  PT_NO = ? and  IP_NO =?  and  PID_DATE=to_date('" & EntryDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh12:mi:ss AM'))"
                ' The subquery's patient and IP markers come first in the text and the outer ones
                ' second, which is the order of the four parameters below.
                strQry = strQry & " AND PT_NO=? AND IP_NO=? AND PCN_SLNO BETWEEN 13 AND 20 ORDER BY PIN_SLNO  "
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
            ElseIf Pic_slno <> "" Then
                strQry = " SELECT PIN_VALUES,PIC_NPOREMARK,PIN_PDCODE,PIN_VERIFY,PCN_SLNO "
                strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST_INVGST "
                strQry = strQry & "  WHERE PIN_SLNO=? AND PT_NO=? AND IP_NO=?  "
                strQry = strQry & " AND PCN_SLNO BETWEEN 13 AND 20"
                strQry = strQry & "  ORDER BY PIN_SLNO "
                sqlComm.Parameters.AddWithValue("?", Pic_slno)
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
            Else
                ' Fallback case: the entry is the highest PIN_SLNO that has detail rows in the
                ' range 13 to 20 for this patient and IP number.
                strQry = " SELECT PIN_VALUES,PIC_NPOREMARK "
                strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST_INVGST "
                strQry = strQry & "  WHERE PIN_SLNO = (select max(PIN_SLNO) pinsl from PRECATHINVGSTCHECKLIST_INVGST "
                strQry = strQry & " where  PT_NO = ? and  IP_NO =?  and  PCN_SLNO BETWEEN 13 AND 20)"
                strQry = strQry & " AND PT_NO=? AND IP_NO=? AND PCN_SLNO BETWEEN 13 AND 20 ORDER BY PIN_SLNO  "
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
            End If

            sqlComm.CommandText = strQry
            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same three ways of choosing the entry as GetChildDataValues, but for detail rows with
    ''' PCN_SLNO from 1 to 12. Every branch also returns the test code, verify flag and checklist
    ''' serial.
    ''' </summary>
    Public Function GetSavedProcValues(ByVal pic_pt_no As String, ByVal pic_Ip_No As String, Optional Pic_slno As String = "", Optional ByVal EntryDate As Date = Nothing) As DataTable
        Dim dt As DataTable = New DataTable
        Dim appSetting As AppSettings = New AppSettings
        Dim sqlComm As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim strQry As String = ""
        Try
            sqlConn.ConnectionString = appSetting.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            If EntryDate <> Nothing Then
                strQry = " SELECT PIN_VALUES,PIC_NPOREMARK,PIN_PDCODE,PIN_VERIFY,PCN_SLNO"
                strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST_INVGST "
                ' Here the outer PT_NO and IP_NO markers come before the subquery's, and the
                ' parameter order below still matches the text order.
                strQry = strQry & " WHERE PT_NO=? AND IP_NO=? "
                strQry = strQry & " and PIN_SLNO=(select PIN_SLNO from PRECATHINVGSTCHECKLIST where PID_DATE=to_date('" & EntryDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh12:mi:ss AM')"
                strQry = strQry & " AND PT_NO=? AND IP_NO=?)"
                strQry = strQry & " AND PCN_SLNO BETWEEN 1 AND 12 ORDER BY PIN_SLNO  "
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
            ElseIf Pic_slno <> "" Then
                strQry = " SELECT PIN_VALUES,PIC_NPOREMARK,PIN_PDCODE,PIN_VERIFY,PCN_SLNO "
                strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST_INVGST "
                strQry = strQry & "  WHERE PIN_SLNO=? AND PT_NO=? AND IP_NO=?  "
                strQry = strQry & " AND PCN_SLNO BETWEEN 1 AND 12"
                strQry = strQry & "  ORDER BY PIN_SLNO "
                sqlComm.Parameters.AddWithValue("?", Pic_slno)
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
            Else
                strQry = " SELECT PIN_VALUES,PIC_NPOREMARK,PIN_PDCODE,PIN_VERIFY,PCN_SLNO"
                strQry = strQry & "  FROM  PRECATHINVGSTCHECKLIST_INVGST "
                ' Unlike GetChildDataValues, this subquery has no PCN_SLNO range, so it picks the
                ' newest entry overall. If that entry has no rows from 1 to 12, the table comes
                ' back empty.
                strQry = strQry & "  WHERE PIN_SLNO = (select max(PIN_SLNO) pinsl from PRECATHINVGSTCHECKLIST_INVGST "
                strQry = strQry & " where  PT_NO = ? and  IP_NO =?)"
                strQry = strQry & " AND PT_NO=? AND IP_NO=? AND PCN_SLNO BETWEEN 1 AND 12 ORDER BY PIN_SLNO  "
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_pt_no, ""))
                sqlComm.Parameters.AddWithValue("?", If(pic_Ip_No, ""))
            End If

            sqlComm.CommandText = strQry
            Using sqlDR = sqlComm.ExecuteReader
                dt.Load(sqlDR)
            End Using

            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

End Class
