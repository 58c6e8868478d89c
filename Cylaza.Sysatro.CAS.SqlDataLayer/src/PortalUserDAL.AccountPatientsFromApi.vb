' Data access for portal accounts, the patients linked to them and the hospitals shown in the
' patient portal, using Oracle SQL (NVL, SYSDATE, TO_DATE, the (+) outer join) over OleDb. Each
' public method opens its own connection from AppSettings.GetConnectionString and works inside one
' transaction. The two add methods lock PORTALPATIENTS, take the account's highest member serial
' plus one, insert with that number and return it. On an exception, a method rolls back, logs
' through SaveTextToFile and returns False or Nothing rather than throwing. GetMultiHospitalAsDt
' passes Criteria through GetFilterConditions, which checks operators with CheckedOperator, and
' hands the resulting WHERE text to GetDatatable.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PortalUserDAL


    ''' <summary>
    ''' Inserts a new patient with full details under account PunSlno. On success it returns the new
    ''' member serial as a String, and on failure it returns Boolean False, so callers must check
    ''' the runtime type of the Object they receive.
    ''' </summary>
    Public Function AddNewPatientToAccountFromAPI(PatDto As PortalNewPatientDTO) As Object
        Dim appSettings As New AppSettings
        Dim trn As OleDbTransaction
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dbFunctions As New ClassDbFunctions
        Dim patientNo As String = ""
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            ' The exclusive lock lasts until commit or rollback. Two concurrent adds for the same
            ' account therefore cannot both read the same MAX and insert the same member number.
            cmd.CommandText = " LOCK TABLE PORTALPATIENTS IN EXCLUSIVE MODE "
            cmd.ExecuteNonQuery()

            With PatDto

                ' NVL turns an account with no rows into 0+1 = 1, and members 1, 2 and 5 give 6.
                ' TO_NUMBER makes the MAX numeric, so '10' ranks above '9'.
                sql = " SELECT (NVL(MAX(TO_NUMBER(PPN_MEMBERSLNO)),0)+1) NEXT_MEMBERSLNO FROM PORTALPATIENTS WHERE PUN_SLNO=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", .PunSlno)
                cmd.CommandText = sql
                ' ExecuteScalar's numeric result is converted implicitly to String. Parameters are
                ' cleared afterwards so the insert's positional placeholders start from an empty
                ' list.
                patientNo = cmd.ExecuteScalar()
                cmd.Parameters.Clear()


                sql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, "
                sql = sql & "                            PPN_ACTIVE, "
                sql = sql & "                            PPN_ADDDATE, "
                sql = sql & "                            PPC_REGMODE, "
                sql = sql & "                            PPN_MEMBERSLNO, "
                sql = sql & "                            SA_CODE, "
                sql = sql & "                            PTC_NAME, "
                sql = sql & "                            PTD_DOB, "
                sql = sql & "                            PTC_SEX, "
                sql = sql & "                            PTC_LOPHONE, "
                sql = sql & "                            PTC_MOBILE, "
                sql = sql & "                            PTC_EMAIL, "
                sql = sql & "                            PTC_ADD1, "
                sql = sql & "                            PTC_LOADD2, "
                sql = sql & "                            PTC_LOADD3, "
                sql = sql & "                            PTC_LOADD4, "
                sql = sql & "                            PTC_LOPIN, "
                sql = sql & "                            RG_CODE, "
                sql = sql & "                            NC_CODE) "
                ' OleDb placeholders are positional. The fourteen AddWithValue calls below must
                ' follow the order of the '?' columns: PUN_SLNO, SA_CODE, PTC_NAME, PTC_SEX, the
                ' phone, mobile and email fields, the four address lines, PTC_LOPIN, RG_CODE and
                ' NC_CODE. The literals 1, SYSDATE and 'W', the member number and the date of
                ' birth sit in the text and take no slot.
                sql = sql & "     VALUES (?, "
                sql = sql & "             1, "
                sql = sql & "             SYSDATE, "
                sql = sql & "             'W', "
                ' The member number is spliced into the text as a literal. Its value comes from
                ' the MAX query above, not from caller input.
                sql = sql & "             " & patientNo & ", "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                ' The format passed to GetDateString and the mask given to TO_DATE are the same
                ' dd/MM/yyyy pattern and have to stay identical for Oracle to read the date back
                ' correctly.
                sql = sql & "             TO_DATE('" & New ClassDbFunctions().GetDateString(.Dob, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?, "
                sql = sql & "             ?) "
                cmd.Parameters.AddWithValue("?", .PunSlno)
                ' Optional fields that are Nothing are sent as empty strings.
                cmd.Parameters.AddWithValue("?", If(.Salutation, ""))
                cmd.Parameters.AddWithValue("?", If(.PtName, ""))
                ' Only the first character of Gender is stored, so "Male" becomes "M". Gender has
                ' no null guard: Nothing or an empty string throws, and the method ends in the
                ' Catch block and returns False.
                cmd.Parameters.AddWithValue("?", .Gender.Substring(0, 1))
                cmd.Parameters.AddWithValue("?", If(.Phone, ""))
                cmd.Parameters.AddWithValue("?", If(.Mobile, ""))
                cmd.Parameters.AddWithValue("?", If(.Email, ""))
                cmd.Parameters.AddWithValue("?", If(.Loadd1, ""))
                cmd.Parameters.AddWithValue("?", If(.Loadd2, ""))
                cmd.Parameters.AddWithValue("?", If(.Loadd3, ""))
                cmd.Parameters.AddWithValue("?", If(.Loadd4, ""))
                cmd.Parameters.AddWithValue("?", If(.LoPin, ""))
                ' City is written to RG_CODE and Nationality to NC_CODE.
                cmd.Parameters.AddWithValue("?", If(.City, ""))
                cmd.Parameters.AddWithValue("?", If(.Nationality, ""))
            End With

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The commit also releases the table lock taken above.
            trn.Commit()
            cn.Close()
            Return patientNo

        Catch ex As Exception
            ' Rollback undoes any partial insert and frees the lock. The log line reads
            ' HttpContext.Current.Request.RawUrl, so it relies on being called during an HTTP
            ' request.
            If trn IsNot Nothing Then trn.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , Exception: " & ex.Message _
                                 & " " + "Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                                 & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Deletes the PORTALUSER row only when no PORTALPATIENTS rows reference the account. It
    ''' returns True only when the delete removed at least one row. It returns False when patients
    ''' are still linked, when no user row exists, or on error.
    ''' </summary>
    Public Function RemovePortalUser(PunCode) As Object
        Dim appSettings As New AppSettings
        Dim trn As OleDbTransaction
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dbFunctions As New ClassDbFunctions
        Dim FRes As String = ""

        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn

            'check if patient is already Exist
            sql = "SELECT COUNT(*) FROM PORTALPATIENTS WHERE PUN_SLNO=" & CInt(PunCode.ToString().Trim)
            cmd.CommandText = sql
            Dim tmpRes As Object = cmd.ExecuteScalar
            Dim cRes As Integer = 0
            ' The COUNT(*) result is compared to 0 through late binding. Any linked patient leaves
            ' cRes at 0.
            If tmpRes = 0 Then
                sql = "DELETE FROM PORTALUSER WHERE PUN_SLNO=" & CInt(PunCode.ToString().Trim)
                cmd.CommandText = sql
                cRes = cmd.ExecuteNonQuery()
            End If
            ' The commit runs even when nothing was deleted, and cRes alone decides the return
            ' value.
            trn.Commit()
            If cRes >= 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            If trn IsNot Nothing Then trn.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , Exception: " & ex.Message _
                                 & " " + "Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                                 & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Links an existing patient number (SubPatientNo, stored as PT_NO) to account PunCode under
    ''' the next member serial. The same insert is then repeated against the "ConnString" database
    ''' when that differs from the main one. It returns the member number, or False on error.
    ''' </summary>
    Public Function AddPatientToAccountFromAPI(ByVal _portalUserDto As PortalUserDto) As Object
        Dim appsettings As New AppSettings
        Dim trn As OleDbTransaction
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dbFunctions As New ClassDbFunctions
        Dim FRes As Object

        Try


            cn.ConnectionString = appsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandText = " LOCK TABLE PORTALPATIENTS IN EXCLUSIVE MODE "
            cmd.ExecuteNonQuery()

            sql = " SELECT (NVL(MAX(TO_NUMBER(PPN_MEMBERSLNO)),0)+1) NEXT_MEMBERSLNO FROM PORTALPATIENTS WHERE PUN_SLNO=?"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
            cmd.CommandText = sql
            ' patientNo is spliced into both inserts. Both databases therefore get the member
            ' number computed from the first database only.
            Dim patientNo As Object = cmd.ExecuteScalar()


            sql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO) "
            sql &= "VALUES (?,?,1,SYSDATE,'W',NULL," & patientNo & ") "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
            cmd.Parameters.AddWithValue("?", If(_portalUserDto.SubPatientNo, ""))

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The first database is committed and closed before the second one is touched. If the
            ' second insert fails, trn by then refers to the second transaction, so only that one
            ' rolls back, the first row remains, and the method still returns False.
            trn.Commit()
            cn.Close()


            ' RemoteConString starts empty, so the check below always passes and the value always
            ' comes from the "ConnString" application setting.
            Dim RemoteConString As String = ""

            If RemoteConString.Trim.Length = 0 Then
                RemoteConString = System.Configuration.ConfigurationManager.AppSettings("ConnString").ToString
            End If

            ' When the configured string equals the main connection string, the second insert is
            ' skipped, so the same database never gets the row twice.
            If appsettings.GetConnectionString.Equals(RemoteConString) = False Then

                ' The closed connection is reused with a new connection string. The command is
                ' rebound to it, and its parameters are cleared and added again below.
                cn.ConnectionString = RemoteConString

                cn.Open()
                cmd.Connection = cn
                trn = cn.BeginTransaction
                cmd.Transaction = trn

                sql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO) "
                sql &= "VALUES (?,?,1,SYSDATE,'W',NULL," & patientNo & ") "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
                cmd.Parameters.AddWithValue("?", If(_portalUserDto.SubPatientNo, ""))

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                trn.Commit()
                cn.Close()

            End If

            FRes = patientNo

        Catch ex As Exception
            If trn IsNot Nothing Then trn.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , Exception: " & ex.Message _
                                 & " " + "Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                                 & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            FRes = False

        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try

        Return FRes
    End Function

    ''' <summary>
    ''' Reads DOC_ENABLEWEBAPP for one doctor at one hospital, with NVL turning a null flag into
    ''' 'N'. When no row matches, ExecuteScalar yields Nothing, and an error also returns Nothing.
    ''' The transaction is only read under and is never committed; it ends when the connection is
    ''' disposed.
    ''' </summary>
    Public Function GetWebAppointmentEnabled(ByVal DoCode As String, ByVal Hospital As String) As String
        Dim appsettings As New AppSettings
        Dim trn As OleDbTransaction
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dbFunctions As New ClassDbFunctions
        Dim FRes As String

        Dim patientNo As String = ""

        Try


            cn.ConnectionString = appsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn


            sql = "SELECT NVL(DOC_ENABLEWEBAPP,'N') DOC_ENABLEWEBAPP FROM DOCTOR_MULTI WHERE DO_CODE=? AND MH_CODE=?"
            cmd.Parameters.AddWithValue("?", DoCode.ToString)
            cmd.Parameters.AddWithValue("?", Hospital.ToString)
            cmd.CommandText = sql
            Dim Result1 As Object = cmd.ExecuteScalar
            FRes = Result1
        Catch ex As Exception
            If trn IsNot Nothing Then trn.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , Exception: " & ex.Message _
                                 & " " + "Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                                 & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            FRes = Nothing

        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
        Return FRes
    End Function

    ''' <summary>
    ''' Sets MHC_PATPORTALVIEW for each hospital in the list, then makes the flagged hospital the
    ''' portal default, all in one transaction, so a failure rolls back every update. It returns
    ''' True or False.
    ''' </summary>
    Public Function UpdateHospitalSettings(ByVal PortalHospList As List(Of PortalHospitalSettingsDTO)) As Object
        Dim appsettings As New AppSettings
        Dim trn As OleDbTransaction
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dbFunctions As New ClassDbFunctions
        Dim FRes As Object
        Try

            cn.ConnectionString = appsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn

            ' Takes the MhCode of the first entry marked DefaultHospital "Y", so [A:N, B:Y, C:Y]
            ' gives "B". If none is marked, ElementAtOrDefault returns Nothing and ToString throws
            ' before any update runs, and the method returns False.
            Dim DefaultHospital As String = PortalHospList.Where(Function(_entity) _entity.DefaultHospital = "Y").Select(Function(_obj) _obj.MhCode).Distinct.ElementAtOrDefault(0).ToString
            For Each _portalhosp As PortalHospitalSettingsDTO In PortalHospList
                Dim t_PortalHosp As PortalHospitalSettingsDTO = _portalhosp
                With t_PortalHosp
                    ' Only hospitals in the list are updated, and any others keep their current
                    ' MHC_PATPORTALVIEW.
                    sql = "UPDATE MULTIHOSPITAL SET MHC_PATPORTALVIEW=? WHERE MH_CODE=?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(.ShowInPatientPortal, ""))
                    cmd.Parameters.AddWithValue("?", If(.MhCode, ""))
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End With
            Next

            sql = ""
            ' Every row is cleared first and then one row is set. Only the matching MH_CODE ends
            ' up 'Y', and none does if that hospital has no PORTALSETTINGS row.
            sql = "UPDATE PORTALSETTINGS SET PSC_DEFAULTHOSPITAL='N'"
            cmd.Parameters.Clear()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "UPDATE PORTALSETTINGS SET PSC_DEFAULTHOSPITAL='Y' WHERE MH_CODE=?"
            cmd.Parameters.AddWithValue("?", DefaultHospital.Trim)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            trn.Commit()
            cn.Close()
            FRes = True
        Catch ex As Exception
            If trn IsNot Nothing Then trn.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , Exception: " & ex.Message _
                                 & " " + "Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                                 & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            FRes = False

        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
        Return FRes
    End Function

    ''' <summary>
    ''' Returns the hospitals matching the criteria as a DataTable, or Nothing if the query fails.
    ''' An unsupported operator throws from GetFilterConditions, which runs outside GetDatatable's
    ''' error handling.
    ''' </summary>
    Public Function GetMultiHospitalAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim FilterConditions As String = GetFilterConditions(_Criteria)
        Return GetDatatable(FilterConditions)
    End Function

    ''' <summary>
    ''' Turns each criteria item into "COLUMN operator value link" and appends them in order. For
    ''' example, Field "MultiHospitalName", Operators "LIKE", FieldValue "St Mary's" and
    ''' LinkOperators "AND" give "MHC_DESC LIKE '%St Mary''s%' AND". The link is appended after
    ''' every condition, so the last item's LinkOperators must be empty for the clause to end
    ''' without a dangling AND or OR.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Dim FilterConditions As String = ""
        Dim FilterConditionsInner As String = ""

        For Each _item As CriteriaItem In _Criteria.GetCriteria
            Select Case _item.Field
                ' Field names are the aliases GetDatatable's SELECT produces, mapped back to real
                ' columns because Oracle's WHERE cannot refer to SELECT aliases.
                Case "MH_Code" : FilterConditionsInner = "MH_CODE"
                Case "MultiHospitalName" : FilterConditionsInner = "MHC_DESC"
                Case "MultiHospitalAlias" : FilterConditionsInner = "MHC_ALIAS"
                Case "MultiAddress1" : FilterConditionsInner = "MHC_ADD1"
                Case "MultiAddress2" : FilterConditionsInner = "MHC_ADD2"
                Case "MultiAddress3" : FilterConditionsInner = "MHC_ADD3"
                Case "MultiAddress4" : FilterConditionsInner = "MHC_ADD4"
                Case "MultiPhone" : FilterConditionsInner = "MHC_PHONE"
                Case "MultiStaticIP" : FilterConditionsInner = "MHC_STATICIP"
                Case "MultiEmail" : FilterConditionsInner = "MHC_EMAIL"
                Case "MultiColour" : FilterConditionsInner = "MHC_COLOUR"
                Case "EditDate" : FilterConditionsInner = "LAST_EDDATE"
                Case "Active" : FilterConditionsInner = "MHC_STATUS"
                Case "PortalView" : FilterConditionsInner = "MHC_PATPORTALVIEW"
            End Select

            ' Both operators are checked against fixed lists, and anything else raises
            ' ArgumentException. The link list allows an empty string.
            Dim itemOperator As String = CheckedOperator(_item.Operators, New String() {"=", "<>", "!=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"})
            Dim linkOperator As String = CheckedOperator(_item.LinkOperators, New String() {"", "AND", "OR"})

            ' Matching is case-insensitive, but the operator text is inserted as the caller wrote
            ' it, so "like" is accepted and written as "like".
            Select Case itemOperator.ToUpper
                Case "LIKE", "NOT LIKE"
                    ' LIKE and NOT LIKE always wrap the value in % wildcards, so the value matches
                    ' as a substring. Single quotes are doubled, so O'Neil becomes O''Neil.
                    FilterConditionsInner = FilterConditionsInner _
                        & " " & itemOperator & " '%" _
                        & Replace(CStr(_item.FieldValue), "'", "''") & "%'"
                Case Else
                    ' The value's runtime type decides quoting. Strings are quoted with doubled
                    ' inner quotes, and the listed numeric types are appended unquoted through
                    ' VB's string conversion.
                    Select Case _item.FieldValue.GetType.ToString
                        Case "System.String"
                            FilterConditionsInner = FilterConditionsInner _
                                & " " & itemOperator & " '" _
                                & Replace(CStr(_item.FieldValue), "'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            FilterConditionsInner = FilterConditionsInner _
                                & " " & itemOperator & " " _
                                & _item.FieldValue & ""
                        Case "System.Datetime"
                            FilterConditionsInner = FilterConditionsInner _
                                & " " & itemOperator & " " _
                                & _item.FieldValue & ""
                    End Select
            End Select

            If FilterConditionsInner.Length > 0 Then
                FilterConditions = FilterConditions & FilterConditionsInner & " " & linkOperator
                FilterConditionsInner = ""
            End If
        Next


        Return FilterConditions
    End Function

    ''' <summary>
    ''' Treats Nothing as "", trims the text and compares it in upper case against the allowed list.
    ''' It returns the trimmed text in its original case, so " and " returns "and".
    ''' </summary>
    Private Shared Function CheckedOperator(ByVal op As String, ByVal allowed As String()) As String
        Dim value As String = If(op, "").Trim
        If Array.IndexOf(allowed, value.ToUpper) < 0 Then
            Throw New ArgumentException("Unsupported operator: " & value)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Loads hospitals together with their optional portal settings. The (+) makes PORTALSETTINGS
    ''' optional, so a hospital with no settings row still appears, and NVL reports its
    ''' PSC_DEFAULTHOSPITAL, like a missing PortalView, as 'N'.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim appsettings As New AppSettings
        Dim cmd As OleDbCommand

        Dim cn As New System.Data.OleDb.OleDbConnection

        cmd = New System.Data.OleDb.OleDbCommand
        Dim _Users As New Generic.List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim ssql As String = ""

        Try
            cn.ConnectionString = appsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ssql = " SELECT  MULTIHOSPITAL.MH_CODE as MH_Code, MHC_DESC as MultiHospitalName, MHC_ALIAS as MultiHospitalAlias," & _
                   "    MHC_ADD1 as MultiAddress1, MHC_ADD2 as MultiAddress2, MHC_ADD3 as MultiAddress3, " & _
                   " MHC_ADD4 as MultiAddress4,  MHC_PHONE as MultiPhone, MHC_EMAIL as MultiEmail, " & _
                   " MHC_STATICIP as MultiStaticIP, MHC_COLOUR as MultiColour, " & _
                   " LAST_EDDATE as EditDate,MHC_WEB as MultiWeb, MHC_STATUS as Active,NVL(MHC_PATPORTALVIEW,'N') as PortalView,NVL(PSC_DEFAULTHOSPITAL,'N') PSC_DEFAULTHOSPITAL " & _
                   "  FROM MULTIHOSPITAL JOIN PORTALSETTINGS ON MULTIHOSPITAL.MH_CODE=PORTALSETTINGS.MH_CODE(+) "

            ' An empty filter adds no WHERE clause and returns every hospital.
            If sFilterConditions.Length > 0 Then
                ssql = ssql & " where " + sFilterConditions
            End If
            cmd.CommandText = ssql
            ' The Using block closes the reader before the connection is closed.
            Using dataReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dataReader)
            End Using
            cn.Close()

            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , Exception: " & ex.Message _
                                 & " " + "Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                                 & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing instead of an empty table when the query fails.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

End Class
