' Reads and writes the tables that link lab equipment to procedures, antibiotics and organisms, on
' an Oracle database reached through OleDb with positional ? parameters. Every method opens its
' own connection from AppSettings, runs its SQL and disposes the command and connection in
' Finally, so no connection outlives a call. The read methods supply lab analyzers, an equipment's
' type code, searchable procedure and antibiotic/organism lists capped at 50 rows, and the
' mappings already saved. The write methods replace an equipment's mappings in one transaction:
' they delete its existing rows, insert the supplied list, and on any failure roll back and throw.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data
Imports System.Reflection

''' <summary>
''' Failures are reported in two ways. Read methods log the failure and return Nothing. Write
''' methods roll back, log and throw a wrapped exception. Callers must therefore handle both a
''' Nothing result and an exception.
''' </summary>
Public Class TestMappingDAL
    ''' <summary>
    ''' Each method overwrites this field from AppSettings.GetClinicalUser on every call. Because it
    ''' is an instance field, calls made on one shared instance all write to the same value.
    ''' </summary>
    Dim sClinicalUser As String = ""
    Dim _testMappingDto As New TestMappingDto

    ''' <summary>
    ''' Get List of Labs Analyzers
    ''' </summary>
    ''' <returns>System.Data.DataTable</returns>
    Public Function GetLabAnalyzers() As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtResult As New System.Data.DataTable
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection

            ' The (+) on the Equipments side is Oracle's outer join. An active lab equipment type
            ' (CATEGORY 'L', EQ_STATUS 'Y') that has no equipment still returns one row, with
            ' EQ_CODE and EQ_NAME null.
            sSQl = "    Select e.EQ_CODE,e.EQ_NAME,d.EQ_TYPE from Equipments e , EQUIPMENT_TYPES d where"
            sSQl = sSQl & " d.EQ_TYPE_CODE=e.EQ_TYPE_CODE(+)  and d.CATEGORY='L' and d.EQ_STATUS='Y' "
            sSQl = sSQl & "order by e.EQ_NAME"

            dbCommand.CommandText = sSQl
            ' DataTable.Load reads the whole result set before the reader is closed by the Using
            ' block. The connection can then be closed and the table still holds the data.
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                dtResult.Load(dataReader)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            ' Builds the log text from the current method's name and from
            ' HttpContext.Current.Request.RawUrl. This catch therefore needs a live HTTP request;
            ' outside one, the logging line itself throws a NullReferenceException. Returning
            ' Nothing means callers cannot tell a failure from a missing table unless they check
            ' for Nothing.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Already Saved EquipmentProcedureMapping
    ''' </summary>
    ''' <param name="Eqcode">Selected Eqcode</param>
    ''' <returns>System.Data.DataTable</returns>
    Public Function GetSavedEquipmentProceduresMapping(Eqcode As String) As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtResult As New System.Data.DataTable
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection

            ' The inner query outer-joins the mapping rows onto VW_PRODESCRIPTION and uses
            ' Distinct to collapse duplicate rows. The outer filter on EQ_CODE and EPC_PDCODE IS
            ' NOT NULL then keeps only rows that hold a mapping for the chosen equipment.
            sSQl = " Select   t.*  from "
            ' NVL turns a null EPC_SEND into 'N'. Callers therefore always see Y/N-style text
            ' rather than DBNull for the send flag.
            sSQl = sSQl & "(Select Distinct e.EQ_CODE,e.EQ_TYPE_CODE,e.PD_CODE,e.EPC_PDCODE,e.EPC_SMCODE,NVL(e.EPC_SEND,'N')EPC_SEND,"
            sSQl = sSQl & " e.EPC_FORMULA,d.PDC_DESC,d.PG_CODE from EQUIPMENT_PROCEDUREMAPPING e,  "
            sSQl = sSQl & "  VW_PRODESCRIPTION d where d.PD_CODE=e.PD_CODE(+)  )t  "
            sSQl = sSQl & " where EQ_CODE=? and  EPC_PDCODE IS NOT  NULL   "
            sSQl = sSQl & " ORDER by t.PDC_DESC   "
            dbCommand.CommandText = sSQl
            ' OleDb binds ? markers by position, not by name. A Nothing Eqcode is sent as an empty
            ' string, which Oracle stores as NULL; EQ_CODE = NULL matches nothing, so the table
            ' comes back empty.
            dbCommand.Parameters.AddWithValue("?", If(Eqcode, ""))
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                dtResult.Load(dataReader)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    Public Function GetEquipmentTypeCodeforEquipmentSelected(Eqcode As String) As String
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Dim eq_type_code As String = Nothing
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection

            ' Uses the same outer join and active lab-type filter as GetLabAnalyzers, narrowed to
            ' a single equipment code.
            sSQl = " Select d.EQ_TYPE_CODE from Equipments e,  "
            sSQl = sSQl & " EQUIPMENT_TYPES d where d.EQ_TYPE_CODE=e.EQ_TYPE_CODE(+)  "
            sSQl = sSQl & "  and d.CATEGORY='L' and d.EQ_STATUS='Y'  "
            sSQl = sSQl & "  and EQ_CODE=?    "

            dbCommand.CommandText = sSQl
            dbCommand.Parameters.AddWithValue("?", If(Eqcode, ""))
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                ' If several rows match, each pass overwrites the variable, so the last row read
                ' wins. If no row matches, the method returns Nothing, which is the same value it
                ' returns on an exception.
                While dataReader.Read
                    eq_type_code = dataReader.GetValue(0).ToString
                End While
            End Using
            dbConnection.Close()
            Return eq_type_code
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    Public Function GetProceduresForTestMaping(Optional sFilter As String = "", Optional MhCode As String = "") As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtResult As New System.Data.DataTable
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection


            ' MH_CODE is bound first and the filter second. The two AddWithValue calls below must
            ' keep that order because the ? markers are positional.
            sSQl = "   select  PDC_DESC,PD_CODE,PG_CODE from VW_PRODESCRIPTION where PDC_STATUS='Y' and MH_CODE=? "
            ' Oracle's || joins the wildcards around the filter. For example, a filter of "glu" is
            ' sent as "GLU", giving the pattern '%GLU%', which matches any description whose
            ' upper-case form contains GLU. With an empty filter, only the two wildcards remain.
            sSQl = sSQl & "  and  upper(PDC_DESC) like  '%' || ? || '%'  order by PDC_DESC "
            ' ROWNUM is applied outside the ordered subquery. The cap therefore keeps the first 50
            ' rows by description, not an arbitrary 50.
            sSQl = "SELECT * FROM (" & sSQl & ") WHERE ROWNUM <= 50"


            dbCommand.CommandText = sSQl
            dbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' ToUpper runs before the query is sent. An explicit Nothing filter throws here inside
            ' the Try, so the call logs and returns Nothing instead of a table.
            dbCommand.Parameters.AddWithValue("?", sFilter.ToUpper)
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                dtResult.Load(dataReader)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces every procedure mapping of one equipment with the given list. An empty list leaves
    ''' the equipment with no procedure mappings at all.
    ''' </summary>
    Public Sub insertDetail(EqCode As String, _testMappingDtoList As List(Of TestMappingDto))
        Dim AppSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbTransaction As Data.OleDb.OleDbTransaction = Nothing
        Dim cmd As New Data.OleDb.OleDbCommand
        Dim CDB As New ClassDbFunctions
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser
            dbConnection.ConnectionString = AppSettings.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            ' The delete and all inserts share this transaction. Either the whole new list
            ' replaces the old rows, or nothing changes.
            dbTransaction = dbConnection.BeginTransaction
            cmd.Transaction = dbTransaction

            ' Only rows with a non-null EPC_PDCODE are removed. This matches the rows that
            ' GetSavedEquipmentProceduresMapping returns, and rows with a null EPC_PDCODE for this
            ' equipment stay in place.
            sSql = " Delete from EQUIPMENT_PROCEDUREMAPPING "
            sSql = sSql + "WHERE  EQ_CODE = ? and  EPC_PDCODE IS NOT NULL   "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(EqCode, ""))
            cmd.ExecuteNonQuery()

            ' The delete is keyed on the EqCode argument, while each insert takes the EqCode
            ' carried by its own list item. Callers are expected to fill each item's EqCode with
            ' the same value.
            For Each _TestMappinDetail As TestMappingDto In _testMappingDtoList
                With _TestMappinDetail
                    sSql = "  insert into EQUIPMENT_PROCEDUREMAPPING    "
                    sSql = sSql + "  (EQ_TYPE_CODE,PG_CODE,EQ_CODE,PD_CODE,EPC_PDCODE,EPC_SMCODE,EPC_SEND,EPC_FORMULA)  "
                    sSql = sSql + " values "
                    sSql = sSql + " ( ?,?,?,?, "

                    sSql = sSql + " ? ,?,?,?   ) "

                    cmd.CommandText = sSql
                    ' The one command object is reused for every statement. Clearing the
                    ' parameters before each insert stops the previous statement's values from
                    ' shifting the positional bindings.
                    cmd.Parameters.Clear()
                    ' These eight values must follow the column order in the insert text exactly,
                    ' because ? binding is positional. A Nothing field is sent as an empty string.
                    cmd.Parameters.AddWithValue("?", If(.EqTypeCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.PgCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.EqCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.EpcPdCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.EpcSmCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.EpcSend, ""))
                    cmd.Parameters.AddWithValue("?", If(.EpcFormula, ""))
                    cmd.ExecuteNonQuery()
                End With

            Next
            dbTransaction.Commit()
            dbConnection.Close()
        Catch ex As Exception
            ' Rolls back the delete together with any inserts already run, so a failed save leaves
            ' the old mappings in place.
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Chooses the caller-facing message by searching the provider's error text for the
            ' constraint name. The original exception is kept as the InnerException either way.
            If ex.Message.Contains("SYSATROMT.PK_PDEQMAP") Then
                Throw New Exception("Unique Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Data.", ex)
            End If
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' TypeCode "O" searches organisms. Any other value, including the default "A", searches
    ''' antibiotics.
    ''' </summary>
    Public Function GetOrganismsForMaping(Optional sFilter As String = "", Optional TypeCode As String = "A") As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtResult As New System.Data.DataTable
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection
            If TypeCode = "O" Then
                ' Both branches alias their columns to ITEM_CODE, ITEM_DESC and ITEM_ALIAS. The
                ' result therefore has the same shape whichever table is searched.
                sSQl = "   select  OR_CODE ITEM_CODE,ORC_DESC ITEM_DESC,ORC_ALIAS ITEM_ALIAS from organism where ORC_STATUS='Y'  "
                sSQl = sSQl & "  and  upper(ORC_DESC) like  '%' || ? || '%'  order by ORC_DESC asc"

            Else
                sSQl = "   select  AN_CODE ITEM_CODE,ANC_DESC ITEM_DESC,ANC_ALIAS ITEM_ALIAS from antibiotics where ANC_STATUS='Y'  "
                sSQl = sSQl & "  and  upper(ANC_DESC) like  '%' || ? || '%'  order by ANC_DESC asc"
            End If
            ' Applies the same 50-row cap after ordering as GetProceduresForTestMaping. There is
            ' only one ? marker here, so a single parameter follows.
            sSQl = "SELECT * FROM (" & sSQl & ") WHERE ROWNUM <= 50"


            dbCommand.CommandText = sSQl
            dbCommand.Parameters.AddWithValue("?", sFilter.ToUpper)
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                dtResult.Load(dataReader)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the antibiotic or organism map codes of one equipment in one transaction. The
    ''' TypeCode test here is on "A", so any other value, not only "O", writes to organism_map.
    ''' </summary>
    Public Sub InsertAntibioticOrganismMapCode(EqCode As String, _testMappingDtoList As List(Of TestMappingDto), Optional TypeCode As String = "A")
        Dim AppSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbTransaction As Data.OleDb.OleDbTransaction = Nothing
        Dim cmd As New Data.OleDb.OleDbCommand
        Dim CDB As New ClassDbFunctions
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser
            dbConnection.ConnectionString = AppSettings.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            dbTransaction = dbConnection.BeginTransaction
            cmd.Transaction = dbTransaction
            ' The delete removes only rows with a non-null map code. This matches the filter used
            ' by GetSavedEquipmentItemMapping.
            If TypeCode = "A" Then
                sSql = " Delete from antibiotics_map "
                sSql = sSql + "WHERE  EQ_CODE = ? and  ANC_MAPCODE IS NOT NULL   "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(EqCode, ""))
                cmd.ExecuteNonQuery()
            Else
                sSql = " Delete from organism_map "
                sSql = sSql + "WHERE  EQ_CODE = ? and  ORC_MAPCODE IS NOT NULL   "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(EqCode, ""))
                cmd.ExecuteNonQuery()
            End If

            ' The procedure-mapping fields of the DTO are reused for item mapping. PdCode carries
            ' the antibiotic or organism code, and EpcPdCode carries the equipment's map code for
            ' it.
            For Each _TestMappinDetail As TestMappingDto In _testMappingDtoList
                With _TestMappinDetail
                    If TypeCode = "A" Then
                        sSql = "  insert into antibiotics_map    "
                        sSql = sSql + "  (EQ_CODE,AN_CODE,ANC_MAPCODE,US_CODE,AND_EDITDATE)  "
                        sSql = sSql + " values "
                        sSql = sSql + " ( ?,?,?, "
                        sSql = sSql + " ? ,sysdate   ) "
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", If(.EqCode, ""))
                        cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                        cmd.Parameters.AddWithValue("?", If(.EpcPdCode, ""))
                        ' The user code is read from the web session. If Session("UserCode") is
                        ' missing, ToString on Nothing throws, and the transaction is rolled back.
                        ' The edit date comes from Oracle's sysdate, not the web server clock.
                        cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode").ToString)
                        cmd.ExecuteNonQuery()
                    Else
                        sSql = "  insert into organism_map    "
                        sSql = sSql + "  (EQ_CODE,OR_CODE,ORC_MAPCODE,US_CODE,ORD_EDITDATE)  "
                        sSql = sSql + " values "
                        sSql = sSql + " ( ?,?,?, "
                        sSql = sSql + " ? ,sysdate   ) "
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", If(.EqCode, ""))
                        cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                        cmd.Parameters.AddWithValue("?", If(.EpcPdCode, ""))
                        cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode").ToString)
                        cmd.ExecuteNonQuery()
                    End If
                End With

            Next
            dbTransaction.Commit()
            dbConnection.Close()
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Either primary-key name in the error text produces the "Unique Key Violation Found."
            ' message. Any other failure produces "Failed to Save Data.".
            If ex.Message.Contains("SYSATROMT.PK_ORGANISMMAP") Or ex.Message.Contains("SYSATROMT.PK_ANTIBIOTICSMAP") Then
                Throw New Exception("Unique Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Data.", ex)
            End If

        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Any TypeCode other than "A" reads organism_map; "A" reads antibiotics_map. This is the same
    ''' selection rule that InsertAntibioticOrganismMapCode uses.
    ''' </summary>
    Public Function GetSavedEquipmentItemMapping(Eqcode As String, Optional TypeCode As String = "A") As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtResult As New System.Data.DataTable
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection
            If TypeCode <> "A" Then
                ' The outer join keeps map rows whose code no longer exists in the master table;
                ' those rows get a null ITEM_DESC. The aliases give the same columns as
                ' LoadAllOrganismsForItemMapping.
                sSQl = " Select   organism_map.eq_code, organism_map.OR_CODE ITEM_CODE, "
                sSQl = sSQl & "   organism_map.ORC_MAPCODE ITEM_MAPCODE, ORGANISM.ORC_DESC ITEM_DESC"
                sSQl = sSQl & "   FROM organism_map  , organism  "
                sSQl = sSQl & "   WHERE organism_map.OR_CODE = ORGANISM.OR_CODE(+)  "
                sSQl = sSQl & "   and   organism_map.EQ_CODE  = ? AND organism_map.ORC_MAPCODE IS NOT NULL     "
                sSQl = sSQl & "   ORDER BY ORGANISM.ORC_DESC  "
            Else
                sSQl = " Select   antibiotics_map.eq_code, antibiotics_map.AN_CODE ITEM_CODE, "
                sSQl = sSQl & "   antibiotics_map.ANC_MAPCODE ITEM_MAPCODE, antibiotics.ANC_DESC ITEM_DESC"
                sSQl = sSQl & "   FROM antibiotics_map , antibiotics   "
                sSQl = sSQl & "   WHERE antibiotics_map.AN_CODE = antibiotics.AN_CODE(+)  "
                sSQl = sSQl & "   and  antibiotics_map.EQ_CODE = ? AND    antibiotics_map.ANC_MAPCODE IS NOT NULL     "
                sSQl = sSQl & "   ORDER BY antibiotics.ANC_DESC  "
            End If

            dbCommand.CommandText = sSQl
            dbCommand.Parameters.AddWithValue("?", If(Eqcode, ""))
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                dtResult.Load(dataReader)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of the antibiotic or organism master table, with no status filter or row
    ''' cap, in the same column shape as GetSavedEquipmentItemMapping. The shape is built from a
    ''' blank ITEM_MAPCODE and the equipment code repeated on every row.
    ''' </summary>
    Public Function LoadAllOrganismsForItemMapping(Eqcode As String, Optional TypeCode As String = "A") As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dtResult As New System.Data.DataTable
        Dim sSQl As String = ""
        Dim sWhere As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            dbCommand.Connection = dbConnection
            If TypeCode <> "A" Then
                ' The equipment code is bound into the select list through a parameter, so each
                ' row carries it as the eq_code column. The map code is a single space, not null.
                sSQl = " Select   ? eq_code, or_code ITEM_CODE, "
                sSQl = sSQl & "   ORC_DESC ITEM_DESC,' ' ITEM_MAPCODE "
                sSQl = sSQl & "   from ORGANISM  "

                sSQl = sSQl & "   ORDER BY ORGANISM.ORC_DESC  "
                ' The parameter is added before CommandText is set. This still works because OleDb
                ' binds parameters only when the command executes.
                dbCommand.Parameters.AddWithValue("?", If(Eqcode, ""))
            Else
                sSQl = " Select   ? eq_code, an_code ITEM_CODE, "
                sSQl = sSQl & "   ANC_DESC ITEM_DESC,' ' ITEM_MAPCODE "
                sSQl = sSQl & "   from ANTIBIOTICS  "

                sSQl = sSQl & "   ORDER BY ANTIBIOTICS.ANC_DESC  "
                dbCommand.Parameters.AddWithValue("?", If(Eqcode, ""))
            End If

            dbCommand.CommandText = sSQl
            Using dataReader As OleDbDataReader = dbCommand.ExecuteReader
                dtResult.Load(dataReader)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the antibiotic or organism map codes of one equipment without inserting new ones. It
    ''' uses the same delete and the same "A" rule as InsertAntibioticOrganismMapCode.
    ''' </summary>
    Public Sub DeleteAntibioticOrganismMapCode(EqCode As String, Optional TypeCode As String = "A")
        Dim AppSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbTransaction As Data.OleDb.OleDbTransaction = Nothing
        Dim cmd As New Data.OleDb.OleDbCommand
        Dim CDB As New ClassDbFunctions
        Dim sSql As String = ""

        Try
            sClinicalUser = AppSettings.GetClinicalUser
            dbConnection.ConnectionString = AppSettings.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            ' A transaction wraps the single delete, so a failure rolls it back before the
            ' exception is rethrown.
            dbTransaction = dbConnection.BeginTransaction
            cmd.Transaction = dbTransaction
            If TypeCode = "A" Then
                sSql = " Delete from antibiotics_map "
                sSql = sSql + "WHERE  EQ_CODE = ? and  ANC_MAPCODE IS NOT NULL   "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(EqCode, ""))
                cmd.ExecuteNonQuery()
            Else
                sSql = " Delete from organism_map "
                sSql = sSql + "WHERE  EQ_CODE = ? and  ORC_MAPCODE IS NOT NULL   "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(EqCode, ""))
                cmd.ExecuteNonQuery()
            End If

            dbTransaction.Commit()
            dbConnection.Close()
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the insert methods, this does not check for a constraint name. Every failure
            ' is reported as "Failed to Delete Data." with the original exception kept as the
            ' InnerException.
            Throw New Exception("Failed to Delete Data.", ex)
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Sub
End Class
