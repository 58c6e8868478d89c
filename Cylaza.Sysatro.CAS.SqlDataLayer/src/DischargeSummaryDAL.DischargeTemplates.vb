' Reads and writes discharge summary templates, which are stored as rows of a
' dischargesummarytemplate table. Every row that shares a DTN_NO belongs to one named template.
' Two lookups used around discharge summaries sit alongside. Saving and transferring each run
' inside one OleDb transaction and take the next template number as the table's highest DTN_NO
' plus one. They insert each row by adding it to a DataTable whose schema was loaded from the
' table, then pushing it through an adapter's InsertCommand. Each method first sets the shared
' sClinicalUser prefix, which is placed in front of table names, so it must be read before any
' query string is built.
Imports Cylaza.Sysatro.CAS.Core

Imports Cylaza.Sysatro.CAS.SqlDataLayer.DataLayer
Imports System.Web
Imports System.Data

Imports System.Data.SqlClient
Imports System.Reflection
Imports System.IO
Imports System.Data.OleDb
Imports System.Web.Mail
Imports Cylaza.Sysatro.CAS.Core.MessageFormating
Imports Cylaza.Sysatro.CAS.Core.MessageFormating.ParameterType


Partial Public Class DischargeSummaryDAL

    ''' <summary>
    ''' Saves one template's sections. With nDtSlno 0 a new template number is allocated. Otherwise
    ''' every existing row with that number is deleted and the sections are inserted again, so the
    ''' list must hold the whole template and not only the changed sections. Sections with empty
    ''' DischargeText are skipped. A null DischargeText throws in ToString and lands in the Catch,
    ''' which rolls the whole save back. Returns True only after the commit succeeds, and False
    ''' after rollback and logging.
    ''' </summary>
    Public Function SaveDischargeTemplates(ByVal _dischargeListDto As List(Of DischargeSummaryTransDto), ByVal sDpCode As String, ByVal nDtSlno As Integer) As Boolean
        Dim datMan As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim connToExecute As OleDbConnection = New OleDbConnection
        Dim transToExecute As OleDbTransaction
        Dim sSql As String = ""
        Dim dtInfo As New DataTable
        Dim dtInfo1 As New DataTable
        Dim adaptertrans As New OleDb.OleDbDataAdapter
        Dim dtTran As New DataTable("dtFormDet")
        Dim dtTrans As New DataTable
        Dim bSaveDischargeTemplates As Boolean

        Try
            connToExecute.ConnectionString = datMan.GetConnectionString
            connToExecute.Open()
            cmdToExecute.Connection = connToExecute
            sClinicalUser = datMan.GetClinicalUser()
            ' The transaction covers the number lookup, the delete and all inserts, so a failure
            ' in any insert also undoes the delete of the old rows.
            transToExecute = connToExecute.BeginTransaction()
            cmdToExecute.Transaction = transToExecute

            If nDtSlno = 0 Then

                ' The next number is the highest DTN_NO in the whole table plus one, across all
                ' departments. On an empty table nvl makes it 0+1 = 1.
                sSql = "Select nvl(max(DTN_NO),0)+1 nSlno from " & sClinicalUser & "dischargesummarytemplate "
                cmdToExecute.CommandText = sSql
                nDtSlno = cmdToExecute.ExecuteScalar()
                For Each _dischargeDto As DischargeSummaryTransDto In _dischargeListDto
                    With _dischargeDto
                        If .DischargeText.ToString() <> "" Then
                            sSql = ""
                            ' Loading the rows with this number gives dtTran its column schema,
                            ' which NewRow needs, because the table starts with no columns. Loaded
                            ' rows are Unchanged, so Update does not insert them again.
                            sSql = "Select * from " & sClinicalUser & "dischargesummarytemplate  WHERE DTN_NO='" & nDtSlno & "' "
                            cmdToExecute.CommandText = sSql
                            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader
                                dtTran.Load(dr)
                            End Using

                            sSql = " insert into " & sClinicalUser & "dischargesummarytemplate(DTN_NO, DP_CODE, DTN_SLNO, DTC_NAME, DTC_DESCRIPTION, DTD_ENTDATE, US_CODE, DTC_STATUS) "
                            sSql = sSql & " Values(?,?,?,?,?,?,?,?)"

                            cmdToExecute.CommandText = sSql

                            ' OleDb binds ? placeholders by position, so these parameters must be
                            ' added in the same order as the column list. Each one maps to a
                            ' DataRow column through its source column name, which is how Update
                            ' fills in the values.
                            cmdToExecute.Parameters.Clear()
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTN_NO", OleDb.OleDbType.Numeric, 10, "DTN_NO"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DP_CODE", OleDb.OleDbType.Char, 4, "DP_CODE"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTN_SLNO", OleDb.OleDbType.Numeric, 5, "DTN_SLNO"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_NAME", OleDb.OleDbType.VarChar, 200, "DTC_NAME"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_DESCRIPTION", OleDb.OleDbType.LongVarChar, 2147483647, "DTC_DESCRIPTION"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTD_ENTDATE", OleDb.OleDbType.Date, 30, "DTD_ENTDATE"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.Char, 4, "US_CODE"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_STATUS", OleDb.OleDbType.Char, 1, "DTC_STATUS"))


                            adaptertrans.InsertCommand = cmdToExecute
                            Dim dRowTrans As DataRow
                            dRowTrans = dtTran.NewRow()
                            With dRowTrans
                                .Item("DTN_NO") = nDtSlno
                                .Item("DP_CODE") = sDpCode
                                ' ColumnCode becomes the section number DTN_SLNO within the
                                ' template.
                                .Item("DTN_SLNO") = _dischargeDto.ColumnCode
                                .Item("DTC_NAME") = _dischargeDto.TemplateDesc
                                .Item("DTC_DESCRIPTION") = _dischargeDto.DischargeText
                                ' The entering user is read from the web session, so this needs a
                                ' live HttpContext. Without one the call throws and the save rolls
                                ' back.
                                .Item("US_CODE") = HttpContext.Current.Session("UserCode")
                                .Item("DTD_ENTDATE") = Date.Today
                                .Item("DTC_STATUS") = _dischargeDto.TemplateActive
                            End With

                            dtTran.Rows.Add(dRowTrans)
                            ' Update sends only rows in the Added state, which here is the row
                            ' just added. By default it then accepts them, so later passes do not
                            ' insert them again.
                            adaptertrans.Update(dtTran)
                        End If
                    End With
                Next
            Else

                ' Edit path: the old sections are removed first, inside the same transaction,
                ' before the submitted ones are inserted again.
                sSql = "Delete from " & sClinicalUser & "dischargesummarytemplate  WHERE DTN_NO='" & nDtSlno & "' "
                cmdToExecute.CommandText = sSql
                cmdToExecute.ExecuteNonQuery()
                For Each _dischargeDto As DischargeSummaryTransDto In _dischargeListDto
                    With _dischargeDto
                        If .DischargeText.ToString() <> "" Then
                            sSql = ""
                            sSql = "Select * from " & sClinicalUser & "dischargesummarytemplate  WHERE DTN_NO='" & nDtSlno & "' "
                            cmdToExecute.CommandText = sSql
                            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader
                                dtTran.Load(dr)
                            End Using

                            sSql = " insert into " & sClinicalUser & "dischargesummarytemplate(DTN_NO, DP_CODE, DTN_SLNO, DTC_NAME, DTC_DESCRIPTION, DTD_ENTDATE, US_CODE, DTC_STATUS) "
                            sSql = sSql & " Values(?,?,?,?,?,?,?,?)"

                            cmdToExecute.CommandText = sSql

                            cmdToExecute.Parameters.Clear()
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTN_NO", OleDb.OleDbType.Numeric, 10, "DTN_NO"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DP_CODE", OleDb.OleDbType.Char, 4, "DP_CODE"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTN_SLNO", OleDb.OleDbType.Numeric, 5, "DTN_SLNO"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_NAME", OleDb.OleDbType.VarChar, 200, "DTC_NAME"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_DESCRIPTION", OleDb.OleDbType.LongVarChar, 2147483647, "DTC_DESCRIPTION"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTD_ENTDATE", OleDb.OleDbType.Date, 30, "DTD_ENTDATE"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.Char, 4, "US_CODE"))
                            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_STATUS", OleDb.OleDbType.Char, 1, "DTC_STATUS"))

                            adaptertrans.InsertCommand = cmdToExecute
                            Dim dRowTrans As DataRow
                            dRowTrans = dtTran.NewRow()
                            With dRowTrans
                                .Item("DTN_NO") = nDtSlno
                                .Item("DP_CODE") = sDpCode
                                .Item("DTN_SLNO") = _dischargeDto.ColumnCode
                                .Item("DTC_NAME") = _dischargeDto.TemplateDesc
                                .Item("DTC_DESCRIPTION") = _dischargeDto.DischargeText
                                .Item("US_CODE") = HttpContext.Current.Session("UserCode")
                                .Item("DTD_ENTDATE") = Date.Today
                                .Item("DTC_STATUS") = _dischargeDto.TemplateActive
                            End With

                            dtTran.Rows.Add(dRowTrans)
                            adaptertrans.Update(dtTran)
                        End If
                    End With
                Next
            End If

            ' The commit is reached only when every non-empty section was inserted. The connection
            ' is disposed in Finally either way.
            transToExecute.Commit()
            connToExecute.Close()
            bSaveDischargeTemplates = True
        Catch ex As Exception

            ' The transaction is still Nothing when opening the connection or starting the
            ' transaction failed, so rollback is only attempted once it exists.
            If transToExecute IsNot Nothing Then transToExecute.Rollback()
            datMan.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bSaveDischargeTemplates = False
        Finally
            cmdToExecute.Dispose()
            connToExecute.Dispose()

        End Try
        Return bSaveDischargeTemplates

    End Function

    ''' <summary>
    ''' Lists a department's templates as distinct name, number and status rows. When
    ''' bNameValidation is set, only an exact case-insensitive match on sWord is returned, for
    ''' checking whether a name is already taken. Otherwise a non-empty sWord becomes a contains
    ''' search, and an empty one lists every template by name. On error the table is returned empty
    ''' after logging.
    ''' </summary>
    Public Function GetTemplateDesc(ByVal DpCode As String, ByVal sWord As String, ByVal sActiveOnly As String,
                               Optional bNameValidation As Boolean = False) As DataTable
        Dim datMan As New AppSettings
        Dim dataConnection As New OracleClient.OracleConnection
        Dim cmdQuery As New OracleClient.OracleCommand

        Dim sSql As String = ""
        Dim dtTemplateDetail As New DataTable

        Try
            dataConnection.ConnectionString = datMan.GetConnectionStringForFunc
            dataConnection.Open()
            cmdQuery.Connection = dataConnection
            sClinicalUser = datMan.GetClinicalUser()
            ' This query uses OracleClient with named :binds, so the order in which parameters are
            ' added does not matter here, unlike in the OleDb methods. A null status is read as
            ' 'N'.
            sSql = " select distinct dtc_name,DTn_NO,nvl(DTC_STATUS,'N') DTC_STATUS from " & sClinicalUser & "dischargesummarytemplate where dp_code=:DpCode"
            cmdQuery.Parameters.Add(New OracleClient.OracleParameter("DpCode", OracleClient.OracleType.Char)).Value = If(DpCode, "")
            ' Only the exact value "Y" restricts the list to active templates; any other value
            ' lists all statuses.
            If sActiveOnly = "Y" Then
                sSql = sSql & " and nvl(DTC_STATUS,'N') ='Y' "
            End If
            If bNameValidation = True Then
                sSql = sSql & " and upper(dtc_name) = :sWordUpper "
                ' A null sWord throws at ToUpper here, and the Catch then returns the empty table.
                cmdQuery.Parameters.Add(New OracleClient.OracleParameter("sWordUpper", OracleClient.OracleType.VarChar)).Value = sWord.ToUpper
            Else
                ' In VB a Nothing string compares equal to "", so a null sWord falls through to
                ' the plain ordered listing.
                If (sWord <> "") Then
                    sSql = sSql & " and upper(dtc_name) like '%' || :sWordUpper || '%' "
                    ' Matches are ranked by where the word first occurs. Searching "fever" puts
                    ' "Fever Chart" (instr 1) before "Post Fever" (instr 6), and ties are broken
                    ' by name.
                    sSql = sSql & " Order By instr(upper(dtc_name),upper(:sWord)),dtc_name "
                    cmdQuery.Parameters.Add(New OracleClient.OracleParameter("sWordUpper", OracleClient.OracleType.VarChar)).Value = sWord.ToUpper
                    cmdQuery.Parameters.Add(New OracleClient.OracleParameter("sWord", OracleClient.OracleType.VarChar)).Value = sWord
                Else
                    sSql = sSql & " Order by dtc_name "
                End If
            End If
            cmdQuery.CommandText = sSql

            Using readerQuery As OracleClient.OracleDataReader = cmdQuery.ExecuteReader
                dtTemplateDetail.Load(readerQuery)
            End Using
            dataConnection.Close()
            Return dtTemplateDetail
        Catch ex As Exception
            datMan.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dtTemplateDetail
        Finally
            cmdQuery.Dispose()
            dataConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Copies a department's active templates to another department, skipping any whose name
    ''' already exists there in any status. New numbers follow on from the table's highest number,
    ''' one per distinct name. Each copied row keeps its section number, text and status, but is
    ''' stamped with the current user and today's date. Returns False after rollback if anything
    ''' fails.
    ''' </summary>
    Public Function TransferDischargeTemplates(ByVal sFromDpCode As String, ByVal sToDpCode As String) As Boolean
        Dim datMan As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim connToExecute As OleDbConnection = New OleDbConnection
        Dim transToExecute As OleDbTransaction
        Dim sSql As String = ""
        Dim dtInfo As New DataTable
        Dim dtInfo1 As New DataTable
        Dim adaptertrans As New OleDb.OleDbDataAdapter
        Dim dtTran As New DataTable("dtFormDet")
        Dim dtTrans As New DataTable
        Dim nDtSlno As Integer = 0
        Dim sLastDTName As String = ""
        Dim nLoopCount As Integer

        Dim bTransferDischargeTemplates As Boolean

        Try
            connToExecute.ConnectionString = datMan.GetConnectionString
            connToExecute.Open()
            cmdToExecute.Connection = connToExecute
            sClinicalUser = datMan.GetClinicalUser()
            transToExecute = connToExecute.BeginTransaction()
            cmdToExecute.Transaction = transToExecute

            ' Taken once before the loop; the loop offsets from this base instead of querying
            ' again per template.
            sSql = "Select nvl(max(DTN_NO),0)+1 nSlno from " & sClinicalUser & "dischargesummarytemplate "
            cmdToExecute.CommandText = sSql
            nDtSlno = cmdToExecute.ExecuteScalar()

            sSql = "Select DTN_NO, DP_CODE, DTN_SLNO, DTC_NAME, DTC_DESCRIPTION, DTD_ENTDATE, US_CODE, DTC_STATUS from " & sClinicalUser & "dischargesummarytemplate "
            ' The two ? placeholders are bound by position: the source department first and the
            ' target department second, matching the Add order below.
            sSql = sSql & "  where dp_code=? and nvl(DTC_STATUS,'N')='Y'  and "
            ' Sorting by name keeps all sections of one template next to each other, which the
            ' numbering in the loop depends on.
            sSql = sSql & " dtc_name not in (select dtc_name from " & sClinicalUser & "dischargesummarytemplate where dp_code=?) order by DTC_NAME"
            cmdToExecute.CommandText = sSql
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("FROM_DP_CODE", OleDb.OleDbType.Char)).Value = If(sFromDpCode, "")
            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("TO_DP_CODE", OleDb.OleDbType.Char)).Value = If(sToDpCode, "")

            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader
                dtInfo.Load(dr)
            End Using
            ' Cleared so the schema query below runs without the two department parameters left
            ' over from the select.
            cmdToExecute.Parameters.Clear()
            nLoopCount = 0
            For Each drDate1 As DataRow In dtInfo.Rows

                ' nLoopCount rises each time the name changes, so rows that share a name get one
                ' number. With the table's highest number at 10, nDtSlno is 11, and names A, A, B
                ' get 12, 12 and 13; the value 11 itself is never used. Grouping follows the name,
                ' not the source DTN_NO.
                If drDate1("DTC_NAME") <> sLastDTName Then
                    nLoopCount = nLoopCount + 1
                End If
                sSql = ""
                ' Loads the schema into dtTran, as in the save method. The base number usually has
                ' no rows, so only the columns arrive.
                sSql = "Select * from " & sClinicalUser & "dischargesummarytemplate  WHERE DTN_NO='" & nDtSlno & "' "
                cmdToExecute.CommandText = sSql
                Using dr As OleDbDataReader = cmdToExecute.ExecuteReader
                    dtTran.Load(dr)
                End Using

                sSql = " insert into " & sClinicalUser & "dischargesummarytemplate(DTN_NO, DP_CODE, DTN_SLNO, DTC_NAME, DTC_DESCRIPTION, DTD_ENTDATE, US_CODE, DTC_STATUS) "
                sSql = sSql & " Values(?,?,?,?,?,?,?,?)"

                cmdToExecute.CommandText = sSql

                cmdToExecute.Parameters.Clear()
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTN_NO", OleDb.OleDbType.Numeric, 10, "DTN_NO"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DP_CODE", OleDb.OleDbType.Char, 4, "DP_CODE"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTN_SLNO", OleDb.OleDbType.Numeric, 5, "DTN_SLNO"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_NAME", OleDb.OleDbType.VarChar, 200, "DTC_NAME"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_DESCRIPTION", OleDb.OleDbType.LongVarChar, 2147483647, "DTC_DESCRIPTION"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTD_ENTDATE", OleDb.OleDbType.Date, 30, "DTD_ENTDATE"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.Char, 4, "US_CODE"))
                cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("DTC_STATUS", OleDb.OleDbType.Char, 1, "DTC_STATUS"))

                adaptertrans.InsertCommand = cmdToExecute
                Dim dRowTrans As DataRow
                dRowTrans = dtTran.NewRow()
                With dRowTrans
                    ' The base plus the count of distinct names seen so far gives this row's
                    ' template number in the target department.
                    .Item("DTN_NO") = nDtSlno + nLoopCount
                    .Item("DP_CODE") = sToDpCode
                    .Item("DTN_SLNO") = drDate1("DTN_SLNO")
                    .Item("DTC_NAME") = drDate1("DTC_NAME")
                    .Item("DTC_DESCRIPTION") = drDate1("DTC_DESCRIPTION")
                    .Item("US_CODE") = HttpContext.Current.Session("UserCode")
                    .Item("DTD_ENTDATE") = Date.Today
                    .Item("DTC_STATUS") = drDate1("DTC_STATUS")
                End With

                dtTran.Rows.Add(dRowTrans)
                adaptertrans.Update(dtTran)

                ' Remembered for the name-change test on the next row.
                sLastDTName = drDate1("DTC_NAME")


            Next

            transToExecute.Commit()
            connToExecute.Close()
            bTransferDischargeTemplates = True
        Catch ex As Exception

            If transToExecute IsNot Nothing Then transToExecute.Rollback()
            datMan.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bTransferDischargeTemplates = False
        Finally
            cmdToExecute.Dispose()
            connToExecute.Dispose()

        End Try
        Return bTransferDischargeTemplates
    End Function
    ''' <summary>
    ''' Lists active departments that have a speciality with an active doctor in hospital MhCode.
    ''' Each one must also have an active report template whose type is not 'R'; a null type counts
    ''' as 'E'. DISTINCT collapses the duplicate rows that the doctor joins produce. On error it
    ''' logs and returns Nothing, since the Catch has no Return.
    ''' </summary>
    Public Function GetDischargeSummaryDept(Optional ByVal _filter As String = "", Optional MhCode As String = "") As DataTable
        Dim datMan As New AppSettings
        Dim dtDischargeSummaryDept As New DataTable
        Dim dataConnection As New OleDbConnection
        Dim cmdQuery As New OleDbCommand
        Dim sSql As String = ""

        Try
            dataConnection.ConnectionString = datMan.GetConnectionString
            dataConnection.Open()
            sClinicalUser = datMan.GetClinicalUser
            cmdQuery.Connection = dataConnection
            sSql = " SELECT DISTINCT DEPARTMENT.DP_CODE, "
            sSql = sSql + "       DEPARTMENT.DPC_DESC, "
            sSql = sSql + "       DEPARTMENT.DPC_ALIAS, "
            sSql = sSql + "       DEPARTMENT.BL_CODE, "
            sSql = sSql + "       DEPARTMENT.DPC_STATUS, "
            sSql = sSql + "       DEPARTMENT.US_CODE, "
            sSql = sSql + "       DEPARTMENT.DPD_EDDATE, "
            sSql = sSql + "       DEPARTMENT.MAPID, "
            sSql = sSql + "       DEPARTMENT.DPC_HEADDISSUMMPRINT, "
            sSql = sSql + "       DEPARTMENT.DPC_MODULECODE, "
            sSql = sSql + "       DEPARTMENT.DPC_DPTYPE "
            sSql = sSql + " FROM DEPARTMENT "
            sSql = sSql + " INNER JOIN SPECIALITY ON SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE "
            sSql = sSql + " INNER JOIN DOCTOR on DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            sSql = sSql + " INNER JOIN VW_DOCTOR on VW_DOCTOR.DO_CODE = DOCTOR.DO_CODE"
            sSql = sSql + " WHERE DPC_STATUS='Y'"
            sSql = sSql + " AND VW_DOCTOR.DOC_STATUS='Y'"

            ' MH_CODE is bound first because its ? comes before the optional filter's ? in the
            ' statement.
            sSql = sSql + " AND VW_DOCTOR.MH_CODE =?"
            cmdQuery.Parameters.Add(New OleDb.OleDbParameter("MH_CODE", OleDb.OleDbType.Char)).Value = If(MhCode, "")
            ' Only the template table takes the sClinicalUser prefix. DEPARTMENT, SPECIALITY,
            ' DOCTOR and VW_DOCTOR are used without it.
            sSql = sSql + " AND DEPARTMENT.DP_CODE in (select DTC_DPCODE from " & sClinicalUser & "dissummreporttemplate where nvl(DTC_TYPE,'E')<>'R' and nvl(DTC_STATUS,'N')='Y') "

            If Not String.IsNullOrEmpty(_filter) Then
                sSql = sSql + " AND DPC_DESC like '%' || ? || '%' "
                ' The filter is trimmed and uppercased before binding, while DPC_DESC is compared
                ' as stored.
                cmdQuery.Parameters.Add(New OleDb.OleDbParameter("DPC_DESC", OleDb.OleDbType.VarChar)).Value = _filter.Trim.ToUpper
            End If

            sSql = sSql + "ORDER BY DPC_DESC "
            cmdQuery.CommandText = sSql
            Using dReader As OleDbDataReader = cmdQuery.ExecuteReader
                dtDischargeSummaryDept.Load(dReader)
            End Using
            dataConnection.Close()
            Return dtDischargeSummaryDept
        Catch ex As Exception
            datMan.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmdQuery.Dispose()
            dataConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the discharge data edit hours configured for hospital HOCode from clinicalparam. The
    ''' Integer result is returned as its string, so 24 becomes "24". When no row matches,
    ''' ExecuteScalar gives Nothing, which converts to 0 and returns "0". A DBNull value fails the
    ''' Integer conversion. Unlike the other methods, every error is logged and then rethrown
    ''' wrapped.
    ''' </summary>
    Public Function GetDischargeSummaryHour(ByVal HOCode As String) As String


        Dim datMan As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim connToExecute As OleDbConnection = New OleDbConnection
        Dim transToExecute As OleDbTransaction
        Dim flag As Integer = 0
        Dim CPC_DISDATAEDITHRS As Integer = Nothing
        Dim dbConfig As New ClassDbFunctions
        Dim objDto = New OpConsultDto
        Dim DischargesummaryFunctions = New OpConsultDAL

        Dim sSql As String = ""

        Try
            sClinicalUser = datMan.GetClinicalUser()
            connToExecute.ConnectionString = datMan.GetConnectionString
            connToExecute.Open()
            cmdToExecute.Connection = connToExecute
            ' A transaction is opened and committed around this single read.
            transToExecute = connToExecute.BeginTransaction()
            cmdToExecute.Transaction = transToExecute


            sSql = "select cpc_disdataedithrs from " & sClinicalUser & "clinicalparam Where  "
            sSql = sSql & "mh_code = ?"
            cmdToExecute.Parameters.Add(New OleDb.OleDbParameter("MH_CODE", OleDb.OleDbType.Char)).Value = If(HOCode, "")


            cmdToExecute.CommandText = sSql

            CPC_DISDATAEDITHRS = cmdToExecute.ExecuteScalar()

            transToExecute.Commit()
            connToExecute.Close()
            Return CPC_DISDATAEDITHRS
        Catch ex As Exception
            If transToExecute IsNot Nothing Then transToExecute.Rollback()
            datMan.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load discharge hour.", ex)
        Finally
            cmdToExecute.Dispose()
            connToExecute.Dispose()

        End Try
    End Function

End Class
