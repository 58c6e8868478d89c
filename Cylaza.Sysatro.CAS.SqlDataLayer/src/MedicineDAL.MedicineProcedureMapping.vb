' Reads and saves the links between a medicine item and its generics or procedures, and supplies
' the search lists used to pick them, through OleDb against an Oracle-style database (ROWNUM, NVL,
' sysdate, (+) joins). Each public method opens its own connection from
' AppSettings.GetConnectionString and builds SQL with positional ? placeholders. AddTextParameter,
' AddLikeTerms and AddInList fill those placeholders, so values must be added in the order the
' placeholders appear in the text. The read methods return a DataTable, and the two save methods
' each replace one kind of itemwiseprocsett row inside a transaction and return True or False.
' Catch blocks log and return Nothing or False instead of rethrowing, and several queries read
' Session("HoCode"), so they need a live HTTP request.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class MedicineDAL

    ''' <summary>
    ''' Returns the procedures mapped to medCode, limited to the current session's HoCode. Slno and
    ''' ItemSlno are the same 1..n sequence in description order. On any error it logs and returns
    ''' Nothing rather than an empty table.
    ''' </summary>
    Public Function GetMappedProItems(ByVal medCode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objDbfunc As ClassDbFunctions
        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtProcedureData As New DataTable
        Dim sqlstr As String = ""
        Dim IptKey As String = ""

        objDbfunc = New ClassDbFunctions

        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection

            ' The two placeholders are bound by position: the first is it_code and the second is
            ' mh_code. Reordering the WHERE clause means swapping the two AddTextParameter calls
            ' below.
            sqlstr = " select ROW_NUMBER () OVER (ORDER BY b.pdc_desc) Slno ,ROW_NUMBER () OVER (ORDER BY b.pdc_desc) ItemSlno, "
            sqlstr += "a.it_code,a.pd_code ProcedureCode,b.pdc_desc ProcedureName from itemwiseprocsett a,vw_prodescription b "
            sqlstr += "where a.it_code  = ? and a.pd_code=b.pd_code(+) and a.pd_code is not null and b.mh_code=? "
            sqlstr += "ORDER BY b.pdc_desc"
            ' AddTextParameter passes the value through Convert.ToString, so a missing HoCode
            ' session value is bound as an empty string rather than failing here.
            AddTextParameter(cmdOleDbCommand, medCode)
            AddTextParameter(cmdOleDbCommand, HttpContext.Current.Session("HoCode"))


            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtProcedureData.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtProcedureData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces the generic and medicine rows of itemwiseprocsett for medCode with medMapList, all
    ''' in one transaction. medCode drives only the delete, and each inserted row takes its IT_CODE
    ''' from medMap.ItemCode. An empty list just clears the rows and returns True. A Nothing list
    ''' throws inside the loop, which rolls back the delete and returns False.
    ''' </summary>
    Public Function SaveMedicineMapping(ByVal medCode As String, ByVal medMapList As List(Of MedicineMapDto)) As Boolean


        Dim objAppSettings As New AppSettings
        Dim objDbfunc As ClassDbFunctions
        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        Dim otrDb As OleDbTransaction
        cmdOleDbCommand = New OleDbCommand
        Dim rowsaffected As Integer = 0

        Dim sqlstr As String = ""
        Dim IptKey As String = ""

        objDbfunc = New ClassDbFunctions

        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            cmdOleDbCommand.Connection = cnOleDbConnection
            otrDb = cnOleDbConnection.BeginTransaction()
            cmdOleDbCommand.Transaction = otrDb

            ' Only rows with both CM_CODE and IPC_ITCODE set are removed. Procedure rows, which
            ' carry PD_CODE and are managed by SaveProcedureMapping, share the table and are left
            ' alone.
            sqlstr = "Delete from itemwiseprocsett where IT_Code = ? and CM_CODE is not null and IPC_ITCODE is not null"

            cmdOleDbCommand.CommandText = sqlstr
            AddTextParameter(cmdOleDbCommand, medCode)
            cmdOleDbCommand.ExecuteNonQuery()

            For Each medMap In medMapList

                sqlstr = " Insert into itemwiseprocsett(IT_CODE,CM_CODE,IPC_ITCODE,IPC_MHCODE,IPD_ENTDATE,US_CODE) Values"
                sqlstr += " ( ?, ?, ?,"
                sqlstr += " ?,sysdate,?)"

                cmdOleDbCommand.CommandText = sqlstr
                ' The command is reused, so this clears both the delete's medCode parameter and
                ' the previous row's five values. Without it, the stale values would bind to the
                ' first placeholders.
                cmdOleDbCommand.Parameters.Clear()
                AddTextParameter(cmdOleDbCommand, medMap.ItemCode)
                AddTextParameter(cmdOleDbCommand, medMap.GenericCode)
                AddTextParameter(cmdOleDbCommand, medMap.MedicineCode)
                AddTextParameter(cmdOleDbCommand, medMap.MhCode)
                AddTextParameter(cmdOleDbCommand, medMap.UsCode)
                cmdOleDbCommand.ExecuteNonQuery()

            Next

            ' Commit happens only after every insert succeeds. A failure partway through rolls
            ' back the delete as well, so the item keeps its previous mappings.
            otrDb.Commit()

            cnOleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' otrDb is still Nothing if Open or BeginTransaction failed, so the check avoids
            ' calling Rollback on no transaction.
            If otrDb IsNot Nothing Then otrDb.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This is the procedure counterpart of SaveMedicineMapping. It deletes the item's rows that
    ''' have PD_CODE set and inserts one row per list entry with PD_CODE from ProcedureCode. Delete
    ''' and inserts share one transaction, so the mapping is replaced whole or not at all. The
    ''' return value is True on commit and False after rollback and logging.
    ''' </summary>
    Public Function SaveProcedureMapping(ByVal medCode As String, ByVal _medMapProList As List(Of MedicineMapDto)) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objDbfunc As ClassDbFunctions
        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        Dim otrDb As OleDbTransaction
        cmdOleDbCommand = New OleDbCommand
        Dim rowsaffected As Integer = 0

        Dim sqlstr As String = ""
        Dim IptKey As String = ""

        objDbfunc = New ClassDbFunctions

        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            cmdOleDbCommand.Connection = cnOleDbConnection
            otrDb = cnOleDbConnection.BeginTransaction()
            cmdOleDbCommand.Transaction = otrDb

            ' Only procedure rows are selected here. Generic and medicine rows written by
            ' SaveMedicineMapping have a null PD_CODE and survive.
            sqlstr = "Delete from itemwiseprocsett where IT_Code = ? and PD_CODE is not null"

            cmdOleDbCommand.CommandText = sqlstr
            AddTextParameter(cmdOleDbCommand, medCode)
            cmdOleDbCommand.ExecuteNonQuery()

            ' Placeholder order is IT_CODE, PD_CODE, IPC_MHCODE, US_CODE, and sysdate fills
            ' IPD_ENTDATE in the database. The parameters are cleared first, just as in
            ' SaveMedicineMapping.
            For Each objmed In _medMapProList


                sqlstr = " Insert into itemwiseprocsett(IT_CODE,PD_CODE,IPC_MHCODE,IPD_ENTDATE,US_CODE) Values"
                sqlstr += " ( ?, ?,?,sysdate,?)"


                cmdOleDbCommand.CommandText = sqlstr
                cmdOleDbCommand.Parameters.Clear()
                AddTextParameter(cmdOleDbCommand, objmed.ItemCode)
                AddTextParameter(cmdOleDbCommand, objmed.ProcedureCode)
                AddTextParameter(cmdOleDbCommand, objmed.MhCode)
                AddTextParameter(cmdOleDbCommand, objmed.UsCode)
                cmdOleDbCommand.ExecuteNonQuery()

            Next

            otrDb.Commit()


            cnOleDbConnection.Close()
            Return True
        Catch ex As Exception
            If otrDb IsNot Nothing Then otrDb.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active generic combinations, optionally filtered by every word in sWord, sorted by
    ''' description and capped at 49 rows. A Nothing sWord makes Trim throw inside the Try, so the
    ''' method logs and returns Nothing.
    ''' </summary>
    Public Function GetGenerics(Optional ByVal sWord As String = "") As DataTable

        Dim objAppSettings As New AppSettings

        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtMedDATA As New DataTable
        Dim sqlstr As String = ""
        Dim IptKey As String = ""


        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection


            sqlstr = " SELECT MEDGENCOMB.CM_CODE CmCode, "
            sqlstr += "       MEDGENCOMB.CMC_DESC CmcDesc,        "
            sqlstr += "       MEDGENCOMB.CMC_STATUS as CmcStatus "
            sqlstr += "  FROM MEDGENCOMB "
            sqlstr += "WHERE CMC_STATUS='Y' "

            ' Each word is matched against the upper-cased column, so the words are upper-cased
            ' here too. For example, "para tab" adds two conditions bound to "%PARA%" and "%TAB%",
            ' and both must match.
            If Not String.IsNullOrEmpty(sWord.Trim()) Then
                sqlstr += AddLikeTerms(cmdOleDbCommand, "MEDGENCOMB.CMC_DESC", sWord.ToUpper().Trim())
            End If

            sqlstr += " ORDER BY CmcDesc"
            ' The sorted query is wrapped before ROWNUM is applied. ROWNUM in the same query would
            ' be assigned before ORDER BY, giving arbitrary rows instead of the first 49 by
            ' description.
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM < 50"

            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtMedDATA.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtMedDATA
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active, unblocked medicines, optionally narrowed by search words and by generic code,
    ''' and capped at 49 rows in description order. NVL treats a null ITC_BLOCK as 'N', so unflagged
    ''' items are included.
    ''' </summary>
    Public Function GetMedicines(Optional ByVal genCode As String = "", Optional ByVal sWord As String = "") As DataTable

        Dim objAppSettings As New AppSettings

        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtMedDATA As New DataTable
        Dim sqlstr As String = ""
        Dim IptKey As String = ""


        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection

            sqlstr = " SELECT MEDDESC.IT_CODE as ItCode, MEDDESC.ITC_DESC ItcDesc, MEDDESC.CM_CODE "
            sqlstr += "  FROM MEDDESC "
            sqlstr += " WHERE ITC_STATUS = 'Y' AND NVL(ITC_BLOCK,'N')='N' "

            If Not String.IsNullOrEmpty(sWord.Trim()) Then
                sqlstr += AddLikeTerms(cmdOleDbCommand, "MEDDESC.ITC_DESC", sWord.ToUpper().Trim())
            End If

            ' The generic-code placeholder comes after any LIKE placeholders in the SQL text, and
            ' its parameter is added after them too. Moving this block above the word filter would
            ' need the parameter order changed to match.
            If Not String.IsNullOrEmpty(genCode.Trim()) Then
                sqlstr += " AND  MEDDESC.CM_CODE=?"
                AddTextParameter(cmdOleDbCommand, genCode)
            End If

            sqlstr += " ORDER BY ITC_DESC "
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM < 50"

            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtMedDATA.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtMedDATA
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active generics whose CM_CODE equals the trimmed MedCode. An empty or blank MedCode
    ''' drops the filter and returns up to 49 active generics in description order.
    ''' </summary>
    Public Function GetMedGenerics(ByVal MedCode As String) As DataTable

        Dim objAppSettings As New AppSettings

        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtMedDATA As New DataTable
        Dim sqlstr As String = ""
        Dim IptKey As String = ""

        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection

            sqlstr = " SELECT MEDGENCOMB.CM_CODE CmCode, "
            sqlstr += "       MEDGENCOMB.CMC_DESC CmcDesc,        "
            sqlstr += "       MEDGENCOMB.CMC_STATUS as CmcStatus "
            sqlstr += "  FROM MEDGENCOMB "
            sqlstr += "WHERE CMC_STATUS='Y' "

            If Not String.IsNullOrEmpty(MedCode.Trim()) Then
                sqlstr += "  AND CM_CODE=?"
                AddTextParameter(cmdOleDbCommand, MedCode.Trim())
            End If

            sqlstr += " ORDER BY CmcDesc"
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM < 50"

            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtMedDATA.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtMedDATA
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Searches active procedures for the session's HoCode by description words, with a 49-row cap.
    ''' A blank SWord returns the first 49 for that HoCode.
    ''' </summary>
    Public Function GetProcedures(ByVal SWord As String) As DataTable

        Dim objAppSettings As New AppSettings

        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtMedDATA As New DataTable
        Dim sqlstr As String = ""
        Dim IptKey As String = ""


        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection

            sqlstr = " SELECT PD_CODE pdCode, "
            sqlstr += "       pdc_DESC pdcDesc,        "
            sqlstr += "       pdc_STATUS as pdcStatus "
            sqlstr += "  FROM vw_prodescription "
            sqlstr += "WHERE pdc_STATUS='Y' "

            ' The MH_CODE placeholder comes before any LIKE placeholders in the SQL, so its
            ' parameter must be added first, which it is.
            sqlstr += " and MH_CODE=? "
            AddTextParameter(cmdOleDbCommand, HttpContext.Current.Session("HoCode"))
            If Not String.IsNullOrEmpty(SWord.Trim()) Then
                sqlstr += AddLikeTerms(cmdOleDbCommand, "PDC_DESC", SWord.ToUpper().Trim())
            End If

            sqlstr += " ORDER BY pdcDesc"
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM < 50"

            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtMedDATA.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtMedDATA
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up drug-database codes for one or more items. ItemCode is a comma-separated list, Type
    ''' is "generic" or "brand" in any case, and ExtMedicine picks the Extmedicine table instead of
    ''' MEDGENCOMB or MEDDESC. Generic lookups always report DrugType 'GGPI'. Brand lookups report
    ''' the stored type, or 'GGPI' when it is null.
    ''' </summary>
    Public Function GetDrugDbCode(ByVal Type As String, ByVal ItemCode As String, Optional ByVal ExtMedicine As Boolean = False) As DataTable

        Dim objAppSettings As New AppSettings

        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtDrugDbCode As New DataTable
        Dim sqlstr As String
        Dim IptKey As String = ""

        sqlstr = ""

        Try

            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection


            ' AddInList adds one placeholder and one parameter per element before the SQL is
            ' chosen. For example, "A1,B2" yields "?,?" bound to "A1" and "B2". Elements are not
            ' trimmed, so "A1, B2" binds " B2" with its leading space.
            Dim itemCodeList As String = AddInList(cmdOleDbCommand, ItemCode)

            ' Both branches put the same placeholder list into the IN clause, so the parameters
            ' added above suit whichever table is chosen.
            If ExtMedicine Then

                Select Case Type.ToLower()
                    Case "generic"
                        sqlstr = " SELECT EMC_GEN_DRUGDATABASEID DrugDbCode,'GGPI' DrugType "
                        sqlstr += "  FROM Extmedicine "
                        sqlstr += " WHERE "
                        sqlstr += "  EMN_CODE in (" & itemCodeList & ")"

                    Case "brand"
                        sqlstr = " SELECT EMC_DRG_DRUGDATABASEID DrugDbCode,nvl(EMC_DRG_DRUGDATABASETYPE,'GGPI') DrugType "
                        sqlstr += "  FROM Extmedicine "
                        sqlstr += " WHERE "
                        sqlstr += "  EMN_CODE in (" & itemCodeList & ")"

                    Case Else
                        ' Any other Type throws here, and the Catch below logs it and returns
                        ' Nothing, so callers see the same result as for a database error.
                        Throw New Exception("Not Supported type")
                End Select

            Else

                Select Case Type.ToLower()
                    Case "generic"
                        sqlstr = " SELECT CMC_DRUGDATABASEID DrugDbCode,'GGPI' DrugType"
                        sqlstr += "  FROM MEDGENCOMB "
                        sqlstr += " WHERE "
                        sqlstr += "  CM_CODE in (" & itemCodeList & ")"

                    Case "brand"
                        sqlstr = " SELECT ITC_DRUGDATABASEID DrugDbCode,nvl(ITC_DRUGDATABASETYPE,'GGPI') DrugType"
                        sqlstr += "  FROM MEDDESC "
                        sqlstr += " WHERE "
                        sqlstr += "  IT_CODE in (" & itemCodeList & ")"

                    Case Else
                        Throw New Exception("Not Supported type")
                End Select

            End If

            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtDrugDbCode.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtDrugDbCode
        Catch ex As Exception

            ' This log line passes Nothing for the exception and records ex.Source, and it does
            ' not touch HttpContext, unlike the other methods' handlers.
            objAppSettings.SaveTextToFile("MedicineDAL ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active medicine groups whose description contains sFilter. It has no row cap and
    ''' does not upper-case, so matching follows the database's own case rules.
    ''' </summary>
    Public Function GetMedGroup(Optional ByVal sFilter As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdOleDbCommand As OleDbCommand, cnOleDbConnection As New OleDbConnection
        cmdOleDbCommand = New OleDbCommand
        Dim dtLocationData As New DataTable
        Dim sqlstr As String = ""
        Dim IptKey As String = ""


        Try


            cnOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDbCommand.Connection = cnOleDbConnection

            sqlstr = " select MG_CODE MEDGRPCODE,MGC_DESC MEDGRPESC,MGC_STATUS MEDSTATUS "
            sqlstr += " FROM MedGroup "
            sqlstr += " WHERE MGC_STATUS='Y' AND MGC_DESC like ? Order by MGC_DESC "
            ' The filter is wrapped in % on both sides, so the default "" becomes "%%", which
            ' matches every non-null description.
            AddTextParameter(cmdOleDbCommand, "%" & sFilter & "%")

            cmdOleDbCommand.CommandText = sqlstr

            Using dtrReader As OleDbDataReader = cmdOleDbCommand.ExecuteReader()
                dtLocationData.Load(dtrReader)
            End Using
            cnOleDbConnection.Close()
            Return dtLocationData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdOleDbCommand.Dispose()
            cnOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' OleDb binds parameters by position and ignores their names, so "?" is just a label.
    ''' Convert.ToString turns Nothing into an empty string and other objects into their text.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", Convert.ToString(value))
    End Sub

    ''' <summary>
    ''' Builds one "upper(column) like ?" condition per space-separated word, joined with AND, and
    ''' adds a "%word%" parameter for each in the same order. The result begins with " AND", so it
    ''' must be appended after an existing WHERE condition. Callers pass upper-cased words to match
    ''' the upper() on the column.
    ''' </summary>
    Private Shared Function AddLikeTerms(ByVal cmd As OleDbCommand, ByVal column As String, ByVal words As String) As String
        Dim condition As String = ""
        ' The split is on single spaces, so two spaces in a row produce an empty word. Its "%%"
        ' term matches any non-null value and so narrows nothing.
        For Each word As String In words.Split(" "c)
            If condition.Length = 0 Then
                condition = " AND  upper(" & column & ") like ?"
            Else
                condition += " and upper(" & column & ") like ?"
            End If
            AddTextParameter(cmd, "%" & word & "%")
        Next
        Return condition & " "
    End Function

    ''' <summary>
    ''' Splits a comma-separated string into one "?" per element and adds each element as a
    ''' parameter, returning the marks joined by commas for use inside IN (...). An empty string
    ''' still yields one "?" bound to an empty value.
    ''' </summary>
    Private Shared Function AddInList(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim marks As New List(Of String)
        For Each value As String In values.Split(","c)
            marks.Add("?")
            AddTextParameter(cmd, value)
        Next
        Return String.Join(",", marks.ToArray())
    End Function
End Class
