' Maintains user groups in USER_GROUP: key GRP_KEY, name USER_GROUP and a Y/N ACTIVE flag that
' maps to the DTO's Boolean Active. Create, update and delete each run one statement on their own
' connection without a transaction. The readers turn a Criteria object into a WHERE clause through
' GetFilterConditions, which checks the operators against fixed lists before splicing values into
' SQL text. GetUserGroup returns DTOs, and both GetUserGroupAsDt overloads return a display
' DataTable built by GetDatatable. Exceptions inside each Try are logged through
' AppSettings.SaveTextToFile; create and delete then rethrow a wrapped exception, while update and
' the readers return Nothing.
Imports System.Data.OleDb
Imports System.Globalization
Public Class UserGroupDAL


    ''' <summary>
    ''' The key comes from ClassDbFunctions.GetMasterNumericNo for USER_GROUP.GRP_KEY. It is set on
    ''' the DTO passed in, and that same DTO is returned.
    ''' </summary>
    Public Function CreateUserGroup(ByVal hGroupDto As Cylaza.Sysatro.CAS.Core.UserGroupDto) As Cylaza.Sysatro.CAS.Core.UserGroupDto
        Dim _conSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        cmd = New OleDbCommand()
        Dim dbf As New ClassDbFunctions
        Dim SQl As String = ""

        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            hGroupDto.GroupCode = dbf.GetMasterNumericNo("USER_GROUP", "GRP_KEY")

            SQl = "INSERT" & _
                                " INTO USER_GROUP" & _
                                  " (GRP_KEY," & _
                                  " USER_GROUP," & _
                                  " ACTIVE" & _
                                  " )" & _
                                  " VALUES" & _
                                  " ("
            ' Active is stored as 'Y' or 'N'. Single quotes in the name are doubled, so Admin's is
            ' written as 'Admin''s'.
            SQl = SQl & "'" & hGroupDto.GroupCode & "', '" & Replace(hGroupDto.GroupName, "'", "''") & "','" & IIf(hGroupDto.Active, "Y", "N") & "')"

            cmd.CommandText = SQl
            cmd.ExecuteNonQuery()
            con.Close()
            Return hGroupDto
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A message containing GROUP_PRM is reported as a duplicate group name, and any other
            ' failure gets the generic message. Both keep the original exception as
            ' InnerException.
            If ex.Message.Contains("GROUP_PRM") Then
                Throw New Exception("Group Name already exists.", ex)
            Else
                Throw New Exception("Failed to Save User Group.", ex)
            End If
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the group with the given key. True is returned even when no row matched, and a
    ''' database error is logged and rethrown wrapped.
    ''' </summary>
    Public Function DeleteUserGroup(ByVal nId As Int64) As Boolean
        Dim _conSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        cmd = New OleDbCommand()
        Dim SQl As String = ""
        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SQl = "delete from USER_GROUP where GRP_KEY={0}"
            ' {0} writes the Int64 as a bare number, so key 1500 gives GRP_KEY=1500.
            SQl = String.Format(CultureInfo.InvariantCulture, SQl, nId)
            cmd.CommandText = SQl
            cmd.ExecuteNonQuery()
            con.Close()
            Return True
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete User Group.", ex)

        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the name and Active flag of the row keyed by the DTO's GroupCode and returns the
    ''' same DTO. Unlike create and delete, a failure returns Nothing instead of throwing, so
    ''' callers must test for Nothing.
    ''' </summary>
    Public Function UpdateUserGroup(ByVal hGroupDto As Cylaza.Sysatro.CAS.Core.UserGroupDto) As Cylaza.Sysatro.CAS.Core.UserGroupDto
        Dim _conSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        cmd = New OleDbCommand()
        Dim SQl As String = ""

        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SQl = "Update USER_GROUP set " & _
                                        " USER_GROUP='{0}', " & _
                                        "ACTIVE='{1}'" & _
                                        " where GRP_KEY={2}"
            SQl = String.Format(CultureInfo.InvariantCulture, SQl, Replace(hGroupDto.GroupName, "'", "''"), IIf(hGroupDto.Active, "Y", "N"), hGroupDto.GroupCode)

            cmd.CommandText = SQl
            cmd.ExecuteNonQuery()
            con.Close()
            Return hGroupDto
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The filter is built before the Try, so an ArgumentException for a bad operator reaches the
    ''' caller directly instead of being logged and turned into Nothing.
    ''' </summary>
    Public Function GetUserGroup(ByVal _Criteria As Cylaza.Sysatro.CAS.Core.Criteria) As IEnumerable(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        Dim _conSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand()
        Dim list As New List(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        Dim sFilterconditions As String = GetFilterConditions(_Criteria)
        Dim SQl As String = ""

        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SQl = "Select GRP_KEY, USER_GROUP, ACTIVE  from USER_GROUP "

            If sFilterconditions.Length > 0 Then
                SQl = SQl & " where " & sFilterconditions
            End If
            cmd.CommandText = SQl
            Using reader As OleDbDataReader = cmd.ExecuteReader
                While reader.Read()
                    Dim dto As New Cylaza.Sysatro.CAS.Core.UserGroupDto()
                    ' GetDecimal requires GRP_KEY to come back as a Decimal. Convert.ToInt64 then
                    ' rounds any fraction and throws OverflowException beyond the Int64 range.
                    dto.GroupCode = Convert.ToInt64(reader.GetDecimal(0))
                    dto.GroupName = reader.GetString(1)
                    ' Only an exact 'Y' counts as active; 'N', lowercase 'y' or any other text
                    ' becomes False. A NULL ACTIVE makes GetString throw, which ends in the
                    ' Nothing result.
                    dto.Active = IIf(reader.GetString(2) = "Y", True, False)
                    list.Add(dto)
                End While
            End Using
            con.Close()
            Return list
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Without criteria, GetDatatable runs with an empty filter and returns every group.
    ''' </summary>
    Public Function GetUserGroupAsDt() As DataTable
        Return GetDatatable()
    End Function
    Public Function GetUserGroupAsDt(ByVal _Criteria As Cylaza.Sysatro.CAS.Core.Criteria) As DataTable
        Dim sFilterconditions As String = GetFilterConditions(_Criteria)
        Return GetDatatable(sFilterconditions)
    End Function

    ''' <summary>
    ''' Turns each CriteriaItem into column, operator and value followed by that item's link
    ''' operator, appending them in order. GroupName, GroupCode and Active map to USER_GROUP,
    ''' GRP_KEY and ACTIVE. For example, one item GroupCode = 5 held as Int32 with an empty link
    ''' gives "GRP_KEY = 5 ". An empty Criteria yields an empty string, which callers take as no
    ''' WHERE clause.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Cylaza.Sysatro.CAS.Core.Criteria) As String
        Dim filterconditions As String = ""
        Dim dbcolname As String = ""

        For Each op As Cylaza.Sysatro.CAS.Core.CriteriaItem In _Criteria.GetCriteria()
            ' Both operators are checked before any text is built, so a single unlisted operator
            ' stops the whole filter with ArgumentException.
            If Not IsComparisonOperator(op.Operators) OrElse Not IsLinkOperator(op.LinkOperators) Then
                Throw New ArgumentException("Invalid filter operator.")
            End If
            Select Case op.Field
                Case "GroupName"
                    dbcolname = "USER_GROUP"
                Case "GroupCode"
                    dbcolname = "GRP_KEY"

                Case "Active"
                    dbcolname = "ACTIVE"
            End Select

            Select Case op.Operators.ToUpper
                Case "LIKE"
                    ' LIKE wraps the value in % on both sides, so GroupName LIKE adm becomes
                    ' USER_GROUP LIKE '%adm%' and matches that text anywhere in the name.
                    dbcolname = dbcolname & " " & op.Operators & " '%" & Replace(CStr(op.FieldValue), "'", "''") & "%'"
                Case Else

                    ' The value's runtime type decides quoting: strings are quoted with
                    ' doubled inner quotes, Decimal, Int64 and Int32 are written bare, and
                    ' Boolean is written as the stored 'Y' or 'N'.
                    Select Case (op.FieldValue).[GetType]().ToString()
                        Case "System.String"
                            dbcolname = dbcolname & " " & op.Operators & " '" & Replace(CStr(op.FieldValue), "'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            dbcolname = dbcolname & " " & op.Operators & " " & op.FieldValue & ""
                        Case "System.Boolean"
                            dbcolname = dbcolname & " " & op.Operators & " '" & IIf(CBool(op.FieldValue), "Y", "N") & "'"
                        Case "System.Datetime"
                            dbcolname = dbcolname & " " & op.Operators & " " & op.FieldValue & ""
                    End Select

            End Select
            ' dbcolname is cleared after each use so the next item starts from an empty fragment.
            If dbcolname.Length > 0 Then
                filterconditions &= "" & dbcolname & "" & " " & op.LinkOperators
                dbcolname = ""
            End If

        Next
        Return filterconditions
    End Function

    ''' <summary>
    ''' The operator is trimmed and upper-cased with the invariant culture, and Nothing is treated
    ''' as empty, so " like " passes while an empty or Nothing operator fails.
    ''' </summary>
    Private Function IsComparisonOperator(ByVal sOperator As String) As Boolean
        Select Case If(sOperator, "").Trim().ToUpperInvariant()
            Case "=", "<>", "!=", "^=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' An empty link is accepted along with AND and OR, in any letter case.
    ''' </summary>
    Private Function IsLinkOperator(ByVal sOperator As String) As Boolean
        Select Case If(sOperator, "").Trim().ToUpperInvariant()
            Case "", "AND", "OR"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Builds the display table with columns aliased GroupCode, GroupName and Active. Active is
    ''' shown as the text 'Yes' for Y and 'NO' for any other value, NULL included.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _conSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand()
        Dim list As New List(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        Dim dt As New DataTable
        Dim SQl As String = ""

        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SQl = "Select GRP_KEY GroupCode," & _
                                    " USER_GROUP GroupName," & _
                                    " (CASE ACTIVE WHEN 'Y' THEN 'Yes' ELSE 'NO' END) Active from USER_GROUP"

            ' An empty filter string leaves the query unfiltered.
            If sFilterConditions.Length > 0 Then
                SQl = SQl & " where " & sFilterConditions
            End If
            cmd.CommandText = SQl

            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using

            con.Close()
            Return dt
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
