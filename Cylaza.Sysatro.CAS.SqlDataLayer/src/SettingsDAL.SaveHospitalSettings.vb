' Saves a hospital's settings from a HospitalSettingsDto into the clinical parameter table and the
' HOSPITAL table. The clinical parameter table name is prefixed with the text from
' GetClinicalUser, and both tables are keyed by the hoCode value in the current web session. Both
' public functions follow the same path: open a connection, start a transaction, look up the key
' row, insert it when absent or update it, then commit. A single OleDbCommand is reused for each
' statement, so its positional parameters are cleared between statements and must be added in the
' same order as the ? markers in the SQL. Failures are logged through AppSettings and reported as
' a False result rather than thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class SettingsDAL

#Region "Hospital Settings"
    ''' <summary>
    ''' Writes the general clinical flags, MELD inputs and outlet, counter and physio codes to the
    ''' clinical parameter row. It writes the PACS credentials and SMS settings to the HOSPITAL row,
    ''' all in one transaction, and returns True only after the commit succeeds.
    ''' </summary>
    Public Function SaveHospitalSettings(ByVal _hosSettDto As HospitalSettingsDto) As Boolean

        Dim CommAppSettings As New AppSettings
        Dim _DbTransaction As OleDbTransaction
        Dim _Dbcommand As New OleDbCommand
        Dim _DbConnection As New OleDbConnection
        Dim dtSettings As New DataTable
        Dim SqlQuery As String = ""
        Dim bResult As Boolean

        Try

            ' sClinicalUser is reset on every call and concatenated directly in front of
            ' CLINICALPARAM, so any separator it needs must already be part of the returned text.
            sClinicalUser = CommAppSettings.GetClinicalUser()

            With _DbConnection
                .ConnectionString = CommAppSettings.GetConnectionString
                .Open()
            End With
            _Dbcommand.Connection = _DbConnection
            ' The transaction is assigned to the command because OleDb rejects a command without
            ' it while its connection has a pending transaction. Every statement below therefore
            ' runs inside this one transaction.
            _DbTransaction = _DbConnection.BeginTransaction
            _Dbcommand.Transaction = _DbTransaction
            Dim HospitalSettingsDto As HospitalSettingsDto = _hosSettDto


            SqlQuery = "Select MH_CODE from  " & sClinicalUser & "CLINICALPARAM where MH_CODE=? "
            ' The key comes from the session, so this method needs a current web request with a
            ' session; a missing hoCode is bound as NULL by AddSettingParameter.
            AddSettingParameter(_Dbcommand, "MH_CODE", HttpContext.Current.Session.Item("hoCode"))
            _Dbcommand.CommandText = SqlQuery
            Using dr As OleDbDataReader = _Dbcommand.ExecuteReader()
                ' Load copies the rows so only their count is used later, and the Using closes the
                ' reader before the next statement runs on the same connection.
                dtSettings.Load(dr)
            End Using
            ' Clearing is required because the command is reused; leftover parameters would be
            ' bound to the next statement's markers by position.
            _Dbcommand.Parameters.Clear()

            ' Zero rows means this hospital has no settings row yet, so the key row is
            ' inserted first. The UPDATE below then runs in every case and writes every row
            ' with that MH_CODE, including duplicates.
            If dtSettings.Rows.Count() = 0 Then
                ' On a first save, only the key is inserted here. The clinical columns,
                ' PACS_USNAME and PACS_PWD are written by the updates that follow.
                SqlQuery = "INSERT INTO  " & sClinicalUser & "CLINICALPARAM (mh_code) VALUES(?)  "
                AddSettingParameter(_Dbcommand, "mh_code", HttpContext.Current.Session.Item("hoCode"))
                _Dbcommand.CommandText = SqlQuery
                _Dbcommand.ExecuteNonQuery()
                _Dbcommand.Parameters.Clear()
                ' HOSPITAL has no schema prefix. This first-save update writes the SMS flag and
                ' resend hours, which the unconditional HOSPITAL update further down writes again
                ' with the same values.
                SqlQuery = " UPDATE  HOSPITAL SET  "
                ' The resend hours are concatenated as text rather than bound, so this statement
                ' has two markers: hoc_readytoviewsms first, HO_CODE second, matching the two
                ' AddSettingParameter calls.
                SqlQuery &= " hoc_readytoviewsms=?," &
                  "hon_smsresenthr=" & HospitalSettingsDto.SMSResendTimeLimitInHrs & ""
                AddSettingParameter(_Dbcommand, "hoc_readytoviewsms", HospitalSettingsDto.ReadytoViewSMS)
                SqlQuery &= " where HO_CODE=? "
                AddSettingParameter(_Dbcommand, "HO_CODE", HttpContext.Current.Session.Item("hoCode"))
                _Dbcommand.CommandText = SqlQuery
                _Dbcommand.ExecuteNonQuery()
                _Dbcommand.Parameters.Clear()
            End If

                ' Flags become literal 'Y'/'N' text inside the SQL, while every ? is bound in the
                ' order the AddSettingParameter calls run. There are 18 markers ending with
                ' MH_CODE in the WHERE, so moving a SET clause means moving its parameter call
                ' with it.
                SqlQuery = "UPDATE  " & sClinicalUser & "CLINICALPARAM" & " SET  "
                ' IIf returns "Y" when the DTO flag is True and "N" otherwise, and the quotes
                ' around it make a character literal.
                SqlQuery &= " INVGST_REQUEST = '" & (IIf(HospitalSettingsDto.EnableInvgstRequest, "Y", "N")) & "', "
                SqlQuery &= " DIAGNOSIS =  '" & (IIf(HospitalSettingsDto.MakeDiagnosisMandatory, "Y", "N")) & "', "
                SqlQuery &= " MED_REQUEST = '" & (IIf(HospitalSettingsDto.SendMedRequestToPharmacy, "Y", "N")) & "', "
                SqlQuery &= " UNIT_TEMP = ?, "
                AddSettingParameter(_Dbcommand, "UNIT_TEMP", HospitalSettingsDto.DefaultUnitOfTemp)
                SqlQuery &= " MED_VALID = '" & (IIf(HospitalSettingsDto.AlertOnMedicineGiven, "Y", "N")) & "', "
                SqlQuery &= " GEN_VALID = '" & (IIf(HospitalSettingsDto.AlertOnGenericGiven = True, "Y", "N")) & "', "
                SqlQuery &= " INVGST_VALID = '" & (IIf(HospitalSettingsDto.AlertOnInvestgationGiven, "Y", "N")) & "', "
                SqlQuery &= " CPC_PACSDISPLAY = '" & (IIf(HospitalSettingsDto.EnablePACSButton, "Y", "N")) & "', "
                ' Numeric values are inserted as unquoted text, so an idle timeout of 15 produces
                ' "CPN_CAREDESKIDLE = 15 ,", and the column receives a number literal.
                SqlQuery &= " CPN_CAREDESKIDLE = " & (HospitalSettingsDto.IdleTimoutMinutesCareDesk) & " ,"
                SqlQuery &= " CPC_ONCEONLYDRUGS= '" & (IIf(HospitalSettingsDto.IsOnceOnlyDrug, "Y", "N")) & "',"
                SqlQuery &= " IPMED_REQUEST= '" & (IIf(HospitalSettingsDto.EnableIpMedcRequest, "Y", "N")) & "',"
                SqlQuery &= " CPC_HIDEPRESCCOLUMN= '" & (IIf(HospitalSettingsDto.HidePrescColumns, "Y", "N")) & "',"
                SqlQuery &= " CPC_DISDATAEDITHRS= " & (HospitalSettingsDto.DichargeHours) & ", "
                SqlQuery &= " CPC_MELDCreatinine= ?,"
                ' The four MELD inputs are bound as text through AddSettingParameter, so an empty
                ' DTO value stores NULL rather than zero.
                AddSettingParameter(_Dbcommand, "CPC_MELDCreatinine", HospitalSettingsDto.MeldCreatinine)
                SqlQuery &= " CPC_MELDBilirubin= ?,"
                AddSettingParameter(_Dbcommand, "CPC_MELDBilirubin", HospitalSettingsDto.MeldBilirubin)
                SqlQuery &= " CPC_MELDINR= ?,"
                AddSettingParameter(_Dbcommand, "CPC_MELDINR", HospitalSettingsDto.MeldINR)
                SqlQuery &= " CPC_MELDSodium= ?, "
                AddSettingParameter(_Dbcommand, "CPC_MELDSodium", HospitalSettingsDto.MeldSodium)
                SqlQuery &= " DRUG_SCHEDULE= '" & (IIf(HospitalSettingsDto.EnableDrugSchedule, "Y", "N")) & "',"
                SqlQuery &= " CPC_HIDEDYNFORMS='" & (IIf(HospitalSettingsDto.HideDynForms, "Y", "N")) & "',"
                SqlQuery &= " CPC_AUTOREQCOVERSION ='" & (IIf(HospitalSettingsDto.AutoReqConversion, "Y", "N")) & "',"
                SqlQuery &= " CPC_SHOWTIMEWISETABRESULT='" & (IIf(HospitalSettingsDto.ShowTimeWiseTabresult, "Y", "N")) & "',"
                SqlQuery &= " CPC_ShowUserLog='" & (IIf(HospitalSettingsDto.ShowUserLog, "Y", "N")) & "',"
                SqlQuery &= " DISCHARGE_HEAD= '" & (IIf(HospitalSettingsDto.LoadHospitalHeadInDS, "Y", "N")) & "',"
                SqlQuery &= " CPC_GENFIRSTPRESCPRINT= '" & (IIf(HospitalSettingsDto.CheckMedGen, "Y", "N")) & "',"
                SqlQuery &= " cpc_shownsemriplist= ?,"
                AddSettingParameter(_Dbcommand, "cpc_shownsemriplist", HospitalSettingsDto.ShowNSIplist)
                SqlQuery &= " PACS_RESULT_LINK= ?,"
                AddSettingParameter(_Dbcommand, "PACS_RESULT_LINK", HospitalSettingsDto.PacsLink)
                SqlQuery &= " CPC_DynFormUserlock= '" & (IIf(HospitalSettingsDto.Checkdynentry, "Y", "N")) & "',"
                SqlQuery &= " OU_CODE =?,"
                AddSettingParameter(_Dbcommand, "OU_CODE", HospitalSettingsDto.OutletforChartReqst)
                SqlQuery &= " PHYSIODO_CODE = ?,"
                AddSettingParameter(_Dbcommand, "PHYSIODO_CODE", HospitalSettingsDto.physiodocde)
                SqlQuery &= " CPC_PhysioAdvanceBookReq =?,"
                AddSettingParameter(_Dbcommand, "CPC_PhysioAdvanceBookReq", HospitalSettingsDto.physioadvancebookingonschedule)
                SqlQuery &= " CPC_AUTOSCHEDULEIPDEFAULT = ?,"
                AddSettingParameter(_Dbcommand, "CPC_AUTOSCHEDULEIPDEFAULT", HospitalSettingsDto.physioipautoscheduledefault)
                SqlQuery &= " OPCOUNTER_CNCODE = ?,"
                AddSettingParameter(_Dbcommand, "OPCOUNTER_CNCODE", HospitalSettingsDto.OpVisitCounter)
                SqlQuery &= " CPC_RADPRINTFORMAT = ?,"
                AddSettingParameter(_Dbcommand, "CPC_RADPRINTFORMAT", HospitalSettingsDto.RadPrintFormatOption)
                SqlQuery &= " CPC_SHOWPATTYPE = ?, "
                AddSettingParameter(_Dbcommand, "CPC_SHOWPATTYPE", HospitalSettingsDto.ShowPatientTypeInList)
                SqlQuery &= " CPC_GENONLYPRESCPRINT= '" & (IIf(HospitalSettingsDto.chkGenericnameonly, "Y", "N")) & "', "
                SqlQuery &= " CPC_SHOWADMDATEINIPLIST= ?,"
                AddSettingParameter(_Dbcommand, "CPC_SHOWADMDATEINIPLIST", HospitalSettingsDto.ShowAdmitDateInList)
                SqlQuery &= " CPC_HIDERATESINEMR = ?, "
                AddSettingParameter(_Dbcommand, "CPC_HIDERATESINEMR", HospitalSettingsDto.HideInvgstPrescRates)
                SqlQuery &= " CPC_CONSULTATIONREQTOMRD= '" & (IIf(HospitalSettingsDto.ConsultReqToMRD, "Y", "N")) & "', "
                SqlQuery &= " CPC_PHARMACYWISEMEDICINE = '" & (IIf(HospitalSettingsDto.Pharmacywisemedicine, "Y", "N")) & "', "
                SqlQuery &= " CPC_DOCWISEPATIENTREMARKS= '" & (IIf(HospitalSettingsDto.Docwisepatremarks, "Y", "N")) & "' ,"
                SqlQuery &= " CPC_REMARKSINALLERGY = '" & (IIf(HospitalSettingsDto.ShowRemarksinAllergy, "Y", "N")) & "', "
                SqlQuery &= " CPC_SHOWOTHERDIAGINPRESC = '" & (IIf(HospitalSettingsDto.ShowOtherDiagnosis, "Y", "N")) & "', "
                SqlQuery &= " CPC_OUCODE = ?, "
                AddSettingParameter(_Dbcommand, "CPC_OUCODE", HospitalSettingsDto.OutletForEMRReq)
                ' This is the last SET clause and has no trailing comma, which the WHERE clause
                ' appended next relies on.
                SqlQuery &= " cpn_progressnoteseditdays =" & (HospitalSettingsDto.ProgressNotesEditdays) & ""
                SqlQuery &= " where MH_CODE=? "
                AddSettingParameter(_Dbcommand, "MH_CODE", HttpContext.Current.Session.Item("hoCode"))
                _Dbcommand.CommandText = SqlQuery
                _Dbcommand.ExecuteNonQuery()
                _Dbcommand.Parameters.Clear()

                ' This update runs on every save. In the concatenated text PACS_PWD's marker
                ' precedes hoc_readytoviewsms's, so the parameters are added in that order,
                ' followed by HO_CODE.
                SqlQuery = " UPDATE  HOSPITAL SET  "
                SqlQuery &= " PACS_USNAME =? , "
                AddSettingParameter(_Dbcommand, "PACS_USNAME", HospitalSettingsDto.PacsUserName)
                SqlQuery &= " PACS_PWD =?,hoc_readytoviewsms=?,hon_smsresenthr=" & (HospitalSettingsDto.SMSResendTimeLimitInHrs) & ""
                AddSettingParameter(_Dbcommand, "PACS_PWD", HospitalSettingsDto.PacsPassword)
                AddSettingParameter(_Dbcommand, "hoc_readytoviewsms", HospitalSettingsDto.ReadytoViewSMS)
                SqlQuery &= " where HO_CODE=? "
                AddSettingParameter(_Dbcommand, "HO_CODE", HttpContext.Current.Session.Item("hoCode"))
                _Dbcommand.CommandText = SqlQuery
                _Dbcommand.ExecuteNonQuery()

            ' Only the local reference is cleared; the DTO passed by the caller is not changed.
            HospitalSettingsDto = Nothing
            ' Any statement that throws jumps to Catch before this line, so the commit is skipped
            ' and no partial set of writes is committed.
            _DbTransaction.Commit()
            _DbConnection.Close()
            bResult = True

        Catch ex As Exception
            ' The exception is logged with the class name, method name, message and request URL,
            ' then swallowed; callers only see the False result.
            CommAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                    "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bResult = False
        Finally
            ' Disposal runs on success and failure alike; after a successful save the connection
            ' has already been closed.
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try

        Return bResult
    End Function
    'Function to save discharge summary parameters
    Public Function SaveDischargeSummarySettings(ByVal _hosSettDto As HospitalSettingsDto) As Boolean

        ' Writes the discharge-summary flags, access start date and discharge medicine request
        ' setting to the same clinical parameter row. When no row exists for the session hoCode,
        ' it inserts a full row rather than inserting the key and then updating.
        Dim CommAppSettings As New AppSettings
        Dim _DbTransaction As OleDbTransaction
        Dim _Dbcommand As New OleDbCommand
        Dim _DbConnection As New OleDbConnection
        Dim dtSettings As New DataTable
        Dim SqlQuery As String = ""
        Dim bResult As Boolean

        Try

            sClinicalUser = CommAppSettings.GetClinicalUser()

            With _DbConnection
                .ConnectionString = CommAppSettings.GetConnectionString
                .Open()
            End With
            _Dbcommand.Connection = _DbConnection
            _DbTransaction = _DbConnection.BeginTransaction
            _Dbcommand.Transaction = _DbTransaction
            Dim HospitalSettingsDto As HospitalSettingsDto = _hosSettDto
            SqlQuery = "Select MH_CODE from  " & sClinicalUser & "CLINICALPARAM where MH_CODE=? "
            AddSettingParameter(_Dbcommand, "MH_CODE", HttpContext.Current.Session.Item("hoCode"))
            _Dbcommand.CommandText = SqlQuery
            Using dr As OleDbDataReader = _Dbcommand.ExecuteReader()
                dtSettings.Load(dr)
            End Using
            _Dbcommand.Parameters.Clear()

            ' The insert and update branches write the same columns, so a column added to one must
            ' be added to the other to keep first saves and later saves consistent.
            If dtSettings.Rows.Count() = 0 Then
                SqlQuery = "INSERT INTO  " & sClinicalUser & "CLINICALPARAM (mh_code,CPC_DSDEPTWISETEMPLATE,CPC_SHOWREFDISSUMLIST,CPC_SHOWTRNSDISSUMLIST,"
                SqlQuery += "CPC_DsPrescDosNonMand,CPC_DsPrescUomNonMand,CPC_DsPrescRouteNonMand,CPC_DsPrescRmrkNonMand,CPC_DsPrescPeriodNonMand,"
                SqlQuery += "CPC_DsPrescTotQtyNonMand,CPD_DSAccessDatefrom,CPC_DischargeMedReqtoNS) VALUES"
                ' The insert has two markers: mh_code first in VALUES and CPC_DischargeMedReqtoNS
                ' last. The calls here and before the command runs add them in that order, even
                ' though the call position among the text fragments doesn't matter.
                SqlQuery &= "(?,'" & IIf(HospitalSettingsDto.DeptwiseTemplates, "Y", "N") & "',"
                AddSettingParameter(_Dbcommand, "mh_code", HttpContext.Current.Session.Item("hoCode"))
                SqlQuery &= "'" & IIf(HospitalSettingsDto.ShowReferenceDisSumList, "Y", "N") & "','" & IIf(HospitalSettingsDto.ShowTransDisSumList, "Y", "N") & "',"
                SqlQuery &= "'" & IIf(HospitalSettingsDto.DsPrescDosNonMand, "Y", "N") & "','" & IIf(HospitalSettingsDto.DsPrescUomNonMand, "Y", "N") & "',"
                SqlQuery &= "'" & IIf(HospitalSettingsDto.DsPrescRouteNonMand, "Y", "N") & "','" & IIf(HospitalSettingsDto.DsPrescRmrkNonMand, "Y", "N") & "',"
                SqlQuery &= "'" & IIf(HospitalSettingsDto.DsPrescPeriodNonMand, "Y", "N") & "','" & IIf(HospitalSettingsDto.DsPrescTotQtyNonMand, "Y", "N") & "',"

                ' Comparing a Date to Nothing tests for the default DateTime value, so an unset
                ' access date is stored as NULL.
                If HospitalSettingsDto.dDsAccessFrom <> Nothing Then
                    ' The date is formatted with the invariant culture and the same dd/MM/yyyy
                    ' mask that to_date parses, so day and month stay in place regardless of
                    ' server culture. Any time of day is dropped.
                    SqlQuery &= "to_date('" & HospitalSettingsDto.dDsAccessFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),"
                Else
                    SqlQuery &= "NULL,"
                End If

                SqlQuery &= "?)"
                AddSettingParameter(_Dbcommand, "CPC_DischargeMedReqtoNS", HospitalSettingsDto.SendDischargeMedReqToNS)

                _Dbcommand.CommandText = SqlQuery
                _Dbcommand.ExecuteNonQuery()
            Else
                ' This branch has two markers: CPC_DischargeMedReqtoNS first and MH_CODE in the
                ' WHERE second, matching the order of the two AddSettingParameter calls.
                SqlQuery = "UPDATE  " & sClinicalUser & "CLINICALPARAM" & " SET  "
                SqlQuery &= " CPC_DSDEPTWISETEMPLATE = '" & (IIf(HospitalSettingsDto.DeptwiseTemplates, "Y", "N")) & "', "
                SqlQuery &= " CPC_SHOWREFDISSUMLIST = '" & (IIf(HospitalSettingsDto.ShowReferenceDisSumList, "Y", "N")) & "', "
                SqlQuery &= " CPC_SHOWTRNSDISSUMLIST = '" & (IIf(HospitalSettingsDto.ShowTransDisSumList, "Y", "N")) & "', "
                SqlQuery &= " CPC_DsPrescDosNonMand = '" & (IIf(HospitalSettingsDto.DsPrescDosNonMand, "Y", "N")) & "',CPC_DsPrescUomNonMand = '" & (IIf(HospitalSettingsDto.DsPrescUomNonMand, "Y", "N")) & "',"
                SqlQuery &= " CPC_DsPrescRouteNonMand = '" & (IIf(HospitalSettingsDto.DsPrescRouteNonMand, "Y", "N")) & "',CPC_DsPrescRmrkNonMand = '" & (IIf(HospitalSettingsDto.DsPrescRmrkNonMand, "Y", "N")) & "',"
                SqlQuery &= " CPC_DsPrescPeriodNonMand = '" & (IIf(HospitalSettingsDto.DsPrescPeriodNonMand, "Y", "N")) & "',CPC_DsPrescTotQtyNonMand = '" & (IIf(HospitalSettingsDto.DsPrescTotQtyNonMand, "Y", "N")) & "',"

                If HospitalSettingsDto.dDsAccessFrom <> Nothing Then
                    ' Uses the same invariant dd/MM/yyyy formatting and to_date mask as the insert
                    ' branch, so both branches store the same date value.
                    SqlQuery &= " CPD_DSAccessDatefrom=to_date('" & HospitalSettingsDto.dDsAccessFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
                Else
                    SqlQuery &= " CPD_DSAccessDatefrom=NULL"
                End If

                ' The leading comma is needed because neither date clause above ends with one.
                SqlQuery &= ", CPC_DischargeMedReqtoNS=? "
                AddSettingParameter(_Dbcommand, "CPC_DischargeMedReqtoNS", HospitalSettingsDto.SendDischargeMedReqToNS)
                SqlQuery &= " where MH_CODE=? "
                AddSettingParameter(_Dbcommand, "MH_CODE", HttpContext.Current.Session.Item("hoCode"))
                _Dbcommand.CommandText = SqlQuery
                _Dbcommand.ExecuteNonQuery()
            End If
            HospitalSettingsDto = Nothing
            ' The commit covers the lookup and whichever branch ran. Failures skip it and fall to
            ' the Catch, which logs and returns False.
            _DbTransaction.Commit()
            _DbConnection.Close()
            bResult = True
        Catch ex As Exception
            CommAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                    "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bResult = False
        Finally
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try
        Return bResult
    End Function

    'Adds a positional text parameter; an empty value is stored as NULL
    Private Shared Sub AddSettingParameter(ByVal command As OleDbCommand, ByVal name As String, ByVal value As Object)
        ' CStr turns the value into text: a Boolean becomes "True" or "False" rather than Y/N, and
        ' a number becomes its digits. Every parameter is typed VarWChar, and the name is only a
        ' label because OleDb binds ? markers by position.
        Dim text As String = CStr(value)
        If String.IsNullOrEmpty(text) Then
            ' Both a Nothing value and empty text become DBNull, so a blank PACS link, for
            ' example, clears the column instead of storing an empty string.
            command.Parameters.Add(name, OleDbType.VarWChar).Value = DBNull.Value
        Else
            command.Parameters.Add(name, OleDbType.VarWChar).Value = text
        End If
    End Sub

#End Region


End Class
