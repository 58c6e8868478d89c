' Loads patient records with one joined SQL query and turns each result row into a PatientDto.
' GetPatient builds the query, and GetFilterConditions supplies extra WHERE clauses from the
' caller's Criteria. The rows are read by column position, and the list is returned. AppSettings
' supplies the connection string and writes any exception to a log file.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PatientDAL

    Private sClinicalUser As String = ""


    ''' <summary>
    ''' Returns one PatientDto per matching row, or an empty list when nothing matches. If any step
    ''' throws, including opening the connection or converting a field, it logs the error and
    ''' returns Nothing, so callers must handle both results.
    ''' </summary>
    Public Function GetPatient(ByVal _Criteria As Cylaza.Sysatro.CAS.Core.Criteria) As IEnumerable(Of PatientDto)
        Dim _AppSetting As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _PatientDtoList As New List(Of PatientDto)
        ' The filter text is built before the connection opens. It is appended to the query as raw
        ' SQL text.
        Dim _FilterConditions As String = GetFilterConditions(_Criteria)
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = _AppSetting.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sQuery = " SELECT   "
            ' The scalar subquery reads HO_CODE from HOSPITAL, so every row carries the same
            ' hospital code.
            sQuery += "   A.PT_NO as PtNo, A.PTD_DATE as PtDate, (SELECT HO_CODE  FROM HOSPITAL) as HospitalCode ,A.SA_CODE as SalutationCode,    "
            sQuery += "   A.PTC_PTNAME as PtFullName, A.FIRSTNAME as PtFirstName,  A.MIDDLENAME as PtMiddleName, A.LASTNAME as PtLastName , A.PTC_SEX as PtGender, A.PTD_DOB as PtDOB,    "
            sQuery += "   A.PTC_LOADD1 as PtAddress1, A.PTC_LOADD2 as PtAddress2, A.PTC_LOADD3 as PtAddress3, A.PTC_LOADD4 as PtAddress4, A.PTC_LOPIN as PtPinCode,      "
            sQuery += "   A.PTC_LOPHONE as PtPhone, A.PTC_MOBILE as PtMobile, A.PTC_EMAIL as PtEmail, A.PTC_SERVNO as PtServiceNo,   "
            sQuery += "   A.PTC_CIVILCARDNO as PtCivilCardNo, A.PTC_PATIENTIMAGENAME as PtPhoto,  A.PTD_EDDATE as EditDate, A.PTC_NATIONALITY as PtNationality, "
            ' The order of the select list sets the ordinals 0 to 33 that the reader loop uses. A
            ' column added or moved here must be matched there. Columns 23 to 27 are descriptions
            ' from the lookup tables, not codes.
            sQuery += "   B.IS_DESC SourceOfInformation, C.OCC_DESC Occupation, ptc_relation NextOfKin, D.REC_DESC KinRelation, E.DOC_NAME LastVisitedDoctor, "
            ' NVL turns a missing alert flag into 'N'. Column 31 (PT_CODE) fills PatientType, 32
            ' is the renewal date, and 33 is the scheme code.
            sQuery += "   NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks, PTC_EMPID ptEmployeeID, A.PT_CODE,A.PTD_RENW,A.SC_CODE  "
            sQuery += "   FROM PATIENT A, introductionsource B, occupation C, relation D, doctor E "
            ' The (+) marks are Oracle outer joins. A patient with no matching introduction
            ' source, occupation, relation or doctor row is still returned, with nulls in those
            ' description columns.
            sQuery += "         where a.is_code= B.IS_CODE(+)  and A.OC_CODE=C.OC_CODE(+)  "
            sQuery += "         and A.re_code = D.RE_CODE(+) and A.PTC_LADOCODE = E.DO_CODE(+) "
            ' With no filter, the query returns every patient. Otherwise the conditions are joined
            ' to the fixed join clauses with AND.
            If _FilterConditions.Length > 0 Then
                sQuery &= " and " & _FilterConditions
            End If
            cmd.CommandText = sQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                While dr.Read
                    Dim _PatientDto As New PatientDto

                    ' Columns 0 to 4 are read with typed getters and no DBNull check. A null there
                    ' throws, and the method then returns Nothing through the catch block.
                    _PatientDto.PtNo = dr.GetString(0)
                    _PatientDto.PtDate = dr.GetDateTime(1)
                    _PatientDto.HospitalCode = dr.GetString(2)
                    _PatientDto.SalutationCode = dr.GetString(3)
                    _PatientDto.PtFullName = dr.GetString(4)
                    _PatientDto.PtFirstName = IIf(dr.IsDBNull(5), "", dr.GetValue(5))
                    _PatientDto.PtMiddleName = IIf(dr.IsDBNull(6), "", dr.GetValue(6))
                    _PatientDto.PtLastName = IIf(dr.IsDBNull(7), "", dr.GetValue(7))
                    ' A null gender becomes "M". Null dates at 49, 61 and 72 become 1 January
                    ' 1900, so callers can test for that date.
                    _PatientDto.PtGender = IIf(dr.IsDBNull(8), "M", dr.GetValue(8))
                    _PatientDto.PtDOB = IIf(dr.IsDBNull(9), New Date(1900, 1, 1), dr.GetValue(9))
                    _PatientDto.PtAddress1 = IIf(dr.IsDBNull(10), "", dr.GetValue(10))
                    _PatientDto.PtAddress2 = IIf(dr.IsDBNull(11), "", dr.GetValue(11))
                    _PatientDto.PtAddress3 = IIf(dr.IsDBNull(12), "", dr.GetValue(12))
                    _PatientDto.PtAddress4 = IIf(dr.IsDBNull(13), "", dr.GetValue(13))
                    _PatientDto.PtPinCode = IIf(dr.IsDBNull(14), "", dr.GetValue(14))
                    _PatientDto.PtPhone = IIf(dr.IsDBNull(15), "", dr.GetValue(15))
                    _PatientDto.PtMobile = IIf(dr.IsDBNull(16), "", dr.GetValue(16))
                    _PatientDto.PtEmail = IIf(dr.IsDBNull(17), "", dr.GetValue(17))
                    _PatientDto.PtServiceNo = IIf(dr.IsDBNull(18), "", dr.GetValue(18))
                    _PatientDto.PtCivilCardNo = IIf(dr.IsDBNull(19), "", dr.GetValue(19))
                    _PatientDto.PtPhoto = IIf(dr.IsDBNull(20), "", dr.GetValue(20))
                    _PatientDto.EditDate = IIf(dr.IsDBNull(21), New Date(1900, 1, 1), dr.GetValue(21))
                    _PatientDto.PtNationality = IIf(dr.IsDBNull(22), "", dr.GetValue(22))
                    _PatientDto.SourceInfoCode = IIf(dr.IsDBNull(23), "", dr.GetValue(23))
                    _PatientDto.Occupation = IIf(dr.IsDBNull(24), "", dr.GetValue(24))
                    _PatientDto.NextOfKin = IIf(dr.IsDBNull(25), "", dr.GetValue(25))
                    _PatientDto.KinRelation = IIf(dr.IsDBNull(26), "", dr.GetValue(26))
                    _PatientDto.LastVisitedDoctor = IIf(dr.IsDBNull(27), "", dr.GetValue(27))
                    _PatientDto.PtAlert = IIf(dr.IsDBNull(28), "", dr.GetValue(28))
                    _PatientDto.PtAlertRemarks = IIf(dr.IsDBNull(29), "", dr.GetValue(29))
                    _PatientDto.PtEmployeeID = IIf(dr.IsDBNull(30), "", dr.GetValue(30))
                    _PatientDto.PatientType = IIf(dr.IsDBNull(31), "", dr.GetValue(31))
                    ' If, unlike IIf, evaluates only the chosen branch, so GetValue runs only when
                    ' the field is not null.
                    _PatientDto.PtdRenewDate = If(dr.IsDBNull(32), CDate(New Date(1900, 1, 1)), (dr.GetValue(32)))
                    _PatientDto.SchemeCode = If(dr.IsDBNull(33), "", dr.GetValue(33))

                    _PatientDtoList.Add(_PatientDto)
                End While
            End Using
            cn.Close()
            Return _PatientDtoList
        Catch ex As Exception
            ' The log entry includes the current web request's RawUrl, so this relies on an HTTP
            ' context being present.
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block runs after either Return, so the command and the connection are
            ' disposed on success and on failure.
            cmd.Dispose()
            cn.Dispose()

        End Try

    End Function

End Class
