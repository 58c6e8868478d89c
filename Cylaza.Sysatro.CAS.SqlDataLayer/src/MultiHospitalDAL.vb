' Reads hospital records from the Oracle MULTIHOSPITAL table through OleDb, with each query
' opening its own connection from AppSettings and disposing it in Finally. GetFilterConditions
' turns a Criteria object into a SQL WHERE fragment. GetMultiHospital uses that fragment to fill a
' list of MultiHospitalDto, while the GetMultiHospitalAsDt overloads pass it to GetDatatable for a
' wider column set in a DataTable. GetLocation lists the distinct locations of active hospitals.
' Errors are logged to the settings log file and Nothing is returned, so callers must check for
' it.
#Region " Imports "
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
#End Region

''' <summary>
''' Holds no state between calls; every method builds its SQL and connection from scratch.
''' </summary>
Public Class MultiHospitalDAL

#Region " Public Functions and Subroutines "

#Region "MultiHospital"

    ''' <summary>
    ''' Get the MultiHospital that match the criteria.  Will return all MultiHospital if no criteria is specified.
    ''' </summary>
    ''' <param name="_Criteria">The criteria to use to filter the MultiHospital.</param>
    ''' <returns>Returns an IEnumerable of type MultiHospital with the MultiHospital matching the criteria.</returns>
    ''' <remarks>This is the strongly-typed version of the function.  The function that returns a datatable will call this function 
    ''' and then create a datatable from the results returned from this function.</remarks>
    Public Function GetMultiHospital(ByVal _Criteria As Core.Criteria) As IEnumerable(Of MultiHospitalDto)

        Dim mySettings As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim _MultiHospital As New List(Of MultiHospitalDto)
        ' GetFilterConditions runs before the Try, so an exception it raises reaches the caller
        ' instead of becoming a logged Nothing.
        Dim FilterConditions As String = GetFilterConditions(_Criteria)
        Dim sSql As String = ""

        Try
            myConnection.ConnectionString = mySettings.GetConnectionString
            myConnection.Open()

            Command.Connection = myConnection

            ' The column order here must match the ordinal reads below, because reordering the
            ' SELECT without changing the GetString and GetDateTime indexes would assign the wrong
            ' fields or throw a cast error.
            sSql = " SELECT  MH_CODE as MH_Code, MHC_DESC as MultiHospitalName, MHC_ALIAS as MultiHospitalAlias, " _
                    & "  MHC_ADD1 as MultiAddress1, MHC_ADD2 as MultiAddress2, MHC_ADD3 as MultiAddress3, " _
                    & " MHC_ADD4 as MultiAddress4,  MHC_PHONE as MultiPhone, MHC_EMAIL as MultiEmail, " _
                    & " MHC_STATICIP as MultiStaticIP, MHC_COLOUR as MultiColour, " _
                    & " LAST_EDDATE as EditDate, MHC_STATUS as Active " _
                    & " FROM MULTIHOSPITAL"

            If FilterConditions.Length > 0 Then
                sSql += " where " & FilterConditions
            End If

            Command.CommandText = sSql

            Using myReader As OleDb.OleDbDataReader = Command.ExecuteReader()

                While myReader.Read()

                    Dim _MultiHospitalDto As New MultiHospitalDto
                    ' GetString throws on a database null, so a hospital with any empty column
                    ' sends the whole call into the Catch, which returns Nothing rather than a
                    ' partial list.
                    _MultiHospitalDto.MH_Code = myReader.GetString(0)
                    _MultiHospitalDto.MultiHospitalName = myReader.GetString(1)
                    _MultiHospitalDto.MultiHospitalAlias = myReader.GetString(2)
                    _MultiHospitalDto.MultiAddress1 = myReader.GetString(3)
                    _MultiHospitalDto.MultiAddress2 = myReader.GetString(4)
                    _MultiHospitalDto.MultiAddress3 = myReader.GetString(5)
                    _MultiHospitalDto.MultiAddress4 = myReader.GetString(6)
                    _MultiHospitalDto.MultiPhone = myReader.GetString(7)
                    _MultiHospitalDto.MultiEmail = myReader.GetString(8)
                    _MultiHospitalDto.MultiStaticIP = myReader.GetString(9)
                    _MultiHospitalDto.MultiColour = myReader.GetString(10)
                    _MultiHospitalDto.EditDate = myReader.GetDateTime(11)
                    ' Only the exact status 'Y' counts as active; 'N', 'y' or any other text gives
                    ' False.
                    _MultiHospitalDto.Active = myReader.GetString(12) = "Y"

                    _MultiHospital.Add(_MultiHospitalDto)

                End While

            End Using
            myConnection.Close()

            Return _MultiHospital

        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            Command.Dispose()
            myConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Without criteria, GetDatatable receives an empty filter and returns every hospital row.
    ''' </summary>
    Public Function GetMultiHospitalAsDt() As DataTable
        Return GetDatatable()
    End Function

    ''' <summary>
    ''' Runs its own query through GetDatatable rather than converting GetMultiHospital's list, so
    ''' the table carries extra columns such as the GST flags, fax and web address.
    ''' </summary>
    Public Function GetMultiHospitalAsDt(ByVal _Criteria As Core.Criteria) As DataTable
        Dim FilterConditions As String = GetFilterConditions(_Criteria)
        Return GetDatatable(FilterConditions)
    End Function

    ''' <summary>
    ''' Concatenates one clause per criteria item in order, each followed by that item's link
    ''' operator, and an empty criteria list yields an empty string and therefore no WHERE clause.
    ''' For example, (MH_Code, =, "A1", AND) followed by (Active, =, "Y", empty) gives MH_CODE =
    ''' 'A1' AND MHC_STATUS = 'Y' .
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Core.Criteria) As String

        Dim FilterConditions As String = ""
        Dim mClause As String = ""

        For Each _Criteriaitem As CriteriaItem In _Criteria.GetCriteria
            Select Case _Criteriaitem.Field
                Case "MH_Code"
                    mClause = "MH_CODE"
                Case "MultiHospitalName"
                    mClause = "MHC_DESC"
                Case "MultiHospitalAlias"
                    mClause = "MHC_ALIAS"
                Case "MultiAddress1"
                    mClause = "MHC_ADD1"
                Case "MultiAddress2"
                    mClause = "MHC_ADD2"
                Case "MultiAddress3"
                    mClause = "MHC_ADD3"
                Case "MultiAddress4"
                    mClause = "MHC_ADD4"
                Case "MultiPhone"
                    mClause = "MHC_PHONE"
                Case "MultiStaticIP"
                    mClause = "MHC_STATICIP"
                Case "MultiEmail"
                    mClause = "MHC_EMAIL"
                Case "MultiColour"
                    mClause = "MHC_COLOUR"
                Case "EditDate"
                    mClause = "LAST_EDDATE"
                Case "Active"
                    mClause = "MHC_STATUS"
                ' The stored comma-separated location text is upper-cased before comparison, so
                ' the supplied value has to be upper case to match.
                Case "Location"                                      ''Added for Location based Hospital
                    mClause = "UPPER(MHC_LOCATIONS)"
            End Select

            ' The operator text goes into the SQL exactly as given, so it must be a valid Oracle
            ' operator such as =, <> or LIKE.
            Select Case _Criteriaitem.Operators.ToUpper

                Case "LIKE"
                    ' A LIKE criterion becomes a substring search, so the value ab becomes LIKE
                    ' '%ab%', with any embedded single quotes doubled.
                    mClause = mClause & " " & _Criteriaitem.Operators & " '%" & Replace(CStr(_Criteriaitem.FieldValue), "'", "''") & "%'"
                Case Else
                    Select Case _Criteriaitem.FieldValue.GetType.ToString
                        Case "System.String"
                            ' String values are quoted with their inner quotes doubled, while the
                            ' numeric types below are written unquoted.
                            mClause = mClause & " " & _Criteriaitem.Operators & " '" & Replace(CStr(_Criteriaitem.FieldValue), "'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            mClause = mClause & " " & _Criteriaitem.Operators & " " & _Criteriaitem.FieldValue & ""
                        Case "System.Datetime"
                            mClause = mClause & " " & _Criteriaitem.Operators & " " & _Criteriaitem.FieldValue & ""
                    End Select

            End Select

            ' Resetting the clause after it is appended lets the next item start from an empty
            ' string.
            If mClause.Length > 0 Then
                FilterConditions += mClause & " " & _Criteriaitem.LinkOperators
                mClause = ""
            End If

        Next

        Return FilterConditions

    End Function

#End Region

#End Region

#Region " Private Helper Functions and Subroutines "

    ''' <summary>
    ''' Shared by both GetMultiHospitalAsDt overloads. The caller's filter is appended after WHERE
    ''' unchanged, and the flag columns are wrapped in NVL with 'N' so that a null flag reads as
    ''' off.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim mySettings As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim allAccountContainer As New List(Of UserGroupDto)
        Dim _dt As DataTable
        Dim sSql As String = ""
        Try
            _dt = New DataTable
            myConnection.ConnectionString = mySettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection
            sSql = " SELECT  MH_CODE as MH_Code, MHC_DESC as MultiHospitalName, MHC_ALIAS as MultiHospitalAlias, " _
                     & "  MHC_ADD1 as MultiAddress1, MHC_ADD2 as MultiAddress2, MHC_ADD3 as MultiAddress3, " _
                     & " MHC_ADD4 as MultiAddress4,nvl(MHC_GSTIN,'') MHC_GSTIN,  MHC_PHONE as MultiPhone, MHC_EMAIL as MultiEmail, " _
                    & " MHC_STATICIP as MultiStaticIP, MHC_COLOUR as MultiColour, MHC_FAX as MultiFax, " _
                    & " LAST_EDDATE as EditDate,MHC_WEB as MultiWeb, MHC_STATUS as Active,nvl(MULTIHOSPITAL.MHC_GST,'N') MHC_GST,nvl(MULTIHOSPITAL.MHC_TAXONNET,'N') MHC_TAXONNET, " _
                    & " nvl(MHC_USERCASHSHIFT,'N') MHC_USERCASHSHIFT,nvl(MHC_REFDRFREETEXT,'N') MHC_REFDRFREETEXT,nvl(MHC_DIGITALBILL,'N') MHC_DIGITALBILL,MHC_HOSPANNUMBER FROM MULTIHOSPITAL"

            If sFilterConditions.Length > 0 Then
                sSql += " where " & sFilterConditions
            End If
            Command.CommandText = sSql
            ' DataTable.Load takes its column names from the aliases, so callers read fields such
            ' as MultiHospitalName and Active, where Active holds the raw status text rather than
            ' a Boolean.
            Using myReader As OleDb.OleDbDataReader = Command.ExecuteReader()
                _dt.Load(myReader)
            End Using
            myConnection.Close()
            Return _dt
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function
#End Region

#Region "GetLocation"
    ''' <summary>
    ''' Splits each hospital's comma-separated MHC_LOCATIONS into one row per entry, trims and
    ''' upper-cases each entry, and keeps distinct values from hospitals whose status is 'Y'; a null
    ''' status counts as inactive.
    ''' </summary>
    Public Function GetLocation(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim mySettings As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim allAccountContainer As New List(Of UserGroupDto)
        Dim _dt As DataTable
        Dim sSql As String = ""
        Try
            _dt = New DataTable
            myConnection.ConnectionString = mySettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection
            sSql = "SELECT distinct upper(Location) Location "
            sSql += "FROM "
            sSql += "  (SELECT trim(regexp_substr(t.MHC_LOCATIONS, '[^,]+', 1, lines.column_value)) Location, "
            sSql += "    t.MHC_STATUS "
            sSql += "  FROM MULTIHOSPITAL t, "
            sSql += "    TABLE (CAST (MULTISET "
            sSql += "    (SELECT LEVEL "
            sSql += "    FROM dual "
            ' The hierarchical query generates levels 1 up to the number of commas plus one. For
            ' example, 'Chennai, Madurai' has one comma, giving levels 1 and 2, and regexp_substr
            ' picks the nth run without commas, yielding CHENNAI and MADURAI after trim and upper.
            sSql += "      CONNECT BY instr(t.MHC_LOCATIONS, ',', 1, LEVEL - 1) > 0 "
            sSql += "    ) AS sys.odciNumberList ) ) lines "
            sSql += "  ) "
            ' Doubled or trailing commas produce extra levels for which regexp_substr finds
            ' nothing; those null locations are dropped here.
            sSql += "WHERE Location         IS NOT NULL "
            sSql += "AND NVL(MHC_STATUS,'N') ='Y'"
            Command.CommandText = sSql
            Using myReader As OleDb.OleDbDataReader = Command.ExecuteReader()
                _dt.Load(myReader)
            End Using
            myConnection.Close()
            Return _dt
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function
#End Region

End Class
