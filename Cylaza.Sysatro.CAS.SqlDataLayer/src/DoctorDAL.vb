' Reads and writes DOCTOR rows over OLE DB, mapping them to and from CAS.Core.DoctorDto. Each
' method builds its own connection from AppSettings.GetConnectionString, closes it on success and
' disposes command and connection in Finally, so no connection is shared between calls. Writes
' bind values to positional ? placeholders. The reader turns NULL text into empty strings and
' leaves an unset date at its default; the write paths detect that default by Ticks = 0 and send
' it back as DBNull. Failures are logged through AppSettings.SaveTextToFile with the current
' request URL and rethrown, wrapped with a user-facing message.
Imports System.Data.OleDb
Imports System.Globalization

Partial Public Class DoctorDAL

    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser() inside CreateDoctor after the connection opens. It is
    ''' instance state, so it holds whatever the most recent CreateDoctor call on this instance
    ''' read.
    ''' </summary>
    Private sClinicalUser As String

#Region "Create Doctor"
    ''' <summary>
    ''' Inserts docDto as a new DOCTOR row and returns the same object with DoCode filled from the
    ''' generated identity. DOD_EDDATE comes from the server clock, not from the DTO. The ELog
    ''' fields are not inserted, so a new doctor gets them only through UpdateDoctor. A duplicate
    ''' name or alias is reported through the constraint-name checks in the Catch block.
    ''' </summary>
    Public Function CreateDoctor(ByVal docDto As CAS.Core.DoctorDto) As CAS.Core.DoctorDto

        Dim appSettings As New AppSettings
        Dim dataConnection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim query As String = ""

        Try
            dataConnection.ConnectionString = appSettings.GetConnectionString

            dataConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            command.Connection = dataConnection

            ' The column list and the VALUES list must stay in the same order as the AddWithValue
            ' calls below. The fifteen columns get fourteen ? markers because DOD_EDDATE is filled
            ' by Getdate() and takes no parameter.
            query = "INSERT INTO DOCTOR"
            query = query & " (DOC_NAME, DOC_ALIAS, SP_CODE, DOC_QUAL, DOC_CADD1, DOC_CADD2, DOC_CADD3, DOC_CADD4, DOC_PHONE, "
            query = query & " DOC_MOBILE, DOC_REGNO, DOD_REGDT, DOC_STATUS, DOD_EDDATE, US_CODE) "
            query = query & " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, "
            query = query & " ?, ?, ?, ?, Getdate(), ?) "
            command.CommandText = query

            ' OLE DB binds parameters by position, not by name, so the @ names are labels only and
            ' the order of these calls must match the ? markers. AddWithValue takes its second
            ' argument, here a SqlDbType member, as the initial value. The chained .Value
            ' assignment then replaces it with the DTO value, so the parameter type follows that
            ' value.
            command.Parameters.AddWithValue("@DOC_NAME", SqlDbType.VarChar).Value = docDto.DocName
            command.Parameters.AddWithValue("@DOC_ALIAS", SqlDbType.VarChar).Value = docDto.DocShortName
            command.Parameters.AddWithValue("@SP_CODE", SqlDbType.Int).Value = docDto.SpCode
            command.Parameters.AddWithValue("@DOC_QUAL", SqlDbType.VarChar).Value = docDto.DocQualification

            command.Parameters.AddWithValue("@DOC_CADD1", SqlDbType.VarChar).Value = docDto.DocAddress1
            command.Parameters.AddWithValue("@DOC_CADD2", SqlDbType.VarChar).Value = docDto.DocAddress2
            command.Parameters.AddWithValue("@DOC_CADD3", SqlDbType.VarChar).Value = docDto.DocAddress3
            command.Parameters.AddWithValue("@DOC_CADD4", SqlDbType.VarChar).Value = docDto.DocAddress4

            command.Parameters.AddWithValue("@DOC_PHONE", SqlDbType.VarChar).Value = docDto.DocPhone
            command.Parameters.AddWithValue("@DOC_MOBILE", SqlDbType.VarChar).Value = docDto.DocMobile
            command.Parameters.AddWithValue("@DOC_REGNO", SqlDbType.VarChar).Value = docDto.DocRegNo
            ' A DocRegDate left at its default (zero ticks) means no registration date and is
            ' stored as NULL. Any other value is sent as yyyy/MM/dd text built with the invariant
            ' culture, so the time of day is dropped and the separator is a slash whatever the
            ' server locale.
            If docDto.DocRegDate.Ticks = 0 Then
                command.Parameters.AddWithValue("@DOD_REGDT", SqlDbType.DateTime).Value = DBNull.Value
            Else
                command.Parameters.AddWithValue("@DOD_REGDT", SqlDbType.DateTime).Value = docDto.DocRegDate.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
            End If
            ' DOC_STATUS stores the Active flag as Y or N. GetDoctorHaveAppCession reads Y back as
            ' True and treats a NULL status as active.
            command.Parameters.AddWithValue("@DOC_STATUS", SqlDbType.VarChar).Value = IIf(docDto.Active, "Y", "N")
            command.Parameters.AddWithValue("@US_CODE", SqlDbType.Int).Value = docDto.UserCode
            command.ExecuteNonQuery()

            ' @@IDENTITY returns the last identity value generated on this connection, so it must
            ' run on the same open connection straight after the insert. The command still carries
            ' the fourteen insert parameters, which this query does not reference.
            query = "select @@IDENTITY as LastID "
            command.CommandText = query
            ' ExecuteScalar returns an Object that is converted into DoCode on assignment. The
            ' caller's DTO is changed in place and also returned.
            docDto.DoCode = command.ExecuteScalar
            dataConnection.Close()

            Return docDto

        Catch ex As Exception
            ' The log entry reads System.Web.HttpContext.Current.Request.RawUrl, so this method
            ' expects to run inside a web request.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unique-constraint violations are recognised by the constraint name appearing in the
            ' provider's message text. UK_DOCTOR_NAME and UK_DOCTOR_ALIAS each get a specific
            ' message and every other failure gets the generic one; all three keep the original
            ' exception as InnerException.
            If ex.Message.Contains("UK_DOCTOR_NAME") Then
                Throw New Exception("Doctor Name already exists.", ex)
            ElseIf ex.Message.Contains("UK_DOCTOR_ALIAS") Then
                Throw New Exception("Short Name already exists.", ex)
            Else
                Throw New Exception("Failed to Save Doctor.", ex)
            End If
        Finally
            command.Dispose()
            dataConnection.Dispose()
        End Try
    End Function
#End Region

#Region "Delete the Doctor Details"
    ''' <summary>
    ''' Deletes the DOCTOR row whose DO_CODE equals nId. The affected-row count from ExecuteNonQuery
    ''' is ignored, so True is returned even when no row had that code. A failure never yields
    ''' False; it is logged and raised as an exception.
    ''' </summary>
    Public Function DeleteDoctor(ByVal nId As Long) As Boolean

        Dim appSettings As New AppSettings
        Dim dataConnection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim query As String = ""

        Try
            dataConnection.ConnectionString = appSettings.GetConnectionString

            dataConnection.Open()
            command.Connection = dataConnection


            query = "DELETE FROM Doctor WHERE DO_CODE ={0}"
            ' nId is a Long formatted with the invariant culture, so no group separators appear.
            ' For example, nId 42 gives DELETE FROM Doctor WHERE DO_CODE =42.
            query = String.Format(CultureInfo.InvariantCulture, query, nId)
            command.CommandText = query

            command.ExecuteNonQuery()

            dataConnection.Close()

            Return True

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Doctor.", ex)
        Finally
            command.Dispose()
            dataConnection.Dispose()
        End Try
    End Function
#End Region

#Region "Update Doctor"
    ''' <summary>
    ''' Overwrites every editable column of the row identified by docDto.DoCode and returns the same
    ''' DTO unchanged. A DoCode that matches no row updates nothing and raises no error. Unlike
    ''' CreateDoctor, the Catch block does not inspect constraint names, so a duplicate name or
    ''' alias surfaces as the generic save failure.
    ''' </summary>
    Public Function UpdateDoctor(ByVal docDto As CAS.Core.DoctorDto) As CAS.Core.DoctorDto

        Dim appSettings As New AppSettings
        Dim dataConnection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim query As String = ""

        Try
            dataConnection.ConnectionString = appSettings.GetConnectionString

            dataConnection.Open()
            command.Connection = dataConnection

            query = "UPDATE Doctor "
            query = query & "SET DOC_NAME = ? , DOC_ALIAS = ?, SP_CODE =?,"
            query = query & "DOC_QUAL = ?, DOC_CADD1 = ? , DOC_CADD2 = ?, "
            query = query & "DOC_CADD3 = ? , DOC_CADD4 = ?, DOC_PHONE = ?, "
            query = query & "DOC_MOBILE = ?, DOC_REGNO = ?, DOD_REGDT = ?, "
            query = query & "DOC_STATUS = ?, DOD_EDDATE = GETDATE(), US_CODE = ?, DOC_ELOGNAME = ?, DOC_ELOGPASSWORD=? "
            query = query & "WHERE DO_CODE=?"

            command.CommandText = query

            command.Parameters.AddWithValue("@DOC_NAME", SqlDbType.VarChar).Value = docDto.DocName
            command.Parameters.AddWithValue("@DOC_ALIAS", SqlDbType.VarChar).Value = docDto.DocShortName
            command.Parameters.AddWithValue("@SP_CODE", SqlDbType.Int).Value = docDto.SpCode
            command.Parameters.AddWithValue("@DOC_QUAL", SqlDbType.VarChar).Value = docDto.DocQualification

            command.Parameters.AddWithValue("@DOC_CADD1", SqlDbType.VarChar).Value = docDto.DocAddress1
            command.Parameters.AddWithValue("@DOC_CADD2", SqlDbType.VarChar).Value = docDto.DocAddress2
            command.Parameters.AddWithValue("@DOC_CADD3", SqlDbType.VarChar).Value = docDto.DocAddress3
            command.Parameters.AddWithValue("@DOC_CADD4", SqlDbType.VarChar).Value = docDto.DocAddress4

            command.Parameters.AddWithValue("@DOC_PHONE", SqlDbType.VarChar).Value = docDto.DocPhone
            command.Parameters.AddWithValue("@DOC_MOBILE", SqlDbType.VarChar).Value = docDto.DocMobile
            command.Parameters.AddWithValue("@DOC_REGNO", SqlDbType.VarChar).Value = docDto.DocRegNo
            If docDto.DocRegDate.Ticks = 0 Then
                command.Parameters.AddWithValue("@DOD_REGDT", SqlDbType.DateTime).Value = DBNull.Value
            Else
                command.Parameters.AddWithValue("@DOD_REGDT", SqlDbType.DateTime).Value = docDto.DocRegDate.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
            End If
            command.Parameters.AddWithValue("@DOC_STATUS", SqlDbType.VarChar).Value = IIf(docDto.Active, "Y", "N")
            command.Parameters.AddWithValue("@US_CODE", SqlDbType.Int).Value = docDto.UserCode

            ' The ELog name and password fill the fifteenth and sixteenth ? positions, right after
            ' US_CODE, matching the order of the SET clause.
            command.Parameters.AddWithValue("@DOC_ELOGNAME", SqlDbType.Int).Value = docDto.DocELogName
            command.Parameters.AddWithValue("@DOC_ELOGPASSWORD", SqlDbType.Int).Value = docDto.DocELogPassword

            ' Bound last because the WHERE DO_CODE=? marker follows all the SET markers. Moving
            ' this call would shift every positional binding.
            command.Parameters.AddWithValue("@DO_CODE", SqlDbType.Int).Value = docDto.DoCode

            command.ExecuteNonQuery()


            dataConnection.Close()

            Return docDto

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to save Doctor.", ex)
        Finally
            command.Dispose()
            dataConnection.Dispose()
        End Try
    End Function
#End Region

#Region "GetDoctorHaveAppCession"
    ''' <summary>
    ''' Returns doctors with their speciality description and department code, ordered by name. An
    ''' empty sDoctors returns every doctor. Otherwise only doctors are returned whose code is in
    ''' the comma-separated list and who have a DOCSESSION row joined to a Csession. A Nothing
    ''' sDoctors fails on .Length and comes back as the wrapped exception. When no rows match, the
    ''' result is an empty list, not Nothing.
    ''' </summary>
    Public Function GetDoctorHaveAppCession(sDoctors As String) As IEnumerable(Of CAS.Core.DoctorDto)

        Dim oAppSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim doctors As New List(Of CAS.Core.DoctorDto)
        Dim sQuery As String = ""

        Try
            dbConnection.ConnectionString = oAppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sQuery = " SELECT A.DO_CODE, "
            sQuery = sQuery & "       A.DOC_NAME, "
            sQuery = sQuery & "       A.DOC_ALIAS, "
            sQuery = sQuery & "       A.SP_CODE, "
            sQuery = sQuery & "       NVL (A.DOC_QUAL, '') DOC_QUAL, "
            sQuery = sQuery & "       NVL (A.DOC_CADD1, '') DOC_CADD1, "
            sQuery = sQuery & "       NVL (A.DOC_CADD2, '') DOC_CADD2, "
            sQuery = sQuery & "       NVL (A.DOC_CADD3, '') DOC_CADD3, "
            sQuery = sQuery & "       NVL (A.DOC_CADD4, '') DOC_CADD4, "
            sQuery = sQuery & "       NVL (A.DOC_PHONE, '') DOC_PHONE, "
            sQuery = sQuery & "       NVL (A.DOC_MOBILE, '') DOC_MOBILE, "
            sQuery = sQuery & "       NVL (A.DOC_REGNO, '') DOC_REGNO, "
            sQuery = sQuery & "       A.DOD_REGDT, "
            sQuery = sQuery & "       A.DOC_STATUS, "
            sQuery = sQuery & "       A.DOD_EDDATE, "
            sQuery = sQuery & "       A.US_CODE, "
            sQuery = sQuery & "       NVL (B.SPC_DESC, '') SPC_DESC, "
            sQuery = sQuery & "       B.DP_CODE DepartmentCode, "
            sQuery = sQuery & "       NVL(A.DOC_ELOGNAME,'') DOC_ELOGNAME ,  "
            sQuery = sQuery & "       NVL(A.DOC_ELOGPASSWORD,'') DOC_ELOGPASSWORD "
            sQuery = sQuery & "  FROM DOCTOR A, Speciality B "
            ' The (+) makes Speciality the outer side of the join. A doctor whose SP_CODE has no
            ' Speciality row is still returned, with NULL description and department code.
            sQuery = sQuery & " WHERE A.SP_CODE = B.SP_CODE(+) "
            If sDoctors.Length > 0 Then
                ' Inside this subquery the alias B is rebound to DOCSESSION, so B.DO_CODE here is
                ' the session's doctor code, not a Speciality column.
                sQuery = sQuery & " AND A.DO_CODE IN (SELECT B.DO_CODE FROM DOCSESSION B, Csession C "
                sQuery = sQuery & "   WHERE  B.CS_CODE = C.CS_CODE "
                Dim markers As New List(Of String)
                ' Adds one ? marker and one parameter per comma-separated code. For sDoctors
                ' "12,15" the clause becomes B.DO_CODE IN (?,?) with @DO_CODE1 = "12" and
                ' @DO_CODE2 = "15". Codes are bound as untrimmed strings, so "12, 15" binds " 15".
                For Each doctorCode As String In sDoctors.Split(","c)
                    markers.Add("?")
                    dbCommand.Parameters.AddWithValue("@DO_CODE" & markers.Count, doctorCode)
                Next
                sQuery = sQuery & "         AND B.DO_CODE IN (" & String.Join(",", markers) & ")) "
            End If

            sQuery = sQuery & " order by A.DOC_NAME"

            dbCommand.CommandText = sQuery

            Using oReader As OleDbDataReader = dbCommand.ExecuteReader
                While oReader.Read

                    ' Column ordinals follow the SELECT list exactly, from 0 for DO_CODE to 19 for
                    ' DOC_ELOGPASSWORD. Adding or reordering a selected column means renumbering
                    ' these reads.
                    Dim docDto As New CAS.Core.DoctorDto
                    docDto.DoCode = oReader.GetString(0)
                    docDto.DocName = oReader.GetString(1)
                    docDto.DocShortName = oReader.GetString(2)
                    docDto.SpCode = oReader.GetString(3)
                    docDto.DocQualification = IIf(oReader.IsDBNull(4), "", oReader.GetValue(4))
                    docDto.DocAddress1 = IIf(oReader.IsDBNull(5), "", oReader.GetValue(5))
                    docDto.DocAddress2 = IIf(oReader.IsDBNull(6), "", oReader.GetValue(6))
                    docDto.DocAddress3 = IIf(oReader.IsDBNull(7), "", oReader.GetValue(7))
                    docDto.DocAddress4 = IIf(oReader.IsDBNull(8), "", oReader.GetValue(8))
                    docDto.DocPhone = IIf(oReader.IsDBNull(9), "", oReader.GetValue(9))
                    docDto.DocMobile = IIf(oReader.IsDBNull(10), "", oReader.GetValue(10))
                    docDto.DocRegNo = IIf(oReader.IsDBNull(11), "", oReader.GetValue(11))
                    ' A NULL registration date leaves DocRegDate at its default. CreateDoctor and
                    ' UpdateDoctor recognise that default by zero ticks and write it back as NULL,
                    ' so a round trip keeps the column empty.
                    If Not oReader.IsDBNull(12) Then
                        docDto.DocRegDate = oReader.GetDateTime(12)
                    End If

                    ' Only a status of exactly Y counts as active, and a NULL status is treated as
                    ' active.
                    If Not oReader.IsDBNull(13) Then
                        docDto.Active = IIf(oReader.GetString(13) = "Y", True, False)
                    Else
                        docDto.Active = True
                    End If

                    If Not oReader.IsDBNull(14) Then
                        docDto.EditDate = oReader.GetDateTime(14)
                    End If
                    docDto.UserCode = IIf(oReader.IsDBNull(15), "", oReader.GetValue(15))
                    docDto.Speciality = IIf(oReader.IsDBNull(16), "", oReader.GetValue(16))
                    If Not oReader.IsDBNull(17) Then
                        docDto.DepartmentCode = oReader.GetValue(17)
                    End If
                    docDto.DocELogName = IIf(oReader.IsDBNull(18), "", oReader.GetValue(18))
                    docDto.DocELogPassword = IIf(oReader.IsDBNull(19), "", oReader.GetValue(19))

                    doctors.Add(docDto)

                End While
            End Using

            dbConnection.Close()
            Return doctors

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetDoctorHaveAppCession Details.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
#End Region

End Class
