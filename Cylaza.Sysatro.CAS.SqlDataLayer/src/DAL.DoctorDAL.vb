' Reads doctor records from an Oracle database over OLE DB and returns them either as lists of
' DoctorDto or as a DataTable. The public query methods turn a Criteria object into a SQL WHERE
' fragment through GetFilterConditions and append it to SELECT text they build by hand. Each query
' opens its own connection from AppSettings and runs one reader. On any exception it logs the
' class, method and request URL through AppSettings.SaveTextToFile and rethrows the error wrapped.
' GetDatatable first reads a hospital-level flag, which decides whether doctors are joined to
' per-hospital tables and filtered by a hospital code taken from the argument or the session.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Text
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DoctorDAL
    ''' <summary>
    ''' Returns one DoctorDto per doctor, ordered by name. The (+) outer joins keep doctors that
    ''' have no speciality, department or salutation, and for those the NVL defaults fill the gaps.
    ''' The filter is appended after "and" because the base WHERE already holds the join conditions.
    ''' </summary>
    Public Function GetDoctor(ByVal _Criteria As Criteria) As IEnumerable(Of DoctorDto)

        Dim objAppSetting As New AppSettings
        Dim conMain As New OleDbConnection
        Dim cmConn As New OleDbCommand
        Dim ogrpsDto As New List(Of DoctorDto)
        ' This call sits outside the Try, so an exception raised while building the filter is not
        ' logged or wrapped.
        Dim sFilterConditions As String = GetFilterConditions(_Criteria)
        Dim sSqlString As String = ""

        Try

            conMain.ConnectionString = objAppSetting.GetConnectionString
            conMain.Open()

            cmConn.Connection = conMain

            sSqlString = " SELECT A.DO_CODE, "
            sSqlString += "       A.DOC_NAME, "
            sSqlString += "       A.DOC_ALIAS, "
            sSqlString += "       A.SP_CODE, "
            sSqlString += "       NVL (A.DOC_QUAL, '') DOC_QUAL, "
            sSqlString += "       NVL (A.DOC_CADD1, '') DOC_CADD1, "
            sSqlString += "       NVL (A.DOC_CADD2, '') DOC_CADD2, "
            sSqlString += "       NVL (A.DOC_CADD3, '') DOC_CADD3, "
            sSqlString += "       NVL (A.DOC_CADD4, '') DOC_CADD4, "
            sSqlString += "       NVL (A.DOC_PHONE, '') DOC_PHONE, "
            sSqlString += "       NVL (A.DOC_MOBILE, '') DOC_MOBILE, "
            sSqlString += "       NVL (A.DOC_REGNO, '') DOC_REGNO, "
            sSqlString += "       A.DOD_REGDT, "
            sSqlString += "       A.DOC_STATUS, "
            sSqlString += "       A.DOD_EDDATE, "
            sSqlString += "       A.US_CODE, "
            sSqlString += "       NVL (B.SPC_DESC, '') SPC_DESC, "
            sSqlString += "       B.DP_CODE DepartmentCode, "
            sSqlString += "       NVL(A.DOC_ELOGNAME,'') DOC_ELOGNAME ,  "
            sSqlString += "       NVL(A.DOC_ELOGPASSWORD,'') DOC_ELOGPASSWORD, "
            sSqlString += "       nvl(C.DPC_DESC,'') department,"
            sSqlString += "       nvl(C.DPC_DPTYPE,'D') DocDpType,"
            sSqlString += "       nvl(D.SAC_ALIAS,'Dr.') DocSacAlias"
            sSqlString += "  FROM DOCTOR A, Speciality B,DepartMent C,salutation D "
            sSqlString += " WHERE A.SP_CODE = B.SP_CODE(+) "
            sSqlString += " and B.DP_CODE=C.DP_CODE(+)"
            sSqlString += " AND A.SA_CODE = D.SA_CODE(+) "

            ' The fragment ends with the last criteria item's LinkOperators. That last one
            ' therefore has to be empty for the SQL to end cleanly before ORDER BY.
            If (sFilterConditions.Length > 0) Then
                sSqlString += " and " & sFilterConditions
            End If

            sSqlString += " order by A.DOC_NAME"


            cmConn.CommandText = sSqlString


            ' Ordinals follow the SELECT column order, so reordering or inserting columns shifts
            ' every mapping below. Columns 0 to 3 are read with GetString and no null check, so a
            ' NULL there throws and surfaces as "Failed to Retrieve Doctor Details."
            Using drDreader As OleDbDataReader = cmConn.ExecuteReader()
                While drDreader.Read()
                    Dim ogrpDto As New DoctorDto
                    ogrpDto.DoCode = drDreader.GetString(0)
                    ogrpDto.DocName = drDreader.GetString(1)
                    ogrpDto.DocShortName = drDreader.GetString(2)
                    ogrpDto.SpCode = drDreader.GetString(3)
                    ' Oracle treats '' as NULL, so NVL(x,'') still returns NULL. The IsDBNull
                    ' check is what actually turns a missing value into "".
                    ogrpDto.DocQualification = IIf(drDreader.IsDBNull(4), "", drDreader.GetValue(4))
                    ogrpDto.DocAddress1 = IIf(drDreader.IsDBNull(5), "", drDreader.GetValue(5))
                    ogrpDto.DocAddress2 = IIf(drDreader.IsDBNull(6), "", drDreader.GetValue(6))
                    ogrpDto.DocAddress3 = IIf(drDreader.IsDBNull(7), "", drDreader.GetValue(7))
                    ogrpDto.DocAddress4 = IIf(drDreader.IsDBNull(8), "", drDreader.GetValue(8))
                    ogrpDto.DocPhone = IIf(drDreader.IsDBNull(9), "", drDreader.GetValue(9))
                    ogrpDto.DocMobile = IIf(drDreader.IsDBNull(10), "", drDreader.GetValue(10))
                    ogrpDto.DocRegNo = IIf(drDreader.IsDBNull(11), "", drDreader.GetValue(11))
                    ' When the date is NULL, DocRegDate keeps whatever default DoctorDto gives it.
                    If (drDreader.IsDBNull(12) = False) Then ogrpDto.DocRegDate = drDreader.GetDateTime(12)
                    ' 'Y' gives Active = True and any other non-null code, such as 'N', gives
                    ' False. A NULL status counts as active.
                    If (drDreader.IsDBNull(13) = False) Then
                        ogrpDto.Active = IIf(drDreader.GetString(13) = "Y", True, False)
                    Else
                        ogrpDto.Active = True
                    End If
                    If (drDreader.IsDBNull(14) = False) Then ogrpDto.EditDate = drDreader.GetDateTime(14)
                    ogrpDto.UserCode = IIf(drDreader.IsDBNull(15), "", drDreader.GetValue(15))
                    ogrpDto.Speciality = IIf(drDreader.IsDBNull(16), "", drDreader.GetValue(16))
                    ' DepartmentCode is left unset when the doctor's speciality is missing or has
                    ' no department.
                    If (drDreader.IsDBNull(17) = False) Then ogrpDto.DepartmentCode = drDreader.GetValue(17)
                    ogrpDto.DocELogName = IIf(drDreader.IsDBNull(18), "", drDreader.GetValue(18))
                    ogrpDto.DocELogPassword = IIf(drDreader.IsDBNull(19), "", drDreader.GetValue(19))

                    ogrpDto.DepartmentName = IIf(drDreader.IsDBNull(20), "", drDreader.GetValue(20))
                    ogrpDto.DoctorDpType = IIf(drDreader.IsDBNull(21), "", drDreader.GetValue(21))
                    ogrpDto.Salutation = IIf(drDreader.IsDBNull(22), "", drDreader.GetValue(22))

                    ogrpsDto.Add(ogrpDto)
                End While
            End Using

            ' Finally disposes the command and connection in every case, including the early
            ' return here.
            conMain.Close()
            Return (ogrpsDto)
        Catch ex As Exception

            ' The log line reads HttpContext.Current.Request, so this method expects to run inside
            ' a web request.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' The original exception is kept as InnerException.
            Throw New Exception("Failed to Retrieve Doctor Details.", ex)
        Finally
            cmConn.Dispose()
            conMain.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Queries the view vw_doctor and fills only DoCode, DocName and UserCode. The filter starts
    ''' with "where" because this query has no base conditions. The "A." prefixes produced by
    ''' GetFilterConditions match the view's alias.
    ''' </summary>
    Public Function GetMRDDoctor(ByVal _Criteria As Criteria) As IEnumerable(Of DoctorDto)

        Dim objAppSetting As New AppSettings
        Dim conMain As New OleDbConnection
        Dim cmConn As New OleDbCommand
        Dim ogrpsDto As New List(Of DoctorDto)
        Dim sFilterConditions As String = GetFilterConditions(_Criteria)

        Dim sSqlString As String = ""

        Try

            conMain.ConnectionString = objAppSetting.GetConnectionString
            conMain.Open()

            cmConn.Connection = conMain

            sSqlString = " SELECT A.DO_CODE, "
            sSqlString += "       A.DOC_NAME, "
            sSqlString += "       A.DOC_STATUS, "
            sSqlString += "       A.PDD_EDITDATE, "
            sSqlString += "       A.US_CODE"
            sSqlString += "  FROM vw_doctor A "
            If (sFilterConditions.Length > 0) Then
                sSqlString += " where " & sFilterConditions
            End If

            sSqlString += " order by A.DOC_NAME"

            cmConn.CommandText = sSqlString


            Using drDreader As OleDbDataReader = cmConn.ExecuteReader()
                While drDreader.Read()
                    Dim ogrpDto As New DoctorDto
                    ogrpDto.DoCode = drDreader.GetString(0)
                    ogrpDto.DocName = drDreader.GetString(1)
                    ' DOC_STATUS and PDD_EDITDATE, at ordinals 2 and 3, are selected but not
                    ' copied into the DTO.
                    ogrpDto.UserCode = IIf(drDreader.IsDBNull(4), "", drDreader.GetValue(4))
                    ogrpsDto.Add(ogrpDto)
                End While
            End Using

            conMain.Close()
            Return (ogrpsDto)
        Catch ex As Exception

            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to Retrieve Doctor Details.", ex)
        Finally
            cmConn.Dispose()
            conMain.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' No filter and no hospital code, so in central-hospital mode the session hospital code or all
    ''' hospitals apply.
    ''' </summary>
    Public Function GetDoctorAsDt() As DataTable
        Return (GetDatatable)
    End Function

    ''' <summary>
    ''' MhCode is passed straight through to GetDatatable. When the central-hospital flag is on, it
    ''' limits the rows to that hospital.
    ''' </summary>
    Public Function GetDoctorAsDt(ByVal _Criteria As Criteria, Optional ByVal MhCode As String = "") As DataTable

        Dim sFilterConditions As String = GetFilterConditions(_Criteria)

        Return (GetDatatable(sFilterConditions, MhCode))

    End Function

    ''' <summary>
    ''' Builds a WHERE fragment by mapping each item's Field, matched case-sensitively, to a column
    ''' and then formatting the operator and value. LinkOperators is appended with no space after
    ''' it, so it must carry its own spacing. Example: {DocName, LIKE, "O'Neil", " AND "} then
    ''' {Active, "=", True, ""} gives "A.DOC_NAME LIKE '%O''Neil%'  AND A.DOC_STATUS = 'Y' ".
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String

        Dim sFilterConditions As String = ""
        Dim sCondition As String = ""

        For Each crtitem As CriteriaItem In _Criteria.GetCriteria
            Select Case crtitem.Field
                Case "DoCode"
                    sCondition = "A.DO_CODE"
                Case "DocName"
                    sCondition = "A.DOC_NAME"
                Case "DocShortName"
                    sCondition = "A.DOC_ALIAS"
                Case "SpCode"
                    sCondition = "A.SP_CODE"
                Case "DocQualification"
                    sCondition = "A.DOC_QUAL"
                Case "DocAddress1"
                    sCondition = "A.DOC_CADD1"
                Case "DocAddress2"
                    sCondition = "A.DOC_CADD2"
                Case "DocAddress3"
                    sCondition = "A.DOC_CADD3"
                Case "DocAddress4"
                    sCondition = "A.DOC_CADD4"
                Case "DocPhone"
                    sCondition = "A.DOC_PHONE"
                Case "DocMobile"
                    sCondition = "A.DOC_MOBILE"
                Case "DocRegNo"
                    sCondition = "A.DOC_REGNO"
                Case "DocRegDate"
                    sCondition = "A.DOD_REGDT"
                Case "Active"
                    sCondition = "A.DOC_STATUS"
                Case "EditDate"
                    sCondition = "A.DOD_EDDATE"
                Case "UserCode"
                    sCondition = "A.US_CODE"
                ' The column is unqualified and NVL maps NULL to 'N', so a filter value of 'N'
                ' also matches rows where the column is NULL.
                Case "DOC_NOTINAPPOIMENT"
                    sCondition = "NVL(DOC_NOTINAPPOIMENT,'N')"
                Case "DP_CODE"
                    sCondition = "d.DP_CODE"
                ' Lets callers cap the row count. For example, Operators "<=" with the Int32 value
                ' 10 becomes "ROWNUM <= 10".
                Case "ROWNUM"
                    sCondition = "ROWNUM"
            End Select

            ' The operator is matched after upper-casing and trimming, but the caller's original
            ' text is what goes into the SQL.
            Select Case crtitem.Operators.ToUpper().Trim()

                Case "LIKE"
                    ' The value is wrapped in % on both sides for a contains-match, and single
                    ' quotes are doubled to stay inside the literal.
                    sCondition &= " " & crtitem.Operators & " '%" & Replace(CStr(crtitem.FieldValue), "'", "''") & "%'"

                Case "IN"
                    ' FieldValue is placed verbatim inside the parentheses, so the caller supplies
                    ' an already formatted list such as "'D01','D02'".
                    sCondition &= " " & crtitem.Operators & " (" & crtitem.FieldValue & ")"

                Case Else
                    ' Formatting depends on the value's runtime type name. Strings are quoted with
                    ' doubled quotes, numeric types are left bare, and Booleans become the 'Y'/'N'
                    ' flag used by DOC_STATUS.
                    Select Case crtitem.FieldValue.GetType().ToString
                        Case "System.String"
                            sCondition &= " " & crtitem.Operators & " '" & Replace(CStr(crtitem.FieldValue), "'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            sCondition &= " " & crtitem.Operators & " " & crtitem.FieldValue & ""
                        Case "System.Boolean"
                            sCondition &= " " & crtitem.Operators & " '" & IIf(CBool(crtitem.FieldValue), "Y", "N") & "'"
                        Case "System.Datetime"
                            sCondition &= " " & crtitem.Operators & " " & crtitem.FieldValue & ""
                    End Select
            End Select

            If sCondition.Length > 0 Then
                sFilterConditions &= sCondition & " " & crtitem.LinkOperators
                ' Reset so the next item starts from an empty condition.
                sCondition = ""
            End If
        Next

        Return sFilterConditions

    End Function

    ''' <summary>
    ''' The column aliases (DoCode, DocName, Active and so on) become the DataTable column names
    ''' that callers read. initcap title-cases names and addresses, and Active is returned as
    ''' 'Yes'/'No' rather than the raw flag.
    ''' </summary>
    Public Function GetDatatable(Optional ByVal sFilterConditions As String = "", Optional ByVal MhCode As String = "", Optional ByVal VstType As String = "", Optional ByVal Favourite As String = "") As DataTable

        Dim objAppSetting As New AppSettings
        Dim conMain As New OleDbConnection
        Dim cmConn As New OleDbCommand
        Dim dtData As New DataTable
        Dim ogrpsDto As New List(Of UserGroupDto)

        Dim sSqlString As String = ""
        Dim sSqlString1 As String = ""

        Try
            conMain.ConnectionString = objAppSetting.GetConnectionString
            conMain.Open()

            cmConn.Connection = conMain

            sSqlString1 = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmConn.CommandText = sSqlString1
            ' Convert.ToString turns a NULL or missing scalar into "", so anything other than "Y"
            ' means single-hospital mode. If HOSPITAL has several rows, the first row returned
            ' decides.
            Dim SettingsKey As Object = Convert.ToString(cmConn.ExecuteScalar())

            sSqlString = "SELECT A.DO_CODE DoCode, initcap(DOC_NAME) DocName, DOC_ALIAS DocShortName, B.SPC_ALIAS SP_ShortName, A.SP_CODE SpCode, initcap(B.SPC_DESC) DocSpeciality,nvl(E.SAC_ALIAS,'Dr') SalutAlias, "
            sSqlString &= " initcap(DOC_QUAL) DocQualification, initcap(DOC_CADD1) DocAddress1, initcap(DOC_CADD2) DocAddress2, initcap(DOC_CADD3) DocAddress3, initcap(DOC_CADD4) DocAddress4, "
            sSqlString &= " DOC_PHONE DocPhone, DOC_MOBILE DocMobile, DOC_REGNO DocRegNo, DOD_REGDT DocRegDate, (CASE A.DOC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active,"
            sSqlString &= " DOD_EDDATE EditDate, A.US_CODE UserCode, C.USC_NAME UserName, C.USC_ALIAS UserShortName,B.DP_CODE DepartmentCode,initcap(d.DPC_DESC) DPC_DESC,d.dpc_HeadDisSummprint,NVL(A.DON_WEBTIMEAPPCOUNT,0) DON_WEBTIMEAPPCOUNT,nvl(DOC_NOTINAPPOIMENT,'N') DOC_NOTINAPPOIMENT,A.DT_CODE "
            ' In single-hospital mode a constant 'N' is selected, so the DOC_TELECONSULT column
            ' always exists for callers.
            If (SettingsKey = "Y") Then
                sSqlString &= ",nvl(DOCTOR_MULTI.DOC_TELECONSULT,'N') DOC_TELECONSULT "
            Else
                sSqlString &= ",'N' DOC_TELECONSULT "
            End If
            sSqlString &= " FROM DOCTOR A,SPECIALITY B, USERS C,department d,"
            ' Adds the visit-rate table, which limits the rows to doctors with a rate for that
            ' visit type. Its join condition refers to DOCTOR_MULTI, which is only in the FROM
            ' list when the central-hospital flag is "Y".
            If (VstType <> "") Then
                sSqlString &= "  visirate B,"
            End If
            sSqlString &= "salutation E"

            ' For users other than the two user names checked here, USERDRLINK is joined so that
            ' only doctors linked to the current user and hospital are returned. The empty Then
            ' branch gives those two names every doctor.
            If (Favourite = "Y") Then
                If (HttpContext.Current.Session("USERNAME") = "DSOFT" Or HttpContext.Current.Session("USERNAME") = "SUPERVISOR") Then
                Else
                    sSqlString &= " , USERDRLINK "
                End If

            End If
            If (SettingsKey = "Y") Then
                sSqlString &= ",DOCTOR_MULTI,MULTIHOSPITAL"

            End If

            ' These inner joins drop doctors that lack a speciality or a user row, whereas
            ' GetDoctor outer-joins the speciality.
            sSqlString &= " WHERE A.SP_CODE= B.SP_CODE And A.US_CODE= C.US_CODE AND b.DP_CODE=d.DP_CODE(+)"

            ' The hospital code comes first from MhCode, then from the session's hoCode. If
            ' neither is set, every hospital is joined, and a doctor linked to several hospitals
            ' appears once per hospital. A NULL DOCTOR_MULTI status counts as active.
            If (SettingsKey = "Y") Then
                If (MhCode.Trim.Length > 0) Then
                    sSqlString &= " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE='" + MhCode.Trim.Replace("'", "''") + "' AND DOCTOR_MULTI.MH_CODE=MULTIHOSPITAL.MH_CODE AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y' "
                ElseIf (HttpContext.Current.Session.Item("hoCode") <> "") Then
                    sSqlString &= " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE='" + HttpContext.Current.Session.Item("hoCode").ToString.Trim.Replace("'", "''") + "' AND DOCTOR_MULTI.MH_CODE=MULTIHOSPITAL.MH_CODE AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y' "
                Else
                    sSqlString &= " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND  DOCTOR_MULTI.MH_CODE=MULTIHOSPITAL.MH_CODE AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y' "
                End If

            End If
            If (VstType <> "") Then
                sSqlString &= " AND A.Do_Code  = B.Do_Code "
                sSqlString &= " AND B.vs_Code ='" + VstType.Replace("'", "''") + "' "
                sSqlString &= " AND B.VSC_MHCODE = DOCTOR_MULTI.MH_CODE"
            End If
            If (Favourite = "Y") Then
                If (HttpContext.Current.Session("USERNAME") = "DSOFT" Or HttpContext.Current.Session("USERNAME") = "SUPERVISOR") Then
                Else
                    sSqlString &= " AND A.DO_CODE=USERDRLINK.DO_CODE AND USERDRLINK.UD_MHCODE='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' AND USERDRLINK.US_CODE='" & Replace(CStr(HttpContext.Current.Session("USERCODE")), "'", "''") & "' "
                End If
            End If

            ' The "A." and "d." prefixes from GetFilterConditions match this query's DOCTOR and
            ' department aliases.
            If (sFilterConditions.Length > 0) Then
                sSqlString += " And " & sFilterConditions
            End If

            ' The salutation is outer-joined, so a doctor without one still appears, with
            ' SalutAlias defaulting to 'Dr'.
            sSqlString += " and A.SA_CODE=E.SA_CODE(+) "
            sSqlString += " order by DOC_NAME"


            cmConn.CommandText = sSqlString

            Using drDreader As OleDbDataReader = cmConn.ExecuteReader()
                ' Load builds the table's schema from the reader, so the columns follow the
                ' aliases selected above.
                dtData.Load(drDreader)
            End Using

            conMain.Close()

            Return (dtData)
        Catch ex As Exception
            ' The same logging as the other methods, which also needs a live HttpContext.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            cmConn.Dispose()
            conMain.Dispose()
        End Try


    End Function

End Class
