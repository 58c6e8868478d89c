' Reads rows of the SPECIALITY table in two shapes: GetSpeciality maps each row into a
' SpecialityDto list, while the GetSpecialityAsDt overloads return a DataTable of active rows
' only, with aliased columns and a Yes/No Active text. Both paths turn a Criteria object into a
' SQL condition string with positional "?" placeholders through GetFilterConditions, which fills a
' parameter list in the same order as the placeholders. The query methods then attach that list to
' the command. On a database error each query method logs the exception through AppSettings and
' returns Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Public Class SpecialityDAL

    Public Function GetSpeciality(ByVal _Criteria As Criteria) As IEnumerable(Of SpecialityDto)
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim oList As New List(Of SpecialityDto)
        Dim oParameters As New List(Of OleDbParameter)

        ' Built before the Try block, so an unsupported operator or link operator throws to the
        ' caller instead of being logged and turned into Nothing.
        Dim sFilterConditions As String = GetFilterConditions(_Criteria, oParameters)

        Dim sCommandText As String = ""
        Try
            connection.ConnectionString = appSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sCommandText = "Select SP_CODE, SPC_DESC, SPC_ALIAS, SPC_STATUS, US_CODE, SPD_EDDATE from SPECIALITY "


            ' Unlike GetDatatable, no status filter is added here, so rows of every status are
            ' returned.
            If sFilterConditions.Length > 0 Then
                sCommandText = sCommandText & " where " & sFilterConditions
            End If

            command.CommandText = sCommandText
            ' OleDb binds "?" placeholders by position, so this list must keep the order in which
            ' GetFilterConditions appended the conditions.
            command.Parameters.AddRange(oParameters.ToArray())

            Using reader As OleDbDataReader = command.ExecuteReader
                While (reader.Read())
                    Dim orderDcValue As New SpecialityDto
                    ' Each column is read with a typed getter, which throws on DBNull; the alias and
                    ' status columns are checked for DBNull first.
                    orderDcValue.SpCode = CStr(reader.GetDecimal(0))
                    orderDcValue.SpName = reader.GetString(1)
                    orderDcValue.SpShortName = If(reader.IsDBNull(2), Nothing, reader.GetString(2))
                    ' Active is True only for a status of exactly "Y"; a null or any other value
                    ' gives False.
                    orderDcValue.Active = CBool(IIf(Not reader.IsDBNull(3) AndAlso reader.GetString(3) = "Y", True, False))
                    orderDcValue.SpUserCode = Convert.ToInt64(reader.GetDecimal(4))
                    orderDcValue.EditDate = reader.GetDateTime(5)
                    oList.Add(orderDcValue)
                End While
            End Using
            connection.Close()

            Return oList
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' With no criteria this returns every active speciality, ordered by description and then
    ''' alias.
    ''' </summary>
    Public Function GetSpecialityAsDt() As DataTable
        Return GetDatatable()
    End Function

    Public Function GetSpecialityAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim oParameters As New List(Of OleDbParameter)
        Dim sFilterConditions As String = GetFilterConditions(_Criteria, oParameters)
        Return GetDatatable(sFilterConditions, oParameters)
    End Function

    ''' <summary>
    ''' Returns only the condition text; the parameter list filled alongside it is not kept.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Return GetFilterConditions(_Criteria, New List(Of OleDbParameter))
    End Function

    Private Function GetComparisonOperator(ByVal sOperator As String) As String
        ' Trimming and upper-casing accept input such as " like " as "LIKE". A null operator
        ' becomes "" and is rejected, because "" is not in the list.
        Dim sValue As String = If(sOperator Is Nothing, "", sOperator.Trim().ToUpper())
        Select Case sValue
            ' Only these operator texts are ever spliced into the SQL; values always go through
            ' parameters.
            Case "=", "<>", "!=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"
                Return sValue
        End Select
        Throw New ArgumentException("Unsupported operator: " & sOperator)
    End Function

    Private Function GetLinkOperator(ByVal sLinkOperator As String) As String
        Dim sValue As String = If(sLinkOperator Is Nothing, "", sLinkOperator.Trim().ToUpper())
        Select Case sValue
            ' An empty link is accepted so that a condition can be left with no AND or OR after
            ' it.
            Case "", "AND", "OR"
                Return sValue
        End Select
        Throw New ArgumentException("Unsupported link operator: " & sLinkOperator)
    End Function

    Private Function GetFilterConditions(ByVal _Criteria As Criteria, ByVal oParameters As List(Of OleDbParameter)) As String
        Dim sFilterConditions As String = ""
        Dim sFilterCondition As String = ""
        ' Each condition is followed by its own item's link operator, which joins it to the next
        ' condition. For example, two items give "SPC_DESC LIKE ? OR SPC_ALIAS LIKE ? " when the
        ' first has link "OR" and the second has an empty link.
        For Each oItem As CriteriaItem In _Criteria.GetCriteria()
            ' Maps the DTO property names that callers use to column names. DP_CODE is passed
            ' through under its own name.
            Select Case oItem.Field
                Case "SpCode"
                    sFilterCondition = "SP_CODE"
                Case "SpName"
                    sFilterCondition = "SPC_DESC"
                Case "SpShortName"
                    sFilterCondition = "SPC_ALIAS"
                Case "Active"
                    sFilterCondition = "SPC_STATUS"
                Case "SpUserCode"
                    sFilterCondition = "US_CODE"
                Case "EditDate"
                    sFilterCondition = "SPD_EDDATE"
                Case "DP_CODE"
                    sFilterCondition = "DP_CODE"

            End Select

            Dim sOperator As String = GetComparisonOperator(oItem.Operators)
            Select Case sOperator
                ' Only LIKE wraps the value in wildcards, so "card" is sent as "%card%". NOT LIKE
                ' falls to the next branch and is sent exactly as given.
                Case "LIKE"
                    sFilterCondition = sFilterCondition & " " & sOperator & " ?"
                    oParameters.Add(New OleDbParameter("?", "%" & CStr(oItem.FieldValue) & "%"))
                Case Else
                    ' Picks the case by the value's runtime type name. A type not listed here is
                    ' passed as it is.
                    Select Case oItem.FieldValue.GetType.ToString
                        Case "System.String"
                            sFilterCondition = sFilterCondition & " " & sOperator & " ?"
                            oParameters.Add(New OleDbParameter("?", CStr(oItem.FieldValue)))
                        Case "System.Decimal", "System.Int64"
                            sFilterCondition = sFilterCondition & " " & sOperator & " ?"
                            oParameters.Add(New OleDbParameter("?", oItem.FieldValue))
                        Case "System.DateTime"
                            sFilterCondition = sFilterCondition & " " & sOperator & " ?"
                            oParameters.Add(New OleDbParameter("?", oItem.FieldValue))
                        Case "System.Boolean"
                            sFilterCondition = sFilterCondition & " " & sOperator & " ?"
                            ' A Boolean is sent as "Y" or "N" to match how SPC_STATUS is stored,
                            ' so True compares against "Y".
                            oParameters.Add(New OleDbParameter("?", If(CBool(oItem.FieldValue), "Y", "N")))
                        Case Else
                            sFilterCondition = sFilterCondition & " " & sOperator & " ?"
                            oParameters.Add(New OleDbParameter("?", oItem.FieldValue))
                    End Select
            End Select

            ' The condition is cleared after being appended so the next item starts with empty
            ' text.
            If sFilterCondition.Length > 0 Then
                sFilterConditions = sFilterConditions & sFilterCondition & " " & GetLinkOperator(oItem.LinkOperators)
                sFilterCondition = ""
            End If
        Next

        Return sFilterConditions

    End Function

    ''' <summary>
    ''' The default "" with an empty parameter list yields the query with no caller conditions.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Return GetDatatable(sFilterConditions, New List(Of OleDbParameter))
    End Function

    Private Function GetDatatable(ByVal sFilterConditions As String, ByVal oParameters As List(Of OleDbParameter)) As DataTable
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim oList As New List(Of SpecialityDto)

        Dim sCommandText As String = ""
        Dim dt As New DataTable

        Try


            connection.ConnectionString = appSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sCommandText = "Select SP_CODE SpCode, SPC_DESC SpName, SPC_ALIAS SpShortName, US_CODE SpUserCode, SPD_EDDATE EditDate, SPC_COSULTDOCTOR, "
            ' NVL treats a null status as 'N', so rows with no status are left out along with
            ' inactive ones.
            sCommandText += " (CASE SPC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active,DP_CODE from SPECIALITY where NVL(SPC_STATUS,'N')='Y' "

            If sFilterConditions.Length > 0 Then
                ' The parentheses keep an OR in the caller's conditions from escaping the
                ' active-only filter. For example, it gives "...='Y' and (SPC_DESC LIKE ? OR
                ' SPC_ALIAS LIKE ? )".
                sCommandText = sCommandText & " and (" & sFilterConditions & ")"
            End If
            sCommandText += " order by SPC_DESC,SPC_ALIAS"
            command.CommandText = sCommandText
            command.Parameters.AddRange(oParameters.ToArray())

            Using dr1 As OleDbDataReader = command.ExecuteReader
                ' Load names the DataTable columns after the SQL aliases, such as SpCode and
                ' SpName, and Active holds the text "Yes" or "No" rather than a Boolean.
                dt.Load(dr1)
            End Using

            connection.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table when the query fails, so they must
            ' check for it.
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
End Class
