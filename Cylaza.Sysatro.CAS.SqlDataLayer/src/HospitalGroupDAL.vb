' Reads and writes rows of the HOSPITALGROUP table over OleDb, mapping its HG_CODE and HGC_
' columns to HospitalGroupDto properties. Each public method opens its own connection from
' AppSettings, runs its command and disposes command and connection in Finally. Queries take a
' Criteria whose items GetFilterConditions turns into WHERE text plus a list of positional
' parameters, which the caller must add to the command in the same order. GetHospitalGroup returns
' DTOs, while the DataTable overloads go through GetDatatable. Failures are logged through
' AppSettings.SaveTextToFile, after which delete rethrows and the other methods return Nothing.
Imports System.Collections.Generic
Imports System.Collections
Imports System.Text
Imports System.Web
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Linq
Imports System.Reflection
Imports System.Data.OleDb

''' <summary>
''' Holds no instance state, so every call builds its own AppSettings, connection and command and
''' shares nothing with other calls.
''' </summary>
Public Class HospitalGroupDAL

    ''' <summary>
    ''' Inserts one group and returns the same DTO with GroupCode filled from the new key, or
    ''' Nothing if any step fails after logging.
    ''' </summary>
    Public Function CreateHospitalGroup(hGroupDto As HospitalGroupDto) As HospitalGroupDto
        Dim objAppSettings As New AppSettings
        'Create Instance of Connection and Command Object
        Dim cnMain As New System.Data.OleDb.OleDbConnection
        Dim cmdToExecute As New System.Data.OleDb.OleDbCommand
        Dim SqlToExecute As String = ""
        Try
            ' use connection to the database
            cnMain.ConnectionString = objAppSettings.GetConnectionString()
            cnMain.Open()
            ' prepare command string
            cmdToExecute.Connection = cnMain
            ' The column list and the eight ? markers must stay in the same order, because OleDb
            ' binds ? markers by position and ignores the "?" parameter names.
            SqlToExecute = "insert into HOSPITALGROUP (" & _
                        "   HGC_NAME " & _
                        " ,HGC_ALIAS " & _
                        " ,HGC_ADD1 " & _
                        " ,HGC_ADD2 " & _
                        " ,HGC_ADD3 " & _
                        " ,HGC_PHONE " & _
                        " ,HGC_EMAIL " & _
                        " ,HGC_WEBSITE" & _
                        ") VALUES ("

            SqlToExecute += " ?, ?" & _
                            " ,?" & _
                            " ,?" & _
                            " ,"

            SqlToExecute += "?" & _
                            " ,?" & _
                            " ,?" & _
                            " ,? )"

            cmdToExecute.CommandText = SqlToExecute
            ' Null DTO properties are sent as empty strings, so the inserted row holds "" rather
            ' than NULL in those columns.
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupName, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAlias, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAddress1, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAddress2, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAddress3, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupPhone, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupEmail, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupWebsite, ""))
            cmdToExecute.ExecuteNonQuery()
            ' Parameters are cleared before the identity query, which has no markers, so the eight
            ' insert values are not carried over to it.
            cmdToExecute.Parameters.Clear()
            ' The new key is read back with @@IDENTITY right after the insert, on the same open
            ' connection, and written into the DTO that was passed in, so the caller gets that
            ' same object back with GroupCode set.
            SqlToExecute = "select @@IDENTITY as LastID "
            cmdToExecute.CommandText = SqlToExecute
            ' ExecuteScalar returns an Object, so it is converted implicitly to the GroupCode
            ' property type.
            hGroupDto.GroupCode = cmdToExecute.ExecuteScalar

            cnMain.Close()
            Return hGroupDto
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnMain.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose HG_CODE equals nId and returns True; unlike the other methods it wraps
    ''' and rethrows on failure, so callers never see False.
    ''' </summary>
    Public Function DeleteHospitalGroup(nId As Long) As Boolean
        Dim objAppSettings As New AppSettings
        'Create Instance of Connection and Command Object
        Dim cnMain As New System.Data.OleDb.OleDbConnection
        Dim cmdToExecute As New System.Data.OleDb.OleDbCommand
        Dim SqlToExecute As String = ""
        Try
            ' use connection to the database
            cnMain.ConnectionString = objAppSettings.GetConnectionString()
            cnMain.Open()
            ' prepare command string
            cmdToExecute.Connection = cnMain
            ' nId is a Long, so formatting it with the invariant culture gives plain digits with
            ' no group separators, e.g. 1234 becomes "HG_CODE =1234".
            SqlToExecute = "DELETE FROM HOSPITALGroup WHERE HG_CODE ={0}"
            ' replace parameters with values
            SqlToExecute = String.Format(System.Globalization.CultureInfo.InvariantCulture, SqlToExecute, nId)
            cmdToExecute.CommandText = SqlToExecute
            ' execute query                
            cmdToExecute.ExecuteNonQuery()
            cnMain.Close()
            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Hospital Group.", ex)
        Finally
            cmdToExecute.Dispose()
            cnMain.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all eight text columns of the row with HG_CODE equal to GroupCode and returns the
    ''' DTO passed in; it does not check how many rows changed, so a missing code still returns the
    ''' DTO.
    ''' </summary>
    Public Function UpdateHospitalGroup(hGroupDto As HospitalGroupDto) As HospitalGroupDto
        Dim objAppSettings As New AppSettings
        'Create Instance of Connection and Command Object
        Dim cnMain As New System.Data.OleDb.OleDbConnection
        Dim cmdToExecute As New System.Data.OleDb.OleDbCommand
        Dim SqlToExecute As String = ""
        Try

            ' use connection to the database
            cnMain.ConnectionString = objAppSettings.GetConnectionString()
            cnMain.Open()
            ' prepare command string
            cmdToExecute.Connection = cnMain
            ' The key is formatted into the text while the column values stay as ? markers, so the
            ' eight AddWithValue calls below must follow the SET order.
            SqlToExecute = "Update HOSPITALGROUP set " & _
                        " HGC_NAME=?, " & _
                        "HGC_ALIAS=?, " & _
                        "HGC_ADD1=?, " & _
                        "HGC_ADD2 =?, " & _
                        "HGC_ADD3 =?, " & _
                        "HGC_PHONE =?, " & _
                        "HGC_EMAIL=?, " & _
                        "HGC_WEBSITE= ? " & _
                        "where HG_CODE={0}"
            ' replace parameters with values
            SqlToExecute = String.Format(System.Globalization.CultureInfo.InvariantCulture, SqlToExecute, hGroupDto.GroupCode)
            cmdToExecute.CommandText = SqlToExecute
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupName, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAlias, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAddress1, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAddress2, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupAddress3, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupPhone, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupEmail, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(hGroupDto.GroupWebsite, ""))
            ' execute query                
            cmdToExecute.ExecuteNonQuery()
            cnMain.Close()
            ' return the updated hospital group
            Return hGroupDto
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnMain.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one DTO per matching row, or an empty list when nothing matches, or Nothing when the
    ''' query fails.
    ''' </summary>
    Public  Function GetHospitalGroup(_Criteria As Criteria) As IEnumerable(Of HospitalGroupDto)
        'Create an Instance of Application Settings, Connection and Command
        Dim objAppSettings As New AppSettings
        Dim cnMain As New System.Data.OleDb.OleDbConnection
        Dim cmdToExecute As New System.Data.OleDb.OleDbCommand
        'Create Local Variables
        Dim SqlToExecute As String = ""
        Dim HospitalGroupList As New List(Of HospitalGroupDto)
        Dim filterParameters As New List(Of OleDbParameter)
        'Get the Filters 
        Dim sFilterConditions As String = GetFilterConditions(_Criteria, filterParameters)
        Try
            ' use connection to the database
            cnMain.ConnectionString = objAppSettings.GetConnectionString()
            cnMain.Open()
            ' prepare command string
            cmdToExecute.Connection = cnMain
            SqlToExecute = "Select HG_CODE, HGC_NAME,HGC_ALIAS,HGC_ADD1,HGC_ADD2,HGC_ADD3,HGC_PHONE, HGC_EMAIL, HGC_WEBSITE from HOSPITALGROUP"
            If sFilterConditions.Length > 0 Then
                SqlToExecute = SqlToExecute + " where " & sFilterConditions
            End If
            cmdToExecute.CommandText = SqlToExecute
            ' The parameters are added in the order GetFilterConditions produced them, matching
            ' the ? markers in the WHERE text from left to right.
            cmdToExecute.Parameters.AddRange(filterParameters.ToArray())
            ' execute query
            Using readerObj As System.Data.OleDb.OleDbDataReader = cmdToExecute.ExecuteReader()
                While readerObj.Read()
                    Dim HospitalGroupObj As New HospitalGroupDto
                    ' HG_CODE is read as a Decimal and converted to Int64 for GroupCode.
                    HospitalGroupObj.GroupCode = Convert.ToInt64(readerObj.GetDecimal(0))
                    ' GetString throws on a NULL column, so a NULL in any text column ends the
                    ' read in the Catch block and the method returns Nothing.
                    HospitalGroupObj.GroupName = readerObj.GetString(1)
                    HospitalGroupObj.GroupAlias = readerObj.GetString(2)
                    HospitalGroupObj.GroupAddress1 = readerObj.GetString(3)
                    HospitalGroupObj.GroupAddress2 = readerObj.GetString(4)
                    HospitalGroupObj.GroupAddress3 = readerObj.GetString(5)
                    HospitalGroupObj.GroupPhone = readerObj.GetString(6)
                    HospitalGroupObj.GroupEmail = readerObj.GetString(7)
                    HospitalGroupObj.GroupWebsite = readerObj.GetString(8)
                    HospitalGroupList.Add(HospitalGroupObj)
                End While
            End Using
            ' close connection
            cnMain.Close()
            ' return list of hospital group objects
            Return HospitalGroupList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnMain.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds WHERE text from each criteria item as column, operator, value and link operator,
    ''' adding a positional parameter for LIKE and string values. For example one item GroupName
    ''' LIKE "North" with an empty link gives "HGC_NAME LIKE ? " and one parameter "%North%".
    ''' </summary>
    Private Function GetFilterConditions(_Criteria As Criteria, filterParameters As List(Of OleDbParameter)) As String

        'Loop thru the Criteria Items, based on the field names
        'populate the local variables and return
        Dim FilterConditions As String = ""
        Dim sFilterCondition As String = ""

        ' Both operators of each item are checked before any text is built for it, so an
        ' unsupported operator aborts the whole filter with an ArgumentException.
        For Each item In _Criteria.GetCriteria()
            Dim fld As String = item.Field
            CheckOperator(item.Operators, ComparisonOperators)
            CheckOperator(item.LinkOperators, LinkingOperators)

            ' A field name not listed here leaves sFilterCondition without a column name.
            Select Case fld
                Case "GroupCode"
                    sFilterCondition = "HG_CODE"
                Case "GroupName"
                    sFilterCondition = "HGC_NAME"
                Case "GroupAlias"
                    sFilterCondition = "HGC_ALIAS"
                Case "GroupAddress1"
                    sFilterCondition = "HGC_ADD1"
                Case "GroupAddress2"
                    sFilterCondition = "HGC_ADD2"
                Case "GroupAddress3"
                    sFilterCondition = "HGC_ADD3"
                Case "GroupPhone"
                    sFilterCondition = "HGC_PHONE"
                Case "GroupEmail"
                    sFilterCondition = "HGC_EMAIL"
                Case "GroupWebsite"
                    sFilterCondition = "HGC_WEBSITE"

            End Select
            Select Case item.Operators.ToUpper()
                Case "LIKE"
                    ' LIKE values are wrapped in % on both sides, so the match is a substring
                    ' search; the operator is inserted in the SQL as written.
                    sFilterCondition = sFilterCondition & " " & item.Operators & " ?"
                    filterParameters.Add(New OleDbParameter With {.Value = "%" & item.FieldValue & "%"})
                Case Else
                    ' Non-LIKE operators choose how to pass the value by its runtime type name:
                    ' strings become parameters, while Decimal, Int64 and Int32 are written into
                    ' the text as numbers.
                    Dim s As String = item.FieldValue.GetType().ToString()
                    Select Case s
                        Case "System.String"
                            sFilterCondition = sFilterCondition & " " & item.Operators & " ?"
                            filterParameters.Add(New OleDbParameter With {.Value = item.FieldValue})
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            sFilterCondition = sFilterCondition & " " & item.Operators & " " & item.FieldValue & ""
                        Case "System.Datetime"
                            sFilterCondition = sFilterCondition & " " & item.Operators & " " & item.FieldValue & ""
                    End Select
            End Select
            If sFilterCondition.Length > 0 Then
                ' Each condition is followed by its own item's link operator, which joins it to
                ' the next item's condition.
                FilterConditions = FilterConditions & sFilterCondition & " " & item.LinkOperators
                sFilterCondition = ""
            End If
        Next

        Return FilterConditions
    End Function

    ''' <summary>
    ''' Allowed comparison operators, compared after trimming and upper-casing, so "like" and " = "
    ''' pass.
    ''' </summary>
    Private Shared ReadOnly ComparisonOperators As String() = {"=", "<>", "!=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"}
    ''' <summary>
    ''' Allowed link operators; the empty entry lets an item carry no link, which suits the final
    ''' item.
    ''' </summary>
    Private Shared ReadOnly LinkingOperators As String() = {"", "AND", "OR"}

    ''' <summary>
    ''' Treats a null operator as "", so a null link operator passes and a null comparison operator
    ''' throws.
    ''' </summary>
    Private Shared Sub CheckOperator(value As String, validValues As String())
        Dim op As String = If(value, "").Trim().ToUpperInvariant()
        If Not validValues.Contains(op) Then
            Throw New ArgumentException("Unsupported operator: " & value)
        End If
    End Sub

    ''' <summary>
    ''' Returns every hospital group as a DataTable with no filter and no parameters.
    ''' </summary>
    Public Function GetHospitalGroupAsDt() As DataTable
        Return GetDatatable()
    End Function

    ''' <summary>
    ''' Filters the table with the same criteria rules as GetHospitalGroup; an invalid operator
    ''' throws here, since filter building is outside any Try.
    ''' </summary>
    Public Function GetHospitalGroupAsDt(_Criteria As Criteria) As DataTable
        Dim filterParameters As New List(Of OleDbParameter)
        'Get the Filters 
        Dim sFilterConditions As String = GetFilterConditions(_Criteria, filterParameters)
        Return GetDatatable(sFilterConditions, filterParameters)
    End Function

    ''' <summary>
    ''' Both arguments are optional, so the no-filter overload passes an empty condition and a
    ''' Nothing parameter list, which the checks below allow for.
    ''' </summary>
    Private Function GetDatatable(Optional sFilterConditions As String = "", Optional filterParameters As List(Of OleDbParameter) = Nothing) As DataTable
        'Create an Instance of Application Settings, Connection and Command
        Dim objAppSettings As New AppSettings
        Dim cnMain As New System.Data.OleDb.OleDbConnection
        Dim cmdToExecute As New System.Data.OleDb.OleDbCommand
        'Create Local Variables
        Dim SqlToExecute As String = ""
        Dim userGroupDataTable As DataTable = New DataTable()
        Try
            ' use connection to the database
            cnMain.ConnectionString = objAppSettings.GetConnectionString()
            cnMain.Open()
            ' prepare command string
            cmdToExecute.Connection = cnMain

            ' Each column is aliased to its DTO property name, so the loaded DataTable columns are
            ' named GroupCode, GroupName and so on.
            SqlToExecute = "Select HG_CODE GroupCode, HGC_NAME GroupName " & _
                " ,HGC_ALIAS GroupAlias" & _
                " ,HGC_ADD1 GroupAddress1" & _
                " ,HGC_ADD2 GroupAddress2" & _
                " ,HGC_ADD3  GroupAddress3, "
            SqlToExecute += " HGC_PHONE GroupPhone" & _
                            " ,HGC_EMAIL GroupEmail" & _
                            " ,HGC_WEBSITE GroupWebsite from HOSPITALGROUP"

            If sFilterConditions.Length > 0 Then
                SqlToExecute = SqlToExecute + " where " & sFilterConditions
            End If

            cmdToExecute.CommandText = SqlToExecute
            If filterParameters IsNot Nothing Then
                cmdToExecute.Parameters.AddRange(filterParameters.ToArray())
            End If

            ' execute query
            Using readerObj As System.Data.OleDb.OleDbDataReader = cmdToExecute.ExecuteReader()
                ' Load takes the reader's schema and rows, so NULL columns become DBNull in the
                ' table instead of failing as GetString does.
                userGroupDataTable.Load(readerObj)
            End Using

            ' close connection
            cnMain.Close()
            ' return table of hospital groups
            Return userGroupDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnMain.Dispose()
        End Try
    End Function
End Class
