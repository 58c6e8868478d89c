' Reads hospital, multi-hospital, currency and tax setup from an OLE DB database and returns it
' either as HospitalDto objects or as DataTables. Each public method opens its own connection
' using AppSettings.GetConnectionString, builds one SELECT, reads the results and closes the
' connection; the Finally blocks dispose the command and connection whether or not the query
' succeeded. On an exception inside the Try, a method logs the method name, message and request
' URL through AppSettings.SaveTextToFile and returns Nothing instead of throwing, so callers must
' check for Nothing. GetHospital and GetHospitalAsDt turn a Criteria object into WHERE text
' through GetFilterConditions, and GetDatatable also reads the "HoCode" session value to decide
' between the plain HOSPITAL query and the HOSPITAL/MULTIHOSPITAL query.
Imports System
Imports System.Web
Imports System.Data
Imports System.Collections
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Linq
''' <summary>
''' Keeps no fields, so no state survives between calls: every method creates its own AppSettings,
''' connection and command and releases them before returning.
''' </summary>
Public Class HospitalDAL

    ''' <summary>
    ''' Returns one HospitalDto per HOSPITAL row matching the criteria, or one for every row when
    ''' the criteria produce no condition text. The filter is built before the Try, so an exception
    ''' raised while building it reaches the caller instead of being logged.
    ''' </summary>
    Public Function GetHospital(ByVal _Criteria As Criteria) As IEnumerable(Of HospitalDto)
        Dim cAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim olsHospital As New List(Of HospitalDto)
        Dim sFilterConditions As String = GetFilterConditions(_Criteria)
        Dim sqlQueryString As String = ""

        Try

            oOleDbConnection.ConnectionString = cAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' The NVL defaults in this select list mean columns 13 and 19 to 26 can never be NULL,
            ' which is why the reads for indexes 20 to 26 below skip the IsDBNull test.
            sqlQueryString = "Select HO_CODE, HOC_NAME, HOC_ALIAS, HOC_ADD1, HOC_ADD2, HOC_ADD3, HOC_ADD4, HOC_PHONE, HOC_WEB, HOC_EMAIL, HOD_EDDATE, HOC_SENDERID, HOC_OSSENDERID,NVL(HON_DECIMAL,2) HON_DECIMAL,FLASH_EMAIL, CMAIL_PASSWORD,MAIL_SERVER_IP,SMTPPORT ,SSLENABLE,NVL(HOC_DIETARYLINK_PASTRY,'N') DIETARYLINK_PASTRY, NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, NVL(HOC_CENTRALSTORE,'N') HOC_CENTRALSTORE, nvl(HOC_DISABLEMULTILOGIN,'N') HOC_DISABLEMULTILOGIN, nvl(HON_USERLOGINVALIDITYINTERVAL,5) HON_USERLOGINVALIDITYINTERVAL, NVL(HON_INVENTORYDECIMAL,3) HON_INVENTORYDECIMAL,NVL(HOC_STRONGPWD,'N') HOC_STRONGPWD,NVL(HOC_USERWISEOUTLET,'N') HOC_USERWISEOUTLET FROM HOSPITAL "

            ' The condition text is inserted as raw SQL, and WHERE is added only when
            ' GetFilterConditions returned something.
            If sFilterConditions.Length > 0 Then sqlQueryString += " where " + sFilterConditions
            oOleDbCommand.CommandText = sqlQueryString

            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                Do While (oOleDbDataReader.Read())
                    Dim ohoSpital = New HospitalDto
                    ' Every read below is by column position in the SELECT above, so reordering or
                    ' inserting a column there means renumbering these indexes. IIf evaluates both
                    ' branches, but GetValue on a NULL column returns DBNull.Value without
                    ' throwing, so a NULL still ends up as "".
                    ohoSpital.HospitalCode = IIf(oOleDbDataReader.IsDBNull(0), "", oOleDbDataReader.GetValue(0))
                    ohoSpital.HospitalName = IIf(oOleDbDataReader.IsDBNull(1), "", oOleDbDataReader.GetValue(1))
                    ohoSpital.HospitalAlias = IIf(oOleDbDataReader.IsDBNull(2), "", oOleDbDataReader.GetValue(2))
                    ohoSpital.HospitalAddress1 = IIf(oOleDbDataReader.IsDBNull(3), "", oOleDbDataReader.GetValue(3))
                    ohoSpital.HospitalAddress2 = IIf(oOleDbDataReader.IsDBNull(4), "", oOleDbDataReader.GetValue(4))
                    ohoSpital.HospitalAddress3 = IIf(oOleDbDataReader.IsDBNull(5), "", oOleDbDataReader.GetValue(5))
                    ohoSpital.HospitalAddress4 = IIf(oOleDbDataReader.IsDBNull(6), "", oOleDbDataReader.GetValue(6))
                    ohoSpital.HospitalPhone = IIf(oOleDbDataReader.IsDBNull(7), "", oOleDbDataReader.GetValue(7))
                    ohoSpital.HospitalWeb = IIf(oOleDbDataReader.IsDBNull(8), "", oOleDbDataReader.GetValue(8))
                    ohoSpital.HospitalEmail = IIf(oOleDbDataReader.IsDBNull(9), "", oOleDbDataReader.GetValue(9))
                    ohoSpital.EditDate = IIf(oOleDbDataReader.IsDBNull(10), "", oOleDbDataReader.GetValue(10))
                    ohoSpital.HospitalSenderID = IIf(oOleDbDataReader.IsDBNull(11), "", oOleDbDataReader.GetValue(11))
                    ohoSpital.HospitalPhSenderID = IIf(oOleDbDataReader.IsDBNull(12), "", oOleDbDataReader.GetValue(12))
                    ohoSpital.HospitalDecimal = IIf(oOleDbDataReader.IsDBNull(13), "", oOleDbDataReader.GetValue(13))
                    ohoSpital.flashmail = IIf(oOleDbDataReader.IsDBNull(14), "", oOleDbDataReader.GetValue(14))
                    ohoSpital.mailidpwd = IIf(oOleDbDataReader.IsDBNull(15), "", oOleDbDataReader.GetValue(15))
                    ohoSpital.mailserverip = IIf(oOleDbDataReader.IsDBNull(16), "", oOleDbDataReader.GetValue(16))
                    ohoSpital.smtpport = IIf(oOleDbDataReader.IsDBNull(17), "", oOleDbDataReader.GetValue(17))
                    ohoSpital.sslenable = IIf(oOleDbDataReader.IsDBNull(18), "", oOleDbDataReader.GetValue(18))
                    ohoSpital.DIETARYLINK_PASTRY = IIf(oOleDbDataReader.IsDBNull(19), "", oOleDbDataReader.GetValue(19))
                    ' 'Y' becomes True; anything else, including the NVL default 'N', becomes
                    ' False.
                    ohoSpital.CentralHospital = If(oOleDbDataReader.GetValue(20) = "Y", True, False)
                    ohoSpital.CentralStore = If(oOleDbDataReader.GetValue(21) = "Y", True, False)
                    ohoSpital.DisableMultiLogin = If(oOleDbDataReader.GetValue(22) = "Y", True, False)
                    ' NVL already turns NULL into 5, and a stored 0 is also mapped to 5 here. For
                    ' example, NULL gives 5, 0 gives 5 and 15 gives 15.
                    ohoSpital.UserLoginValidityIntervel = If(oOleDbDataReader.GetValue(23) = 0, 5, oOleDbDataReader.GetValue(23))
                    ' The defaults differ by path: NULL becomes 3 through NVL in the query, but a
                    ' stored 0 becomes 2 here. So NULL gives 3, 0 gives 2 and 4 gives 4.
                    ohoSpital.Hon_Inventorydecimal = If(oOleDbDataReader.GetValue(24) = 0, 2, oOleDbDataReader.GetValue(24))
                    ' Stored as the raw flag text; because of NVL it is the column value or 'N'.
                    ohoSpital.HOC_STRONGPWD = oOleDbDataReader.GetValue(25)
                    ohoSpital.UserWiseOutlet = oOleDbDataReader.GetValue(26)
                    olsHospital.Add(ohoSpital)
                Loop
            End Using
            ' The explicit Close happens only on success; the Finally block still disposes the
            ' connection on both paths.
            oOleDbConnection.Close()
            Return olsHospital

        Catch ex As Exception
            cAppSettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' With no filter, GetDatatable picks its query from the session "HoCode" value alone.
    ''' </summary>
    Public Function GetHospitalAsDt() As DataTable
        Return GetDatatable()
    End Function
    ''' <summary>
    ''' A non-empty _sMhCode takes precedence over the session hospital code when GetDatatable
    ''' selects the MULTIHOSPITAL row.
    ''' </summary>
    Public Function GetHospitalAsDt(ByVal _Criteria As Criteria, Optional ByVal _sMhCode As String = "") As DataTable

        Dim sFilterConditions As String = GetFilterConditions(_Criteria)
        Return GetDatatable(sFilterConditions, _sMhCode)

    End Function
    ''' <summary>
    ''' Turns each CriteriaItem into "COLUMN operator value" followed by a space and the item's
    ''' LinkOperators, appending the pieces in the order GetCriteria returns them. The link
    ''' operators supplied by the caller are the only words that join consecutive conditions. For
    ''' example, a single item HospitalName LIKE "Ci'ty" with an empty link operator yields
    ''' "HOC_NAME LIKE '%Ci''ty%' ". An empty Criteria yields "", which callers treat as no filter.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Dim sFilterConditions = ""
        Dim sFieldName As String = ""

        For Each item As CriteriaItem In _Criteria.GetCriteria
            ' Maps DTO property names to HOSPITAL column names. Only these thirteen fields are
            ' mapped, and the column names are not table-qualified.
            Select Case item.Field
                Case "HospitalCode"
                    sFieldName = "HO_CODE"

                Case "HospitalName"
                    sFieldName = "HOC_NAME"

                Case "HospitalAlias"
                    sFieldName = "HOC_ALIAS"

                Case "HospitalAddress1"
                    sFieldName = "HOC_ADD1"

                Case "HospitalAddress2"
                    sFieldName = "HOC_ADD2"

                Case "HospitalAddress3"
                    sFieldName = "HOC_ADD3"

                Case "HospitalAddress4"
                    sFieldName = "HOC_ADD4"

                Case "HospitalPhone"
                    sFieldName = "HOC_PHONE"

                Case "HospitalWeb"
                    sFieldName = "HOC_WEB"

                Case "HospitalEmail"
                    sFieldName = "HOC_EMAIL"

                Case "HospitalSenderID"
                    sFieldName = "HOC_SENDERID"

                Case "HospitalPhSenderID"
                    sFieldName = "HOC_OSSENDERID"

                Case "EditDate"
                    sFieldName = "HOD_EDDATE"

            End Select

            ' LIKE always quotes the value and wraps it in %, whatever the value's type. Other
            ' operators choose quoting from the runtime type name of FieldValue.
            Select Case item.Operators.ToUpper
                Case "LIKE"
                    ' Doubling each single quote keeps the value inside the SQL string literal, so
                    ' O'Neil becomes '%O''Neil%'.
                    sFieldName = sFieldName & " " & item.Operators & " '%" & Replace(CStr(item.FieldValue), "'", "''") & "%'"
                Case Else
                    Select Case item.FieldValue.GetType().ToString
                        Case "System.String"
                            ' Strings are quoted the same way as LIKE values, just without the %
                            ' wildcards.
                            sFieldName = sFieldName & " " & item.Operators & " '" & Replace(CStr(item.FieldValue), "'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            ' Numeric values are inserted unquoted, using their default string
                            ' conversion.
                            sFieldName = sFieldName & " " & item.Operators & " " & item.FieldValue & ""
                        Case "System.Datetime"
                            sFieldName = sFieldName & " " & item.Operators & " " & item.FieldValue & ""
                    End Select
            End Select
            ' Clearing the name here makes the next item start from an empty column name rather
            ' than reusing this one.
            If sFieldName.Length > 0 Then
                sFilterConditions += sFieldName + " " + item.LinkOperators
                sFieldName = ""
            End If
        Next

        Return sFilterConditions

    End Function

    ''' <summary>
    ''' Builds the hospital DataTable for GetHospitalAsDt. When neither the session "HoCode" nor
    ''' _sMhCode is set, it reads HOSPITAL with the optional filter. Otherwise it combines HOSPITAL
    ''' with the MULTIHOSPITAL row for the chosen code, and the result has a different set of
    ''' columns.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "", Optional ByVal _sMhCode As String = "") As DataTable
        Dim cAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim olsHospital As New List(Of UserGroupDto)
        Dim outputDT As New DataTable

        Dim sqlQueryString As String = ""
        Dim iMhCode As String
        Try
            oOleDbConnection.ConnectionString = cAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' If there is no HttpContext or session, this read throws; the inner Catch treats that
            ' as "no code", so the plain HOSPITAL query is used instead of failing the whole call.
            Try
                iMhCode = HttpContext.Current.Session("HoCode")
            Catch ex As Exception
                iMhCode = ""
            End Try

            If String.IsNullOrEmpty(iMhCode) And String.IsNullOrEmpty(_sMhCode) Then
                ' The column aliases give the DataTable columns DTO-style names. MHC_HOSPANNUMBER
                ' is supplied here as an empty literal because this query has no MULTIHOSPITAL
                ' table.
                sqlQueryString = "Select HO_CODE HospitalCode, HOC_NAME HospitalName, HOC_ALIAS HospitalAlias, HOC_ADD1 HospitalAddress1, HOC_ADD2 HospitalAddress2, HOC_ADD3 HospitalAddress3, HOC_ADD4 HospitalAddress4, HOC_PHONE HospitalPhone, HOC_WEB HospitalWeb, HOC_EMAIL HospitalEmail, HOD_EDDATE EditDate,HOC_OSSENDERID HospitalPhSenderID, HOC_SENDERID HospitalSenderID, HON_NURSEBKEDTINHRS NursesBackDateEditInHours, HOC_CINNUMBER,'' MHC_HOSPANNUMBER from Hospital"

                If sFilterConditions.Length > 0 Then
                    sqlQueryString += " where " + sFilterConditions
                End If
            Else
                ' For each display field, DECODE takes the MULTIHOSPITAL value when
                ' HOC_CENTRALHOSPITAL is 'Y' and the HOSPITAL value otherwise, with NULL counting
                ' as 'N'. For example, a central hospital row reports MHC_DESC as HospitalName,
                ' while a non-central one reports HOC_NAME.
                sqlQueryString = "SELECT DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.mh_code,Hospital.HO_CODE) HospitalCode, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_DESC,Hospital.HOC_NAME) HospitalName, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_ALIAS,Hospital.HOC_ALIAS) HospitalAlias, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_ADD1,Hospital.HOC_ADD1) HospitalAddress1, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_ADD2,Hospital.HOC_ADD2) HospitalAddress2, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_ADD3,Hospital.HOC_ADD3) HospitalAddress3, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_ADD4,Hospital.HOC_ADD4) HospitalAddress4, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_PHONE,Hospital.HOC_PHONE) HospitalPhone, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_WEB,Hospital.HOC_WEB) HospitalWeb, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_EMAIL,Hospital.HOC_EMAIL) HospitalEmail, "
                sqlQueryString += "  DECODE(NVL(Hospital.HOC_CENTRALHOSPITAL,'N'),'Y',multihospital.MHC_GSTIN,Hospital.HOC_GSTIN) GSTIN, "
                sqlQueryString += "  multihospital.MHN_VitalEdtHrs,"
                sqlQueryString += "  Hospital.HOD_EDDATE EditDate, "
                sqlQueryString += "  Hospital.HOC_OSSENDERID HospitalPhSenderID, "
                sqlQueryString += "  Hospital.HOC_SENDERID HospitalSenderID, "
                sqlQueryString += "  Hospital.HON_NURSEBKEDTINHRS NursesBackDateEditInHours, HOC_CINNUMBER, "
                sqlQueryString += "  Hospital.HOC_WEB_IMAGEPATH PtImgPath, "
                sqlQueryString += "  nvl(HON_INVENTORYDECIMAL,0)HON_INVENTORYDECIMAL, NVL(MULTIHOSPITAL.MHC_ADVANCEREFUNDREQ,'N') ADVANCEREFUNDREQ,MULTIHOSPITAL.MHC_HOSPANNUMBER "
                ' The two tables are listed with no join predicate, so each HOSPITAL row is paired
                ' with the multihospital rows for the bound code.
                sqlQueryString += " FROM Hospital, "
                sqlQueryString += "  multihospital "
                sqlQueryString += "WHERE "
                ' Both branches add exactly one ? placeholder, and OLE DB binds parameters by
                ' position, so exactly one parameter is added to match it.
                If _sMhCode <> "" Then
                    sqlQueryString += " multihospital.mh_code=? "
                    oOleDbCommand.Parameters.AddWithValue("?", _sMhCode)
                Else
                    sqlQueryString += " multihospital.mh_code=? "
                    ' This branch runs only when _sMhCode is empty, which means the session code
                    ' was non-empty. If(...,"") still guards against Nothing.
                    oOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                End If
                ' Any extra filter is ANDed after the parameterised mh_code condition.
                If sFilterConditions.Length > 0 Then
                    sqlQueryString += " and " + sFilterConditions
                End If
            End If

            oOleDbCommand.CommandText = sqlQueryString

            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                ' DataTable.Load takes its column names from the SQL aliases, so callers read
                ' columns such as HospitalName.
                outputDT.Load(oOleDbDataReader)
            End Using

            oOleDbConnection.Close()

            Return outputDT

        Catch ex As Exception
            cAppSettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists active multi-hospital rows (MHC_STATUS='Y') ordered by their upper-cased description.
    ''' Passing usCode limits the list to hospitals linked to that user through USERCLINICS, and
    ''' MH_CODE narrows it to a single code. With both blank, every active row is returned.
    ''' </summary>
    Public Function GetMultiHospital(Optional ByVal usCode As String = "", Optional ByVal MH_CODE As String = "") As DataTable

        Dim cAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim outputDT As New DataTable
        Dim sQuery As String = ""
        Dim sqlQueryString As String = ""
        Dim nSettings As New SettingsDAL

        Try
            oOleDbConnection.ConnectionString = cAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            If usCode.Trim.Length > 0 Then
                sQuery = " SELECT MULTIHOSPITAL.MH_CODE,UPPER(MHC_DESC) MHC_DESC,MHC_ALIAS,MHC_ADD1, MHC_ADD2, MHC_ADD3, MHC_ADD4, MHC_MOBILE, MHC_PHONE, MHC_EMAIL,"
                sQuery += " nvl(MHN_WRTOFFLIMIT,0) MHN_WRTOFFLIMIT,nvl(mhc_enableCeed,'N') EnableCeed,nvl(mhc_enablewinsoft,'N') Enablewinsoft,"
                sQuery += " MHC_GSTIN,MHC_HOSPANNUMBER FROM MULTIHOSPITAL,USERCLINICS WHERE MHC_STATUS='Y'  "
                sQuery += " AND MULTIHOSPITAL.MH_CODE=USERCLINICS.MH_CODE "
                ' OLE DB binds ? placeholders by position, so usCode must be added before MH_CODE,
                ' in the same order as the placeholders in the text.
                sQuery += " AND USERCLINICS.US_CODE=? "
                oOleDbCommand.Parameters.AddWithValue("?", usCode)
                If MH_CODE.Trim.Length > 0 Then
                    sQuery += " AND MULTIHOSPITAL.MH_CODE=? "
                    oOleDbCommand.Parameters.AddWithValue("?", MH_CODE)
                End If
                sQuery += "ORDER BY MHC_DESC "
            Else
                sQuery = " SELECT MULTIHOSPITAL.MH_CODE,UPPER(MHC_DESC) MHC_DESC,MHC_ALIAS,MHC_ADD1, MHC_ADD2, MHC_ADD3, MHC_ADD4, MHC_MOBILE, MHC_PHONE, MHC_EMAIL,"
                sQuery += "nvl(MHN_WRTOFFLIMIT,0) MHN_WRTOFFLIMIT,nvl(mhc_enableCeed,'N') EnableCeed,nvl(mhc_enablewinsoft,'N') Enablewinsoft,MHC_GSTIN,MHC_HOSPANNUMBER "
                sQuery += " FROM MULTIHOSPITAL WHERE MHC_STATUS='Y'  "
                If MH_CODE.Trim.Length > 0 Then
                    sQuery += " AND MULTIHOSPITAL.MH_CODE=? "
                    oOleDbCommand.Parameters.AddWithValue("?", MH_CODE)
                End If
                sQuery += "ORDER BY MHC_DESC "
            End If
            oOleDbCommand.CommandText = sQuery

            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                outputDT.Load(oOleDbDataReader)
            End Using

            oOleDbConnection.Close()

            Return outputDT

        Catch ex As Exception
            cAppSettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each matching HOSPITAL row's CURRANCY in initial capitals together with
    ''' CURRENCYNOTATION. The MH_CODE argument is compared with HOSPITAL.HO_CODE, and a blank value
    ''' returns every HOSPITAL row.
    ''' </summary>
    Public Function getcurrency(Optional ByVal MH_CODE As String = "") As DataTable

        Dim cAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim outputDT As New DataTable
        Dim sQuery As String = ""
        Dim sqlQueryString As String = ""
        Dim nSettings As New SettingsDAL

        Try
            oOleDbConnection.ConnectionString = cAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection


            sQuery = " SELECT initcap(HOSPITAL.CURRANCY) CURRANCY,HOSPITAL.CURRENCYNOTATION "
            sQuery += " FROM HOSPITAL "
            If MH_CODE.Trim.Length > 0 Then
                sQuery += " WHERE HOSPITAL.HO_CODE=? "
                oOleDbCommand.Parameters.AddWithValue("?", MH_CODE)
            End If

            oOleDbCommand.CommandText = sQuery

            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                outputDT.Load(oOleDbDataReader)
            End Using

            oOleDbConnection.Close()

            Return outputDT

        Catch ex As Exception
            cAppSettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches active taxes whose description contains the given text and returns at most 50,
    ''' ordered by description. Despite its name, the argument is search text that is bound as a
    ''' parameter, not SQL.
    ''' </summary>
    Public Function GetTaxes(Optional ByVal SqlQueryString As String = "") As DataTable

        Dim cAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim outputDt As New DataTable

        Dim sQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = cAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            sQuery = " SELECT TAX.TX_CODE, "
            sQuery += "TAX.TXC_DESC, "
            sQuery += "NVL (TAX.TXN_PURPER, 0) TXN_PURPER, "
            sQuery += "NVL (TAX.TXN_SALPER, 0) TXN_SALPER, "
            sQuery += "NVL (TAX.TXN_CESSPER, 0) TXN_CESSPER, "
            ' TXN_MRPPER is 0 unless TXC_purtaxcalforMRP holds something other than 'N'; in that
            ' case it is txn_mrpper, or 0 when that is NULL. For example, a NULL flag gives 0, and
            ' flag 'Y' with rate 12 gives 12.
            sQuery += "DECODE (NVL (TXC_purtaxcalforMRP, 'N'), 'N', 0, NVL (txn_mrpper, 0)) "
            sQuery += "TXN_MRPPER, "
            sQuery += "txc_alias, "
            sQuery += "NVL (TXC_FREEQTYTAX, 'Y') TXC_FREEQTYTAX "
            sQuery += "FROM TAX "
            sQuery += "WHERE (TAX.TXC_STATUS = 'Y')  "
            If Len(Trim(SqlQueryString)) > 0 Then
                sQuery += "AND TAX.TXC_DESC like ? "
                ' The term is trimmed, upper-cased and wrapped in wildcards, so " gst " is bound
                ' as "%GST%".
                oOleDbCommand.Parameters.AddWithValue("?", "%" & Trim(SqlQueryString).ToUpper & "%")
            End If
            sQuery += "ORDER BY TAX.TXC_DESC ASC "
            ' ROWNUM is applied in an outer query after the inner ORDER BY, so the 50 rows
            ' returned are the first 50 by description. Filtering ROWNUM inside the ordered query
            ' would cut the rows off before sorting.
            sQuery = "SELECT * FROM (" & sQuery & ") WHERE ROWNUM <= 50"

            oOleDbCommand.CommandText = sQuery

            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                outputDt.Load(oOleDbDataReader)
            End Using

            oOleDbConnection.Close()

            Return outputDt

        Catch ex As Exception
            cAppSettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the GST, tax-on-net, cash-shift, referring-doctor free-text and digital-bill flags
    ''' of the MULTIHOSPITAL rows with this code. Each flag reads as 'N' when NULL, while MHC_GSTIN
    ''' is returned as stored.
    ''' </summary>
    Public Function GetTaxSettings(ByVal _MhCode As String) As DataTable

        Dim cAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim outputDt As New DataTable

        Dim sQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = cAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            sQuery = " SELECT NVL(MHC_GST,'N') MHC_GST,NVL(MHC_TAXONNET,'N') MHC_TAXONNET,MHC_GSTIN,nvl(MHC_USERCASHSHIFT,'N') MHC_USERCASHSHIFT,"
            sQuery += " nvl(MHC_REFDRFREETEXT,'N') MHC_REFDRFREETEXT,nvl(MHC_DIGITALBILL,'N') MHC_DIGITALBILL FROM MULTIHOSPITAL WHERE MH_CODE=? "
            ' Nothing is replaced by "", so the single positional parameter always receives a
            ' value.
            oOleDbCommand.Parameters.AddWithValue("?", If(_MhCode, ""))

            oOleDbCommand.CommandText = sQuery

            Using oOleDbDataReader = oOleDbCommand.ExecuteReader
                outputDt.Load(oOleDbDataReader)
            End Using

            oOleDbConnection.Close()

            Return outputDt

        Catch ex As Exception
            cAppSettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function


End Class
