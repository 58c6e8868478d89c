' Reads and writes rows of the SALUTATION table through OleDb, with each public method opening its
' own connection from AppSettings and disposing it in a Finally block. Create and Update bind DTO
' values as positional parameters and stamp the edit date with the server's GETDATE(). The read
' methods share GetFilterConditions, which turns Criteria items into a SQL condition fragment;
' GetSalutation appends it after "where" and GetDatatable after "and". Failures are logged through
' AppSettings.SaveTextToFile. Create and Delete then throw a wrapping exception, while Update and
' the selects return Nothing, so callers must check for it.
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Public Class SalutationDAL

#Region "INSERT Functions "

    ''' <summary>
    ''' Inserts one salutation and returns the same DTO with SaCode set to the identity value
    ''' generated for the new row. A duplicate name or alias is recognised by the unique-constraint
    ''' name in the provider's error message and reported with its own message. Any other failure
    ''' becomes a generic save error, with the original kept as the inner exception.
    ''' </summary>
    Public Function CreateSalutation(ByVal salDto As SalutationDto) As SalutationDto

        Dim appset As New AppSettings
        Dim cnCAS As New OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim strQuery As String = ""

        Try

            cnCAS.ConnectionString = appset.GetConnectionString()
            cnCAS.Open()
            cmdToExecute.Connection = cnCAS

            strQuery = " INSERT INTO SALUTATION "
            strQuery += "(SAC_NAME, SAC_ALIAS, SAC_STATUS, US_CODE, SAD_EDDATE) "
            ' Status is written into the SQL text as the literal 'Y' or 'N' rather than bound, so
            ' only three ? markers remain: name, alias and user code.
            strQuery += "VALUES (?, ?, '" & IIf(salDto.Active = True, "Y", "N") & "', "
            strQuery += "?, GETDATE())"

            cmdToExecute.CommandText = strQuery
            ' OleDb binds parameters by position, not by name, so these three calls must stay in
            ' the same order as the ? markers; a Nothing name or alias is stored as an empty
            ' string.
            cmdToExecute.Parameters.AddWithValue("?", If(salDto.SaName, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(salDto.SaAlias, ""))
            cmdToExecute.Parameters.AddWithValue("?", salDto.SaUserCode)
            cmdToExecute.ExecuteNonQuery()
            ' Clearing the parameters lets the same command be reused for the identity query,
            ' which takes none.
            cmdToExecute.Parameters.Clear()

            ' @@IDENTITY is scoped to the connection, so it must run on this still-open connection
            ' right after the insert to return that insert's key.
            strQuery = "select @@IDENTITY as LastID "
            cmdToExecute.CommandText = strQuery
            salDto.SaCode = CType(cmdToExecute.ExecuteScalar(), String)

            cnCAS.Close()

            Return salDto
        Catch ex As Exception

            ' Logs the class and method name, the exception message and the current request's raw
            ' URL; it reads HttpContext.Current, so it expects to run inside a web request.
            appset.SaveTextToFile("Method : " & _
                Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                ex.Message & _
                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                    Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' These branches depend on the database's constraint names appearing in the message
            ' text; if a constraint is renamed, the generic message is used instead.
            If ex.Message.Contains("UK_SALUTATION_NAME") Then
                Throw New Exception("Salutation already exists.", ex)
            ElseIf ex.Message.Contains("UK_SALUTATION_ALIAS") Then
                Throw New Exception("Short Name already exists.", ex)
            Else
                Throw New Exception("Failed to Save Salutation.", ex)
            End If
        Finally
            cmdToExecute.Dispose()
            cnCAS.Dispose()
        End Try

    End Function

#End Region

#Region "DELETE Functions "

    ''' <summary>
    ''' Deletes the row whose SA_CODE equals nId and returns True once the statement runs, whether
    ''' or not any row matched; failures are logged and rethrown wrapped.
    ''' </summary>
    Public Function DeleteSalutation(ByVal nId As Int64) As Boolean
        Dim appset As New AppSettings
        Dim cnCAS As New OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim strQuery As String = ""

        Try
            cnCAS.ConnectionString = appset.GetConnectionString()
            cnCAS.Open()
            cmdToExecute.Connection = cnCAS

            strQuery = "DELETE FROM SALUTATION WHERE SA_CODE ='{0}'"
            ' Invariant culture keeps the Int64 free of group separators, so 42 becomes the text
            ' '42' in the WHERE clause.
            strQuery = String.Format(CultureInfo.InvariantCulture, strQuery, nId)
            cmdToExecute.CommandText = strQuery
            cmdToExecute.ExecuteNonQuery()

            cnCAS.Close()

            Return True
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & _
                  Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                  Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                  ex.Message & _
                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                      Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Salutations.", ex)
        Finally
            cmdToExecute.Dispose()
            cnCAS.Dispose()
        End Try

    End Function

#End Region

#Region "UPDATE Functions "

    ''' <summary>
    ''' Overwrites name, alias, status and user code of the row matching salDto.SaCode and returns
    ''' the DTO unchanged; on failure it logs and returns Nothing rather than throwing.
    ''' </summary>
    Public Function UpdateSalutation(ByVal salDto As SalutationDto) As SalutationDto

        Dim appset As New AppSettings
        Dim cnCAS As New OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim strQuery As String = ""
        Try
            cnCAS.ConnectionString = appset.GetConnectionString()
            cnCAS.Open()
            cmdToExecute.Connection = cnCAS

            strQuery = " UPDATE SALUTATION "
            strQuery += "SET SAC_NAME = ? , SAC_ALIAS = ?, "
            strQuery += "SAC_STATUS = ?, US_CODE = ?, SAD_EDDATE = GETDATE() "
            strQuery += "WHERE SA_CODE = ?"

            cmdToExecute.CommandText = strQuery
            cmdToExecute.Parameters.AddWithValue("?", If(salDto.SaName, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(salDto.SaAlias, ""))
            ' Unlike the insert, the status is bound as a parameter here; the five values follow
            ' the order of the ? markers, with SaCode last for the WHERE clause.
            cmdToExecute.Parameters.AddWithValue("?", IIf(salDto.Active = True, "Y", "N"))
            cmdToExecute.Parameters.AddWithValue("?", salDto.SaUserCode)
            cmdToExecute.Parameters.AddWithValue("?", salDto.SaCode)
            cmdToExecute.ExecuteNonQuery()

            cnCAS.Close()

            Return salDto
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & _
                Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                ex.Message & _
                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                    Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnCAS.Dispose()
        End Try

    End Function

#End Region

#Region "SELECT Functions "

    ''' <summary>
    ''' Returns every SALUTATION row, active or not, that matches the criteria, as DTOs; an empty
    ''' criteria list leaves out the WHERE clause. On failure it logs and returns Nothing, not an
    ''' empty list.
    ''' </summary>
    Public Function GetSalutation(ByVal _Criteria As Criteria) As IEnumerable(Of SalutationDto)
        Dim appset As New AppSettings
        Dim cnCAS As New OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim lstSalutation As New List(Of SalutationDto)
        Dim strFilterConditions As String = GetFilterConditions(_Criteria)
        Dim strQuery As String = ""

        Try
            cnCAS.ConnectionString = appset.GetConnectionString()
            cnCAS.Open()
            cmdToExecute.Connection = cnCAS
            strQuery = "SELECT SA_CODE, "
            strQuery += "SAC_NAME, "
            strQuery += "SAC_ALIAS, "
            strQuery += "SAC_STATUS, "
            strQuery += "US_CODE, "
            strQuery += "SAD_EDDATE "
            strQuery += "FROM SALUTATION "
            If strFilterConditions.Length > 0 Then
                strQuery &= " where " & strFilterConditions
            End If

            cmdToExecute.CommandText = strQuery

            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                While dr.Read
                    Dim salDto As New SalutationDto
                    ' Columns are read by ordinal, so these indexes depend on the column order in
                    ' the SELECT above; the numeric codes come back as Decimal and are stored as
                    ' strings.
                    salDto.SaCode = CType(dr.GetDecimal(0), String)
                    salDto.SaName = dr.GetString(1)
                    salDto.SaAlias = dr.GetString(2)
                    ' Any status other than 'Y' maps to False.
                    salDto.Active = CType(IIf(dr.GetString(3) = "Y", True, False), Boolean)
                    salDto.SaUserCode = CType(dr.GetDecimal(4), String)
                    salDto.EditDate = dr.GetDateTime(5)
                    lstSalutation.Add(salDto)
                End While
            End Using
            cnCAS.Close()

            Return lstSalutation
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & _
                Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                ex.Message & _
                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                    Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnCAS.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns only active salutations, with no extra filter.
    ''' </summary>
    Public Function GetSalutationAsDt() As DataTable
        Return GetDatatable()
    End Function

    ''' <summary>
    ''' Returns active salutations narrowed by the criteria; the fragment is joined to the
    ''' active-status condition with AND.
    ''' </summary>
    Public Function GetSalutationAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim strFilterConditions As String = GetFilterConditions(_Criteria)
        Return GetDatatable(strFilterConditions)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds a condition fragment by mapping each item's Field from a DTO property name to its
    ''' column, then appending the operator, the value and the item's LinkOperators. For example,
    ''' Field SaName, Operators LIKE and FieldValue O'Neil give SAC_NAME LIKE '%O''Neil%', followed
    ''' by a space and the link operator. Active with = and True gives SAC_STATUS = 'Y'.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Dim strFilter As New StringBuilder
        Dim strCriteria As String = ""
        For Each item As CriteriaItem In _Criteria.GetCriteria()
            Select Case item.Field
                Case "SaCode"
                    strCriteria = "SA_CODE"
                Case "SaName"
                    strCriteria = "SAC_NAME"
                Case "SaAlias"
                    strCriteria = "SAC_ALIAS"
                Case "Active"
                    strCriteria = "SAC_STATUS"
                Case "SaUserCode"
                    strCriteria = "US_CODE"
                Case "EditDate"
                    strCriteria = "SAD_EDDATE"
            End Select
            Select Case item.Operators.ToUpper
                Case "LIKE"
                    ' Doubling single quotes keeps an apostrophe inside the value from closing the
                    ' SQL string literal; LIKE wraps the value in % on both sides, so it matches
                    ' anywhere in the column.
                    strCriteria &= " " + item.Operators & " '%" & Replace(CStr(item.FieldValue), "'", "''") & "%'"
                Case Else
                    ' The value's runtime type decides the quoting: strings are quoted, Decimal
                    ' and Int64 are written bare, and booleans become the 'Y'/'N' codes the status
                    ' column stores.
                    Select Case item.FieldValue.GetType.ToString
                        Case "System.String"
                            strCriteria &= " " + item.Operators & " '" & Replace(CStr(item.FieldValue), "'", "''") & "'"
                        Case "System.Decimal", "System.Int64"
                            strCriteria &= " " + item.Operators & " " & item.FieldValue & ""
                        Case "System.Boolean"
                            strCriteria &= " " + item.Operators & " '" & IIf(CBool(item.FieldValue), "Y", "N") & "'"
                        Case "System.Datetime"
                            strCriteria &= " " + item.Operators & " " & item.FieldValue & ""
                    End Select
            End Select
            If strCriteria.Length > 0 Then
                strFilter.Append(strCriteria)
                strFilter.Append(" ")
                strFilter.Append(item.LinkOperators)
                ' Resetting here starts the next item's condition from an empty string.
                strCriteria = ""
            End If
        Next
        Return strFilter.ToString

    End Function

    ''' <summary>
    ''' Loads active salutations into a DataTable whose columns are aliased to the DTO property
    ''' names, with Active rendered as the text Yes or No, ordered by SAC_DESC then SAC_ALIAS. An
    ''' empty filter adds nothing after the status condition; on failure it logs and returns
    ''' Nothing.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim appset As New AppSettings
        Dim cnCAS As New OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim dtGroup As New DataTable
        Dim lstGroup As New List(Of UserGroupDto)
        Dim strQuery As String = ""
        Try
            cnCAS.ConnectionString = appset.GetConnectionString()
            cnCAS.Open()

            cmdToExecute.Connection = cnCAS

            strQuery = "Select SA_CODE SaCode, SAC_DESC SaName, SAC_ALIAS SaAlias,US_CODE SaUserCode, SAD_EDDATE EditDate,SAC_SEX, "
            ' NVL treats a NULL status as 'N', so rows without a status are excluded along with
            ' inactive ones.
            strQuery &= "(CASE SAC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active from SALUTATION where NVL(SAC_STATUS,'N') = 'Y'"
            If sFilterConditions.Length > 0 Then
                ' The filter uses the raw column names from GetFilterConditions rather than the
                ' aliases, since SQL does not let a WHERE clause refer to select-list aliases.
                strQuery &= " and " & sFilterConditions
            End If

            strQuery &= " order by SAC_DESC,SAC_ALIAS"
            cmdToExecute.CommandText = strQuery

            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                ' DataTable.Load builds its columns from the reader's schema, so the aliases above
                ' become the table's column names.
                dtGroup.Load(dr)
            End Using

            cnCAS.Close()

            Return dtGroup
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & _
                Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                ex.Message & _
                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                    Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnCAS.Dispose()
        End Try

    End Function

#End Region

End Class
