' Saves laboratory settings and RH-type result entries, and reads back existing RH entries and
' module rights, through OleDb commands written in Oracle SQL (NVL, dual, TO_DATE, sysdate). Each
' public method creates its own AppSettings, opens a connection from its connection string, and
' disposes the command and connection in Finally. The two save methods run all their statements in
' one transaction, committed at the end or rolled back in Catch. Exceptions raised inside Try are
' logged through SaveTextToFile and turned into a return value (False, Nothing, 0 or status "F")
' instead of being rethrown. In the two save methods the connection is opened before Try, so a
' failure to open it reaches the caller. OleDb binds parameters by position, so in every statement
' the order of the parameter calls must match the order of the ? marks.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class LabResultDAL

    ''' <summary>
    ''' Converts a settings value into the text bound to a parameter. Nothing becomes an empty
    ''' string and any other value becomes its ToString text.
    ''' </summary>
    Private Shared Function ToParamText(ByVal value As Object) As String
        If value Is Nothing Then Return String.Empty
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Writes Dto in up to three chained updates inside one transaction: the multihospital row for
    ''' MultiHospitalCode, then the hospital flags, then the BILLCOUNTER row. It returns True after
    ''' commit even when the first update matched no row, because a zero count only skips the later
    ''' statements. It returns False after rollback when any statement inside Try throws.
    ''' </summary>
    Public Function SaveParameters(ByVal Dto As LABParameterSettingDTO) As Boolean
        Dim _AppSettings As New AppSettings
        Dim loConnection As OleDbConnection
        Dim loCommand As New OleDbCommand
        loConnection = New OleDbConnection()
        Dim sSql As String = ""
        loConnection.ConnectionString = _AppSettings.GetConnectionString()
        loConnection.Open()
        loCommand.Connection = loConnection
        ' The transaction is attached to the command before any statement runs, so all the updates
        ' commit or roll back together.
        Dim loTransaction As OleDbTransaction = loConnection.BeginTransaction()
        loCommand.Transaction = loTransaction
        Try
            With Dto
                sSql = " UPDATE multihospital "
                sSql = sSql & "   SET mhc_marksmpdefault = ?, "
                sSql = sSql & "       mhc_resentry_worklistreq = ?, "
                sSql = sSql & "       mhc_deliveryin_resprint = ?, "
                sSql = sSql & "       mhc_samplelistGRACEMINTS =?, "
                sSql = sSql & "       MHC_DOUBLEVERIFYCAPTION =?, "
                sSql = sSql & "       mhc_labquerybackdays = ?, "
                sSql = sSql & "       mhc_pendsamplelistdays =?, "
                sSql = sSql & "       mhc_resdeliveryremark = ? , "
                sSql = sSql & "       mhc_labresultfooter =?,  "
                sSql = sSql & "       MHC_LABGROUP_PAGEBRK =? , "
                sSql = sSql & "       MHC_SMPACEEPTAUTH=?, "
                sSql = sSql & "       MHC_HISTOPATHSEPLIST=?, "
                sSql = sSql & "       MHC_LABINTERPRETATION=?, "
                sSql = sSql & "       MHC_PANICRESULT_DRVIEWREQ=?, "
                sSql = sSql & "       MHC_LABRLTSHOWPAGENO =?, "
                sSql = sSql & "       MHC_LABRLTPAGENORESET  =? ,"
                sSql = sSql & "       MHC_LASTLABRESULTVERISMS  =?, "
                sSql = sSql & "       MHC_CANCELREMFROMMASTER  =?, "
                sSql = sSql & "       mhc_lbformattedformpathologist  =?, "
                sSql = sSql & "       MHC_LBMICROMICTYPE  =?,"
                sSql = sSql & "       MHC_TGWISEVIEW  =?, "
                sSql = sSql & "       MHC_LABCALLPATIENT  =?,"
                ' The call-mode column gets a ? mark only when CallPatient is "Y"; otherwise the
                ' literal 'NON' is written. The matching value further down is added under the
                ' same condition, so the count of marks and values stays equal.
                If .CallPatient = "Y" Then
                    sSql = sSql & " MHC_LABCALLMODE=?, "
                Else
                    sSql = sSql & " MHC_LABCALLMODE='NON', "
                End If
                sSql = sSql & "       MHC_OUTERTESTENTRY  =?,"
                sSql = sSql & " MHC_MACHRESULTAUTOAPP=?, "
                sSql = sSql & " MHC_LABSERVNOSEARCH=?, "
                sSql = sSql & " MHC_LABTGWISEFILTER =?, "
                sSql = sSql & " MHC_LABMARKASPRINTEDINRV =?, "
                sSql = sSql & " MHC_CHECKUSERMACHRESULT =? "
                sSql = sSql & " WHERE mh_code =?  "
                ' The DTO property names differ from the column names, and the mapping comes only
                ' from position. For example, the fourth value, PendingProDispDuration, fills
                ' mhc_samplelistGRACEMINTS. Adding a column means adding its value at the same
                ' place in this sequence.
                loCommand.CommandText = sSql
                loCommand.Parameters.AddWithValue("?", ToParamText(.ShowAllSampAsMarked))
                loCommand.Parameters.AddWithValue("?", ToParamText(.WorkListRequired))
                loCommand.Parameters.AddWithValue("?", ToParamText(.ResltDelInResltPrint))
                loCommand.Parameters.AddWithValue("?", .PendingProDispDuration)
                ' The caption, delivery remark and footer are bound as explicitly typed
                ' LongVarChar parameters instead of through AddWithValue. Each value is trimmed,
                ' so a Nothing value throws here, and the whole save rolls back and returns False.
                Dim Param1 As New OleDbParameter
                Param1.OleDbType = OleDbType.LongVarChar
                Param1.Value = .DblVerfiTestCaption.Trim
                loCommand.Parameters.Add(Param1)
                loCommand.Parameters.AddWithValue("?", .TestResultDispFromCrntDate)
                loCommand.Parameters.AddWithValue("?", .InterfaceFrmDateBeforeCrnDate)
                Dim Param2 As New OleDbParameter
                Param2.OleDbType = OleDbType.LongVarChar
                Param2.Value = .DefltResultDelvRemarks.Trim
                loCommand.Parameters.Add(Param2)

                Dim Param3 As New OleDbParameter
                Param3.OleDbType = OleDbType.LongVarChar
                Param3.Value = .ResultPrintFooterNote.Trim
                loCommand.Parameters.Add(Param3)
                loCommand.Parameters.AddWithValue("?", ToParamText(.PrintPageBreak))
                loCommand.Parameters.AddWithValue("?", ToParamText(.AcceAuthRequired))
                loCommand.Parameters.AddWithValue("?", ToParamText(.HistoPathologySeparateList))
                loCommand.Parameters.AddWithValue("?", ToParamText(.ShowInterpretation))
                loCommand.Parameters.AddWithValue("?", ToParamText(.PanicResultAfterDRview))
                loCommand.Parameters.AddWithValue("?", ToParamText(.ShowPagenumber))
                ' For string properties, If(x, String.Empty) performs the same Nothing-to-empty
                ' mapping that ToParamText does.
                loCommand.Parameters.AddWithValue("?", If(.ShowPagenumbertype, String.Empty))
                loCommand.Parameters.AddWithValue("?", ToParamText(.SendSMSResultReady))
                loCommand.Parameters.AddWithValue("?", ToParamText(.ShowCancelReason))
                loCommand.Parameters.AddWithValue("?", ToParamText(.formattedformpathologist))
                loCommand.Parameters.AddWithValue("?", ToParamText(.MinintubatorConcentrationYN))
                loCommand.Parameters.AddWithValue("?", ToParamText(.GroupwiseView))
                loCommand.Parameters.AddWithValue("?", If(.CallPatient, String.Empty))
                If .CallPatient = "Y" Then
                    loCommand.Parameters.AddWithValue("?", If(.CallMode, String.Empty))
                End If
                loCommand.Parameters.AddWithValue("?", ToParamText(.OutsideResultEntry))
                loCommand.Parameters.AddWithValue("?", ToParamText(.AutoResultVerify))
                loCommand.Parameters.AddWithValue("?", ToParamText(.EnableSrvceNosearch))
                loCommand.Parameters.AddWithValue("?", ToParamText(.TestGroupWiseFilter))
                loCommand.Parameters.AddWithValue("?", ToParamText(.PrintStatusRV))
                loCommand.Parameters.AddWithValue("?", ToParamText(.CheckedUserForMacineResultPrint))
                ' The last value fills the WHERE mh_code mark and is trimmed before it is bound.
                loCommand.Parameters.AddWithValue("?", .MultiHospitalCode.Trim)
                Dim iXRowEfft As Integer = 0
                iXRowEfft = loCommand.ExecuteNonQuery

                ' The hospital update runs only when the multihospital update changed at least one
                ' row. Its statement has no WHERE clause, so it sets these three columns on every
                ' hospital row.
                If (iXRowEfft > 0) Then
                    sSql = "    Update hospital Set HOC_ORGANGRPWISEANTIBIOENTRY = ?,hoc_panicalert=?,HOC_BLCKSMP_PENDOPBL=? "
                    loCommand.CommandText = sSql
                    ' The command object is reused, so Clear is needed. Otherwise the leftover
                    ' positional parameters would bind to the new marks.
                    loCommand.Parameters.Clear()
                    loCommand.Parameters.AddWithValue("?", ToParamText(.OrgGrpWiseAntiEntry))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.ShwPanicAlert))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.blcksampleforpendingopbill))
                    iXRowEfft = loCommand.ExecuteNonQuery
                End If

                ' At this point iXRowEfft holds the hospital update count. BILLCOUNTER is
                ' therefore written only when both earlier updates touched rows and
                ' BillCounterPresent is set, and the row is chosen by matching LBCode against
                ' BC_CODE.
                If (iXRowEfft > 0 AndAlso .BillCounterPresent) Then
                    'For the appropriate billcounter code LBC_SMPFROMBILLING will get update
                    sSql = " update  BILLCOUNTER set"
                    sSql = sSql & "  BCC_DEFAULTLAB=?, "
                    sSql = sSql & "  BCC_AGEREQD=?, "
                    sSql = sSql & "  LBC_VERF_REQD=?, "
                    sSql = sSql & "  LBC_SMPFRMBILLING=?, "
                    sSql = sSql & "  LBC_COUNTER=?, "
                    sSql = sSql & "  smp_required=?, "
                    sSql = sSql & "  lab_autosample=?, "
                    sSql = sSql & "  SAMPLENO_GENERATION=?, "
                    sSql = sSql & "  bcn_backresultdays=?, "
                    sSql = sSql & "  LT_CODEMACHINE=?, "
                    sSql = sSql & "  lbc_machineres_for_entryuser=?, "
                    sSql = sSql & "  lab_autohistosample=? "
                    sSql = sSql & " where BC_CODE=? "
                    loCommand.CommandText = sSql
                    loCommand.Parameters.Clear()
                    loCommand.Parameters.AddWithValue("?", If(.DefaultLab, String.Empty))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.AgeRequired))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.ResultVerification))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.SCFromBilling))
                    loCommand.Parameters.AddWithValue("?", If(.IPBillCounter, String.Empty))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.SCRequired))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.SampNoGeneration))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.SampNoGenType))
                    ' LastResultDetlDays is bound with its own type, unlike the string flags
                    ' around it.
                    loCommand.Parameters.AddWithValue("?", .LastResultDetlDays)
                    loCommand.Parameters.AddWithValue("?", If(.DefaultLabTechnician, String.Empty))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.AllowMechineResltForEntryUser))
                    loCommand.Parameters.AddWithValue("?", ToParamText(.HistoPathoSamNoGen))
                    loCommand.Parameters.AddWithValue("?", If(.LBCode, String.Empty))
                    iXRowEfft = loCommand.ExecuteNonQuery
                End If
            End With
            ' Commit is reached only when every statement ran without throwing. The connection is
            ' closed here and also disposed in Finally, so it is released on both the success and
            ' failure paths.
            loTransaction.Commit()
            loConnection.Close()
            SaveParameters = True
        Catch ex As Exception
            ' Rollback undoes whichever of the chained updates had already run.
            loTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            SaveParameters = False
        Finally
            loCommand.Dispose()
            loConnection.Dispose()
        End Try

    End Function

#Region "-----------------RH Type Result Entry"
    ''' <summary>
    ''' Builds a serial by calling the database function GEN_BGSLNO with the year and the
    ''' upper-cased hospital code, using '00000001' when the function returns null, then prefixes
    ''' the upper-cased code. Example: code "abc" with result "0000000123" gives "ABC" plus the last
    ''' eight characters "00000123", that is "ABC00000123". A null result gives "ABC00000001". On an
    ''' exception the method logs and returns Nothing.
    ''' </summary>
    Public Function GetLastRHTypeResultSerial(ByVal MHcode As String, ByVal yearStr As String) As String
        Dim _AppSettings As New AppSettings
        Dim loConnection As New OleDbConnection
        Dim loCommand As New OleDbCommand
        Dim sProjectTSerial As String = ""

        Dim sSql As String = ""
        Dim sReturnValue As String = ""
        Try
            loConnection.ConnectionString = _AppSettings.GetConnectionString()
            loConnection.Open()
            loCommand.Connection = loConnection
            sSql = "SELECT nvl(GEN_BGSLNO(?, ?),'00000001') from dual"
            loCommand.CommandText = sSql
            loCommand.Parameters.AddWithValue("?", If(yearStr, String.Empty))
            loCommand.Parameters.AddWithValue("?", MHcode.ToUpper)
            sProjectTSerial = loCommand.ExecuteScalar
            ' The default value is used unchanged. Any other result is trimmed and cut to its last
            ' eight characters, so a longer value loses its leading characters and a shorter value
            ' is kept whole.
            If sProjectTSerial = "00000001" Then
                sProjectTSerial = MHcode.ToUpper & sProjectTSerial
            Else
                sProjectTSerial = MHcode.ToUpper & Right(sProjectTSerial.Trim, 8)
            End If
            loConnection.Close()
            GetLastRHTypeResultSerial = sProjectTSerial
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetLastRHTypeResultSerial = Nothing
        Finally
            loCommand.Dispose()
            loConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves an RH-type entry and marks the matching test result as entered, all in one
    ''' transaction. The outcome goes into ReturnStatus: "T" after commit, "C" when the test result
    ''' was already checked, and "F" after an exception. RequiredAction "I" inserts a PATIENTGROUP
    ''' row, and "U" updates the row whose PTC_SLNO equals TRH_SerialNo.
    ''' </summary>
    Public Function SaveRHTypeResult(ByVal _TRHparameters As TypeRHResultEntryDto, ByVal RequiredAction As String) As TypeRHResultEntryDto
        Dim _AppSettings As New AppSettings
        Dim loConnection As New OleDbConnection
        Dim loCommand As New OleDbCommand
        Dim loTransaction As OleDb.OleDbTransaction
        Dim sSql As String = ""
        Dim sReturnValue As TypeRHResultEntryDto
        Dim _tblCheckStatus As DataTable

        loConnection.ConnectionString = _AppSettings.GetConnectionString()
        loConnection.Open()
        loCommand.Connection = loConnection
        loTransaction = loConnection.BeginTransaction()
        loCommand.Transaction = loTransaction
        Try
            ' An empty or Nothing action is turned into an exception, so it ends in Catch with
            ' status "F".
            If (Len(RequiredAction) <= 0) Then Throw New Exception("Unable to continue save action")
            If RequiredAction.Trim = "I" Then
                sSql = "INSERT INTO PATIENTGROUP (BGC_RHTYPE, "
                sSql = sSql & "BGC_REMARKS_TYPE, "
                sSql = sSql & "BGC_DONE, "
                sSql = sSql & "OU_CODE, "
                sSql = sSql & "BGD_DATE, "
                sSql = sSql & "PTC_SLNO, "
                sSql = sSql & "BMC_SLNO, "
                sSql = sSql & "US_CODE, "
                sSql = sSql & "PD_CODE, "
                sSql = sSql & "MH_CODE, "
                sSql = sSql & "BMC_CNT) "
                sSql = sSql & "VALUES (?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss'), "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?) "
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_RHType, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_Remarks, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_EnteredBy, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_OutLet, String.Empty))
                ' The date is formatted with the invariant culture into the pattern that the
                ' TO_DATE mask expects. HH gives a 24-hour value, so 2:07:09 PM becomes 14:07:09,
                ' which hh24 accepts.
                loCommand.Parameters.AddWithValue("?", _TRHparameters.TRH_EntryDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_SerialNo, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_BillBookNo, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_User, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_Test, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_MHCode, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_BillNo, String.Empty))
            ElseIf RequiredAction.Trim = "U" Then
                sSql = "UPDATE PATIENTGROUP "
                sSql = sSql & "SET BGC_RHTYPE = ?, "
                sSql = sSql & "BGC_REMARKS_TYPE = ?, "
                sSql = sSql & "BGC_DONE = ? "
                sSql = sSql & "WHERE PTC_SLNO = ? "
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_RHType, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_Remarks, String.Empty))
                ' BGC_DONE receives TRH_EnteredBy. The same value is later written to
                ' TESTRESULT.LT_CODE, and it is joined to labtechnician when the entry is read
                ' back.
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_EnteredBy, String.Empty))
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_SerialNo, String.Empty))
            End If
            loCommand.CommandText = sSql
            loCommand.ExecuteNonQuery()

            ' Reads the checked flag and sub-test description of the test result for this bill
            ' book, bill, group test and sub-test. NVL makes a null flag read as 'N'.
            _tblCheckStatus = New DataTable
            sSql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
            sSql = sSql & "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
            sSql = sSql & "  FROM testresult, "
            sSql = sSql & "    Prodescription "
            sSql = sSql & "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
            sSql = sSql & " and  BMC_SLNO = ? "
            sSql = sSql & " AND BMC_CNT = ? "
            sSql = sSql & " AND testresult.PD_CODE = ? "
            sSql = sSql & " AND TSC_PDCODESUB = ? "

            loCommand.CommandText = sSql
            loCommand.Parameters.Clear()
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_BillBookNo, String.Empty))
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_BillNo, String.Empty))
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_GroupOfTest, String.Empty))
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_Test, String.Empty))
            Using _oReader As OleDb.OleDbDataReader = loCommand.ExecuteReader()
                _tblCheckStatus.Load(_oReader)
            End Using
            ' Only the first returned row is inspected. A 'Y' flag means the result is already
            ' checked. In that case the PATIENTGROUP write is rolled back, the test description is
            ' returned in ReturnRemark with status "C", and no data is changed.
            If _tblCheckStatus.Rows(0)("tsc_checked") = "Y" Then
                _TRHparameters.ReturnStatus = "C"
                _TRHparameters.ReturnRemark = _tblCheckStatus.Rows(0)("Pdc_Desc")
                loTransaction.Rollback()
                loConnection.Dispose()
                Return _TRHparameters
            End If

            ' The update text is assembled piece by piece while parameters are added in the same
            ' sequence. The provisional-user value therefore falls between LT_CODE and the WHERE
            ' keys only when its ? mark is present.
            sSql = Nothing
            sSql = "UPDATE TESTRESULT "
            sSql = sSql & "SET TSC_PREPUSCODE = ?,LT_CODE=?, "
            loCommand.Parameters.Clear()
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_User, String.Empty))
            loCommand.Parameters.AddWithValue("?", _TRHparameters.TRH_EnteredBy.Trim)
            ' A provisional result is stored with TSC_CHECKED 'P', together with the user and time
            ' of the provisional entry. Otherwise TSC_CHECKED becomes 'N' and the provisional user
            ' and date are cleared. Both branches set TSC_ENTERED to 'Y' and take the entry time
            ' from sysdate.
            If _TRHparameters.TRH_ProvisionalResult = True Then
                sSql = sSql & "TSC_ENTERED = 'Y', "
                sSql = sSql & "TSC_CHECKED = 'P', "
                sSql = sSql & "TSD_ENTDATE = sysdate,"
                sSql = sSql & "TSC_PROVRESULT_USCODE = ?, "
                loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_User, String.Empty))
                sSql = sSql & "TSD_PROVRESULT_DATE = sysdate,"
            Else
                sSql = sSql & "TSC_ENTERED = 'Y', "
                sSql = sSql & "TSC_CHECKED = 'N', "
                sSql = sSql & "TSD_ENTDATE = sysdate,"
                sSql = sSql & "TSC_PROVRESULT_USCODE = '', "
                sSql = sSql & "TSD_PROVRESULT_DATE = NULL, "
            End If
            ' TRH_HideResult maps to TSC_RESULTHIDE 'Y' or 'N'. This clause has no trailing comma
            ' because it is the last SET item before WHERE.
            If _TRHparameters.TRH_HideResult = True Then
                sSql = sSql & "TSC_RESULTHIDE = 'Y' "
            Else
                sSql = sSql & "TSC_RESULTHIDE = 'N' "
            End If
            sSql = sSql & "WHERE BMC_SLNO = ? "
            sSql = sSql & "AND BMC_CNT = ? "
            sSql = sSql & "AND PD_CODE = ? "
            sSql = sSql & "AND TSC_PDCODESUB = ? "
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_BillBookNo, String.Empty))
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_BillNo, String.Empty))
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_GroupOfTest, String.Empty))
            loCommand.Parameters.AddWithValue("?", If(_TRHparameters.TRH_Test, String.Empty))

            loCommand.CommandText = sSql
            loCommand.ExecuteNonQuery()

            loTransaction.Commit()
            loConnection.Close()
            _TRHparameters.ReturnStatus = "T"
            Return _TRHparameters
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback undoes the PATIENTGROUP write as well as any TESTRESULT change, so status
            ' "F" means neither is kept.
            loTransaction.Rollback()
            _TRHparameters.ReturnStatus = "F"
            Return _TRHparameters
        Finally
            loCommand.Dispose()
            loConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the PATIENTGROUP rows for a bill book, bill and test, each with the technician
    ''' description from labtechnician. It returns Nothing when any argument is empty or Nothing
    ''' (Len of Nothing is 0), or when the query fails.
    ''' </summary>
    Public Function GetExistingRHTypeResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim loConnection As New OleDbConnection
        Dim loCommand As New OleDbCommand
        Dim _tblDetl As New DataTable

        Dim sSql As String = ""
        Dim sReturnValue As String = ""

        Try
            If ((Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0)) Then Throw New Exception("Unable to filter information")

            loConnection.ConnectionString = _AppSettings.GetConnectionString()
            loConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            loCommand.Connection = loConnection

            sSql = "SELECT BGC_RHTYPE , "
            sSql = sSql & "BGC_REMARKS_TYPE, "
            sSql = sSql & "BGC_DONE, "
            sSql = sSql & "OU_CODE, "
            sSql = sSql & "BGD_DATE, "
            sSql = sSql & "PTC_SLNO, "
            sSql = sSql & "BMC_SLNO, "
            sSql = sSql & "PATIENTGROUP.US_CODE, "
            sSql = sSql & "PD_CODE, bmc_cnt, "
            sSql = sSql & "T.LTC_DESC "
            sSql = sSql & "FROM PATIENTGROUP, labtechnician T "
            sSql = sSql & "WHERE ( PATIENTGROUP.bmc_slno = ?) and  "
            sSql = sSql & "( PATIENTGROUP.pd_code = ?)  and "
            sSql = sSql & "( PATIENTGROUP.bmc_cnt = ?) and "
            ' This join leaves out entries whose BGC_DONE has no matching LT_CODE in
            ' labtechnician.
            sSql = sSql & "(T.LT_CODE=PATIENTGROUP.BGC_DONE) "

            loCommand.CommandText = sSql
            ' Parameters follow the WHERE order of bill book, test, bill, which differs from the
            ' method's argument order.
            loCommand.Parameters.AddWithValue("?", BillBookNo)
            loCommand.Parameters.AddWithValue("?", Test)
            loCommand.Parameters.AddWithValue("?", BillNo)

            Using _tblReader As OleDb.OleDbDataReader = loCommand.ExecuteReader()
                _tblDetl.Load(_tblReader)
            End Using
            loConnection.Close()
            Return _tblDetl

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            loCommand.Dispose()
            loConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts the RIGHTS rows that give UserCode process access ('Y') in hospital MH_CODE to the
    ''' module under option 'LR' whose description is ModuleDescription. It returns that count, or 0
    ''' when the query fails or an argument is Nothing, because Trim then throws.
    ''' </summary>
    Public Function GetUserRights(ByVal ModuleDescription As String, ByVal UserCode As String, ByVal MH_CODE As String) As Integer
        Dim _AppSettings As New AppSettings
        Dim loConnection As New OleDbConnection
        Dim loCommand As New OleDbCommand
        Dim _tblDetl As New DataTable

        Dim sSql As String = ""
        Dim sReturnValue As String = ""

        Try


            loConnection.ConnectionString = _AppSettings.GetConnectionString()
            loConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            loCommand.Connection = loConnection

            sSql = "     SELECT NVL (COUNT (*), 0) li_right"
            sSql = sSql & " FROM RIGHTS, MODULES"
            sSql = sSql & "         WHERE RIGHTS.MO_CODE = MODULES.MO_CODE "
            sSql = sSql & "      AND MODULES.MOC_OPTION = 'LR'"
            sSql = sSql & "      AND MODULES.MOC_DESC = ?"
            sSql = sSql & "      AND RIGHTS.RTC_PROCESS = 'Y'"
            sSql = sSql & "      AND US_CODE = ?"
            sSql = sSql & "      AND RIGHTS.RTC_MHCODE =  ?"

            loCommand.CommandText = sSql
            loCommand.Parameters.AddWithValue("?", ModuleDescription.Trim)
            loCommand.Parameters.AddWithValue("?", UserCode.Trim)
            loCommand.Parameters.AddWithValue("?", MH_CODE.Trim)
            Dim iCount As Integer = 0

            ' The scalar result is converted implicitly to Integer when it is assigned.
            iCount = loCommand.ExecuteScalar
            loConnection.Close()
            Return iCount

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            loCommand.Dispose()
            loConnection.Dispose()
        End Try
    End Function
#End Region

End Class
