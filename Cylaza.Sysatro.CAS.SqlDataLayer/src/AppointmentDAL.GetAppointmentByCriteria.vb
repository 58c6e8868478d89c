' Reads appointment booking rows from the advbookblck table through OLE DB and turns them into
' AppointmentDto objects or DataTables. GetFilterConditions turns a Criteria list, keyed by DTO
' property names, into SQL WHERE text. GetAppointment and the criteria overload of
' GetAppointmentAsDt both reuse that text. GetAppointment then adds a hospital filter, taken from
' its argument or from the web session, logs the finished query, and copies each reader column
' onto the DTO by position. Its failures are logged and come back as Nothing rather than as an
' exception.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class AppointmentDAL

#Region "In-Built Functions"


    ''' <summary>
    ''' Returns one DTO per matching row, always limited to one hospital code; a non-empty
    ''' HospitalCode takes precedence over the session's HoCode value. An empty match gives an empty
    ''' list, while any failure gives Nothing, so callers must check for both.
    ''' </summary>
    Public Function GetAppointment(ByVal _Criteria As Criteria, Optional ByVal HospitalCode As String = "") As IEnumerable(Of AppointmentDto)
        Dim objAppSettings As New AppSettings
        Dim objconn As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim listAppointment As New List(Of AppointmentDto)
        ' This runs before the Try, so an exception while translating the criteria reaches the
        ' caller instead of the logging Catch.
        Dim _Condition As String = GetFilterConditions(_Criteria)
        Dim Qry As String = ""
        Try
            objconn.ConnectionString = objAppSettings.GetConnectionString
            objconn.Open()
            objCmd.Connection = objconn
            Qry = " SELECT "
            ' The column order here fixes the reader ordinals used below, 0 to 36; inserting a
            ' column means renumbering every later dr call.
            Qry = Qry & "BK_SLNO ApBk_SLNO,LH_CODE ApBk_LocalHospitalCode,DO_CODE ApBk_DoctorCode,PTD_DATE ApBk_AppDate,"
            Qry = Qry & "DON_TOKEN ApBk_AppToken, CS_CODE ApBk_SessionCode, PT_NO ApBk_PtNo, PTD_DATETIME ApBk_AppFrom, PTD_TODATETIME ApBk_AppTo, "
            Qry = Qry & "MH_CODE ApBk_AppHospitalCode, SA_CODE ApBk_PtSalutationCode, PTC_NAME ApBk_PtName,PTC_ADD1 ApBk_PtAddress,PTC_EMAIL ApBk_PtEmail, "
            Qry = Qry & "PTC_MOBILE ApBk_PtMobile,ADC_LOPHONE ApBk_PtPhone, PTC_REMARKS ApBk_AppRemarks,"
            ' NVL yields DOD_EDDATE when ADD_DATE is null, so the created-on value falls back to
            ' that column.
            Qry = Qry & " nvl(ADD_DATE, DOD_EDDATE) ApBk_AppCreatedOn,US_CODE ApBk_AppUserCode,PTC_STANDBY ApBk_AppStandBy,PTC_CONFIRM ApBk_AppConfirm, ADC_CANCEL ApBk_AppCancel, "
            ' NVL turns a null ADC_CONSULTFEE into 'N' before it reaches the reader.
            Qry = Qry & "ADV_CANCELREMARK ApBk_AppCancelRemark,PTC_MARK ApBk_AppArrivalMark, ADV_FROM ApBk_AppFromModule, ADV_EDDATE EditDate, OPDC_CODE ApBk_OPDCode,RPC_SLNO,NVL(ADC_CONSULTFEE,'N') ADC_CONSULTFEE,PPN_MEMBERSLNO,PUN_SLNO,ADC_ACTFEESLNO,ADVBOOKBLCK.PTC_BYSTANDERMOBILE,ADVBOOKBLCK.IS_CODE,ADVBOOKBLCK.AG_CODE,ADVBOOKBLCK.ADC_TELECONSULT, "
            Qry = Qry & " OPC_KEY "
            Qry = Qry & "from advbookblck "

            ' The hospital term is added on both branches, joined with "where" or "And" depending
            ' on whether the criteria produced any text; single quotes are doubled, so a code like
            ' O'X becomes 'O''X'.
            If _Condition.Length > 0 Then
                Qry = Qry & " where " & _Condition
                If HospitalCode.Length > 0 Then
                    Qry = Qry & " And Mh_Code = '" & Replace(HospitalCode, "'", "''") & "' "
                Else
                    ' Without a HospitalCode argument this needs a live HttpContext whose session
                    ' holds HoCode; outside a request it throws, and the method returns Nothing.
                    Qry = Qry & " And Mh_Code = '" & Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "'"
                End If

            Else
                If HospitalCode.Length > 0 Then
                    Qry = Qry & " Where Mh_Code = '" & Replace(HospitalCode, "'", "''") & "' "
                Else
                    Qry = Qry & " Where Mh_Code = '" & Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "'"
                End If
            End If
            ' Writes the complete SQL text through the settings object's file logger before it is
            ' executed.
            objAppSettings.SaveTextToFile(Qry, Nothing, "", "")
            objCmd.CommandText = Qry
            Using dr As OleDbDataReader = objCmd.ExecuteReader
                Do While dr.Read

                    Dim Obj As New AppointmentDto

                    ' BK_SLNO is read as Decimal and narrowed to Long with no null check, so a
                    ' null here throws and the whole call returns Nothing.
                    Obj.ApBk_SLNO = CType(dr.GetDecimal(0), Long)

                    ' IIf evaluates both branches, which does no harm here because GetValue on a
                    ' null column returns DBNull rather than throwing.
                    Obj.ApBk_LocalHospitalCode = IIf(dr.IsDBNull(1) = True, "", dr.GetValue(1))

                    Obj.ApBk_DoctorCode = IIf(dr.IsDBNull(2) = True, "", dr.GetValue(2))

                    ' The appointment date and the token that follows are read without null
                    ' checks, so those columns must hold values.
                    Obj.ApBk_AppDate = dr.GetDateTime(3)

                    Obj.ApBk_AppToken = CType(dr.GetValue(4), Integer)

                    Obj.ApBk_SessionCode = IIf(dr.IsDBNull(5) = True, "", dr.GetValue(5))

                    Obj.ApBk_PtNo = IIf(dr.IsDBNull(6) = True, "", dr.GetValue(6))

                    ' Optional dates are assigned only when present; otherwise the DTO keeps its
                    ' default value.
                    If Not dr.IsDBNull(7) Then Obj.ApBk_AppFrom = dr.GetDateTime(7)

                    If Not dr.IsDBNull(8) Then Obj.ApBk_AppTo = dr.GetDateTime(8)

                    Obj.ApBk_AppHospitalCode = IIf(dr.IsDBNull(9) = True, "", dr.GetValue(9))

                    Obj.ApBk_PtSalutationCode = IIf(dr.IsDBNull(10) = True, "", dr.GetValue(10))

                    Obj.ApBk_PtName = IIf(dr.IsDBNull(11) = True, "", dr.GetValue(11))

                    Obj.ApBk_PtAddress = IIf(dr.IsDBNull(12) = True, "", dr.GetValue(12))

                    Obj.ApBk_PtEmail = IIf(dr.IsDBNull(13) = True, "", dr.GetValue(13))

                    Obj.ApBk_PtMobile = IIf(dr.IsDBNull(14) = True, "", dr.GetValue(14))

                    Obj.ApBk_PtPhone = IIf(dr.IsDBNull(15) = True, "", dr.GetValue(15))

                    Obj.ApBk_AppRemarks = IIf(dr.IsDBNull(16) = True, "", dr.GetValue(16))

                    If Not dr.IsDBNull(17) Then Obj.ApBk_AppCreatedOn = dr.GetDateTime(17)

                    Obj.ApBk_AppUserCode = IIf(dr.IsDBNull(18) = True, "", dr.GetValue(18))

                    Obj.ApBk_AppStandBy = IIf(dr.IsDBNull(19) = True, "", dr.GetValue(19))

                    Obj.ApBk_AppConfirm = IIf(dr.IsDBNull(20) = True, "", dr.GetValue(20))

                    Obj.ApBk_AppCancel = IIf(dr.IsDBNull(21) = True, "", dr.GetValue(21))

                    Obj.ApBk_AppCancelRemark = IIf(dr.IsDBNull(22) = True, "", dr.GetValue(22))

                    ' A missing arrival mark defaults to "N" rather than the empty string used for
                    ' the other text columns.
                    Obj.ApBk_AppArrivalMark = IIf(dr.IsDBNull(23) = True, "N", dr.GetValue(23))

                    Obj.ApBk_AppFromModule = IIf(dr.IsDBNull(24) = True, "", dr.GetValue(24))

                    If Not dr.IsDBNull(25) Then Obj.EditDate = dr.GetDateTime(25)

                    Obj.ApBk_OPDCode = IIf(dr.IsDBNull(26) = True, "", dr.GetValue(26))

                    'Collect Fee
                    Obj.ApcReceiptSlno = If(dr.IsDBNull(27) = True, "", dr.GetValue(27))
                    Obj.ApcCollectFee = If(dr.IsDBNull(28) = True, "", dr.GetValue(28))
                    Obj.MemberSlno = If(dr.IsDBNull(29) = True, "", dr.GetValue(29))
                    Obj.PortalUserCode = If(dr.IsDBNull(30) = True, "", dr.GetValue(30))
                    Obj.ApcActFeeSlno = If(dr.IsDBNull(31) = True, "", dr.GetValue(31))
                    Obj.ApBk_ByStanderContact = If(dr.IsDBNull(32) = True, "", dr.GetValue(32))
                    Obj.AppBk_IS_CODE = If(dr.IsDBNull(33) = True, "", dr.GetValue(33))
                    Obj.AppBk_AG_CODE = If(dr.IsDBNull(34) = True, "", dr.GetValue(34))
                    Obj.ApBk_Appteleconsultation = If(dr.IsDBNull(35) = True, "", dr.GetValue(35))

                    ' OPC_KEY is the last selected column, ordinal 36.
                    Obj.OPC_KEY = If(dr.IsDBNull(36) = True, "", dr.GetValue(36))

                    listAppointment.Add(Obj)
                Loop
            End Using
            objconn.Close()


            Return listAppointment
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returning Nothing here separates a failure from an empty result, which returns an
            ' empty list.
            Return Nothing
        Finally
            ' Disposing here releases the command and connection even when the reader or the
            ' session lookup throws.
            objCmd.Dispose()
            objconn.Dispose()
        End Try
    End Function


#End Region

    Public Function GetAppointmentAsDt() As DataTable
        ' Passes an empty condition, so this overload applies no criteria, and nothing in this
        ' file adds a hospital term for either overload.
        Return GetDatatable("")
    End Function

    Public Function GetAppointmentAsDt(ByVal _Criteria As Criteria) As DataTable

        Dim _Condition As String = GetFilterConditions(_Criteria)
        Return GetDatatable(_Condition)
    End Function

    ''' <summary>
    ''' Walks the CriteriaItems in order and appends, for each one, a term followed by two spaces
    ''' and that item's LinkOperators text, so every term carries its link text, the last one
    ''' included.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String

        Dim strCondition As String = "", strField As String = ""

        For Each item As CriteriaItem In _Criteria.GetCriteria()

            ' Maps DTO property names to advbookblck columns; strField is declared outside the
            ' loop, so its value carries over between iterations.
            Select Case item.Field

                Case "ApBk_SLNO"

                    strField = "BK_SLNO"

                Case "ApBk_LocalHospitalCode"

                    strField = "LH_CODE"

                Case "ApBk_DoctorCode"

                    strField = "DO_CODE"

                Case "ApBk_AppDate"

                    strField = "PTD_DATE"

                Case "ApBk_AppToken"

                    strField = "DON_TOKEN"

                Case "ApBk_SessionCode"

                    strField = "CS_CODE"

                Case "ApBk_PtNo"

                    strField = "PT_NO"

                Case "ApBk_AppFrom"

                    strField = "PTD_DATETIME"

                Case "ApBk_AppTo"

                    strField = "PTD_TODATETIME"

                Case "ApBk_AppHospitalCode"

                    strField = "MH_CODE"

                Case "ApBk_PtSalutationCode"

                    strField = "SA_CODE"

                Case "ApBk_PtName"

                    strField = "PTC_NAME"

                Case "ApBk_PtAddress"

                    strField = "PTC_ADD1"

                Case "ApBk_PtEmail"

                    strField = "PTC_EMAIL"

                Case "ApBk_PtMobile"

                    strField = "PTC_MOBILE"

                Case "ApBk_PtPhone"

                    strField = "PTC_CONTACT"

                Case "ApBk_AppRemarks"

                    strField = "PTC_REMARKS"

                Case "ApBk_AppCreatedOn"

                    strField = "DOD_EDDATE"

                Case "ApBk_AppUserCode"

                    strField = "US_CODE"

                Case "ApBk_AppStandBy"

                    strField = "PTC_STANDBY"

                Case "ApBk_AppConfirm"

                    strField = "PTC_CONFIRM"

                Case "ApBk_AppCancel"

                    strField = "ADC_CANCEL"

                Case "ApBk_AppCancelRemark"

                    strField = "ADV_CANCELREMARK"

                Case "ApBk_AppFromModule"

                    strField = "ADV_FROM"

                Case "EditDate"

                    strField = "ADV_EDDATE"

            End Select

            ' The operator is upper-cased only for these comparisons; the LIKE branch and the
            ' default branch write the Operators text with its original casing.
            Dim [Operator] As String = item.Operators.ToUpper

            If [Operator] = "LIKE" Then

                ' Matches the value anywhere in the column; for example, LIKE on ApBk_PtName with
                ' ab'c gives PTC_NAME LIKE '%ab''c%'.
                strField = strField & " " & item.Operators & " '%" & Replace(CStr(item.FieldValue), "'", "''") & "%'"

            ElseIf [Operator] = "STARTSWITH" Then

                ' Makes a case-insensitive prefix match; O'Neil on ApBk_PtName yields
                ' upper(PTC_NAME) LIKE 'O''NEIL%'.
                strField = "upper(" & strField & ") LIKE '" & item.FieldValue.ToString.ToUpper.Replace("'", "''") & "%'"

            Else

                ' The value's runtime type name decides quoting: strings are quoted with doubled
                ' single quotes and numbers are inserted bare, so ApBk_SLNO with = and Int32 42
                ' gives BK_SLNO = 42.
                Select Case item.FieldValue.GetType.ToString
                    Case "System.String"
                        strField = strField & " " & item.Operators & " '" & item.FieldValue.ToString.Replace("'", "''") & "'"
                    Case "System.Decimal", "System.Int64", "System.Int32"
                        strField = strField & " " & item.Operators & " " & item.FieldValue & ""
                    Case "System.Datetime"
                        strField = strField & " " & item.Operators & " " & item.FieldValue & ""
                End Select


            End If


            If strField.Length > 0 Then
                ' With two items, DoctorCode = "D1" linked by AND and then SLNO = 5 linked by an
                ' empty string, this builds "DO_CODE = 'D1'  AND BK_SLNO = 5   ".
                strCondition = strCondition & strField & "  " & item.LinkOperators & " "
                ' strField is reset to a single space after each term is appended.
                strField = " "
            End If

        Next

        ' Returns an empty string when the criteria hold no items, which GetAppointment treats as
        ' having no criteria.
        Return strCondition

    End Function

End Class
