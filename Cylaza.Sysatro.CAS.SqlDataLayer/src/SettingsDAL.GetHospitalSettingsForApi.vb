' Loads one set of hospital, clinical and outpatient settings from an Oracle database over OleDb
' and returns them as a single HospitalSettingsDto. The SQL reads HOSPITAL, CLINICALPARAM, OPPARAM
' and OUTLET in one statement, and the reader loop copies each column by ordinal position into a
' DTO property. Most 'Y'/'N' flags become Booleans; the rest are copied as raw strings or Object
' values. Connection and command are disposed in a Finally block. A failure is logged through
' AppSettings and reported to the caller as Nothing, not as an exception.
Imports System.Data.SqlClient
Imports System.Math



''' <summary>
''' Data-access class for settings; the method here opens its own connection for each call and keeps
''' no open connection between calls.
''' </summary>
Public Class SettingsDAL

    ''' <summary>
    ''' Returns a filled DTO on success, an empty new DTO when the query yields no rows, and Nothing
    ''' when any exception occurs, so callers must handle both the empty and the Nothing case.
    ''' </summary>
    Public Function GetHospitalSettingsForApi() As Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        ' One AppSettings instance supplies the connection string and the clinical-user prefix,
        ' and is also used by the Catch block for logging.
        Dim AppSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim dDto As Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Dim oleDbCmd As OleDb.OleDbCommand
        Dim oleDbcon As New OleDb.OleDbConnection
        oleDbCmd = New OleDb.OleDbCommand()
        Dim sSql = ""
        ' The DTO is created before the query runs, so a query with no rows still returns an
        ' object with every property at its default value.
        dDto = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Try
            'code to open connection from connection string
            oleDbcon.ConnectionString = AppSettings.GetConnectionString
            oleDbcon.Open()
            ' sClinicalUser is joined straight onto the CLINICALPARAM table name in the FROM
            ' clause, so its value must carry any separator itself, for example "CLIN." giving
            ' "CLIN.CLINICALPARAM".
            sClinicalUser = AppSettings.GetClinicalUser()
            oleDbCmd.Connection = oleDbcon

            ' Column order in this select list is the contract with the reader loop below, which
            ' reads by ordinal (0 to 85). Inserting, removing or reordering a column shifts every
            ' later index, so the matching GetString/GetValue calls must be renumbered with it.
            sSql = " SELECT A.HOC_FTP_IMAGEPATH, "
            sSql = sSql & "       A.HOC_FTP_USERNAME, "
            sSql = sSql & "       A.HOC_FTP_PASSWORD, "
            sSql = sSql & "       A.HOC_WEB_IMAGEPATH, "
            sSql = sSql & "       A.HO_CODE, "
            sSql = sSql & "       B.INVGST_REQUEST, "
            sSql = sSql & "       B.DIAGNOSIS, "
            sSql = sSql & "       B.MED_REQUEST, "
            sSql = sSql & "       B.UNIT_TEMP, "
            sSql = sSql & "       B.MED_VALID, "
            sSql = sSql & "       B.GEN_VALID, "
            sSql = sSql & "       B.INVGST_VALID, "
            sSql = sSql & "       A.PACS_USNAME,  "
            sSql = sSql & "       A.PACS_PWD, "
            sSql = sSql & "       NVL(B.PACS_RESULT_LINK,'') PACS_RESULT_LINK,"
            ' OPC_TOKEN_CHK falls back to 'T' when null, so an unset value ends up as the Token
            ' appointment mode rather than being skipped by the null check.
            sSql = sSql & "       NVL(C.OPC_TOKEN_CHK,'T') AppMode,"
            sSql = sSql & "       A.HOC_SENDERID, "
            sSql = sSql & "       nvl(A.HON_ENABLE_ERX,0) HON_ENABLE_ERX, "
            ' A null financial-year start month becomes 4 here, and the reader also maps a stored
            ' 0 to 4, so the DTO receives 4 in either case.
            sSql = sSql & "       NVL(HON_FMONTH,4) HON_FMONTH, "
            sSql = sSql & "       OPCOUNTER_CNCODE, "
            sSql = sSql & "       C.opc_ptcode,A.HON_NURSEBKEDTINHRS,B.CPC_IPLIST, "
            sSql = sSql & "       nvl(B.IPMED_REQUEST,'N') IpMedReq,nvl(B.DRUG_SCHEDULE,'N') ENABLEDRGSCH,"
            sSql = sSql & "       NVL(B.CPC_ONCEONLYDRUGS,'N') ONCEONLY,NVL(B.CPC_PACSDISPLAY,'N') PACSDISPLAY, "
            sSql = sSql & "       nvl(A.HOC_CENTRALHOSPITAL,'N')HOC_CENTRALHOSPITAL,B.CPN_CAREDESKIDLE, "
            sSql = sSql & "       nvl(B.CPC_DISDATAEDITHRS,0) CPC_DISDATAEDITHRS, NVL(A.HOC_CASAPPSLOTTIMEFORMAT,'24') HOC_CASAPPSLOTTIMEFORMAT,  "
            sSql = sSql & "       NVL(B.CPC_HIDEPRESCCOLUMN,'N') HidePrescColumn, CPC_MELDCREATININE, CPC_MELDBILIRUBIN, CPC_MELDINR, CPC_MELDSODIUM, "
            sSql = sSql & "       nvl(B.CPC_PRESCTEMPLATESELECTION,'N') PRESCTEMPSTYLE,nvl(B.CPC_HIDEDYNFORMS,'N')hidedynforms, "
            sSql = sSql & "       NVL(B.PACS_RESULT_FORMAT,'') PACS_RESULT_FORMAT, "
            sSql = sSql & "       NVL(B.MRD_BLOCKDATA,0) MRD_BLOCKDATA,  "
            sSql = sSql & "       NVL(B.CPC_AUTOREQCOVERSION  ,'N') AUTOREQCOVERSION, "
            sSql = sSql & "       NVL(B.CPC_SHOWTIMEWISETABRESULT,'N') SHOWTIMEWISETABRESULT,NVL(B.CPC_HideHomepagedet,'N') CPC_HideHomepagedet, B.DISEASEANALYSISPATH,	"
            sSql = sSql & "       HOC_NAME as HospName, "
            sSql = sSql & "       nvl(CPC_ShowUserLog,'N') as ShowUserLog, "
            sSql = sSql & "       NVL(B.DISCHARGE_HEAD,'N') as DischargeHead,NVL(A.HOC_CENTRALSTORE,'N') HOC_CENTRALSTORE,"
            sSql = sSql & "       NVL(B.CPC_GENFIRSTPRESCPRINT,'N') as GENFIRSTPRESCPRINT,NVL(HON_DECIMAL,2) HON_DECIMAL, "
            sSql = sSql & "       NVL(B.cpc_shownsemriplist,'N') as ShowNSIpList, NVL(B.CPC_DynFormUserlock,'N') as DynFormUserlock,  NVL(A.HOC_ENABLECEED,'N') as ENABLECEED, "
            sSql = sSql & "       NVL(B.CPC_DSDEPTWISETEMPLATE,'N') as DeptwiseTemplates,"
            sSql = sSql & "       NVL(B.CPC_PhysioAdvanceBookReq,'N') as PhysioAdvanceBookReq,NVL(B.CPC_AUTOSCHEDULEIPDEFAULT ,'N') as PHYSIOAUTOSCHEDULEIPDEFAULT,NVL(B.PHYSIODO_CODE,'') as PHYSIOTHERAPIST, "
            sSql = sSql & "       nvl(QUALI_NEWLINE,'N') QUALI_NEWLINE,   "
            sSql = sSql & "        OUTLET.OUC_DESC OutletName,OUTLET.OU_CODE OuletCode,    "
            sSql = sSql & "       NVL(B.CPC_SHOWREFDISSUMLIST,'N') as ShowReferenceDisSumList,"
            sSql = sSql & "       NVL(B.CPC_SHOWTRNSDISSUMLIST,'N') as ShowTransDisSumList,"
            sSql = sSql & "       NVL(B.CPC_RADPRINTFORMAT,'N') as RadPrintFormat,"
            sSql = sSql & "       NVL(B.CPC_SHOWPATTYPE,'N') as ShowPatientType ,"
            sSql = sSql & "       NVL(B.CPC_GENONLYPRESCPRINT,'N') as GENONLYPRESCPRINT, "
            sSql = sSql & "       NVL(B.CPC_SHOWADMDATEINIPLIST,'N') as ShowAdmitDateInList, "
            sSql = sSql & "       NVL(B.CPC_HIDERATESINEMR,'N') as HideRatesInEMR, "
            sSql = sSql & "       NVL(B.CPC_PHARMACYWISEMEDICINE,'N') as Pharmacywisemedi, "
            sSql = sSql & "       NVL(B.CPC_EnableEauth,'N') as EnableEauth, "
            sSql = sSql & "       NVL(B.CPC_CONSULTATIONREQTOMRD,'N') as ConsultReqToMRD, "
            sSql = sSql & "       A.HOC_HMSSPATH ,"
            sSql = sSql & "       NVL(B.CPC_DOCWISEPATIENTREMARKS,'N') as DocwisePatientRemarks, "
            sSql = sSql & "       CPC_DsPrescDosNonMand,CPC_DsPrescUomNonMand,CPC_DsPrescRouteNonMand,CPC_DsPrescRmrkNonMand,CPC_DsPrescPeriodNonMand,CPC_DsPrescTotQtyNonMand, "
            sSql = sSql & "       NVL(A.hoc_readytoviewsms,'N') as ReadytoViewSMS, "
            sSql = sSql & "       NVL(A.hon_smsresenthr,0) as SMSResendTimeLimitInHrs, "
            sSql = sSql & "       NVL(B.CPC_REMARKSINALLERGY ,'N') as ShowRemarkinAllergy,"
            sSql = sSql & "       NVL(B.CPC_DsApprDateInstDisDate ,'N') as DsApprDateInstDisDate, NVL(A.HOC_ADDMODE,'N') HOC_ADDMODE,   "
            sSql = sSql & "       NVL(CPC_SHOWOTHERDIAGINPRESC,'N') SHOWOTHERDIAG,"
            sSql = sSql & "       NVL(CPC_MEDREQQTYCHECK,'N') DrugScheduleQtyCheck, "
            sSql = sSql & "       NVL(HOC_CHATBOTDEPTGROUP,'N') ChatBotDeptGroup "
            ' HOSPITAL, CLINICALPARAM and OPPARAM are listed with no join condition between them,
            ' so the result holds one row for each combination of their rows.
            sSql = sSql & "  FROM HOSPITAL A, " & sClinicalUser & "CLINICALPARAM B,OPPARAM C,OUTLET"
            ' Oracle's (+) marks OUTLET as the optional side: a CLINICALPARAM row with no matching
            ' outlet is still returned, with OutletName and OuletCode null, and those two DTO
            ' properties keep their defaults.
            sSql = sSql & " Where B.OU_CODE = OUTLET.OU_CODE(+) "

            oleDbCmd.CommandText = sSql
            ' The Using block disposes the reader before the connection is closed or disposed
            ' further down.
            Using drOpdValidityParameter As OleDb.OleDbDataReader = oleDbCmd.ExecuteReader
                ' Each row read assigns its non-null columns to the same DTO, so when several rows
                ' come back, every property ends with the value from the last row that had it
                ' non-null.
                While drOpdValidityParameter.Read
                    ' Every column is checked with IsDBNull before it is read. Without that check,
                    ' GetString on a null would throw, and the whole call would end in the Catch
                    ' and return Nothing.
                    If Not drOpdValidityParameter.IsDBNull(0) Then
                        dDto.FtpImagePath = drOpdValidityParameter.GetString(0)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(1) Then
                        dDto.FtpUserName = drOpdValidityParameter.GetString(1)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(2) Then
                        dDto.FtpPassword = drOpdValidityParameter.GetString(2)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(3) Then
                        dDto.WebImagePath = drOpdValidityParameter.GetString(3)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(4) Then
                        dDto.HospitalCode = drOpdValidityParameter.GetString(4)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(5) Then
                        ' The flag pattern used throughout: only an exact, case-sensitive "Y"
                        ' gives True, so "N", "y" or any other text gives False. IIf returns
                        ' Object, and the assignment depends on implicit conversion to the
                        ' property's type.
                        dDto.EnableInvgstRequest = IIf(drOpdValidityParameter.GetString(5) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(6) Then
                        dDto.MakeDiagnosisMandatory = IIf(drOpdValidityParameter.GetString(6) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(7) Then
                        dDto.SendMedRequestToPharmacy = IIf(drOpdValidityParameter.GetString(7) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(8) Then
                        dDto.DefaultUnitOfTemp = drOpdValidityParameter.GetString(8)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(9) Then
                        dDto.AlertOnMedicineGiven = IIf(drOpdValidityParameter.GetString(9) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(10) Then
                        dDto.AlertOnGenericGiven = IIf(drOpdValidityParameter.GetString(10) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(11) Then
                        dDto.AlertOnInvestgationGiven = IIf(drOpdValidityParameter.GetString(11) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(12) Then
                        dDto.PacsUserName = drOpdValidityParameter.GetString(12)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(13) Then
                        dDto.PacsPassword = drOpdValidityParameter.GetString(13)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(14) Then
                        dDto.PacsLink = drOpdValidityParameter.GetString(14)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(15) Then
                        ' A stored 'T' maps to AppointmentModes.Token and any other value maps to
                        ' Slot. CType is needed because IIf returns Object.
                        dDto.AppointmentMode = CType(IIf(drOpdValidityParameter.GetString(15) = "T", Cylaza.Sysatro.CAS.Core.HospitalSettingsDto.AppointmentModes.Token, Cylaza.Sysatro.CAS.Core.HospitalSettingsDto.AppointmentModes.Slot), Cylaza.Sysatro.CAS.Core.HospitalSettingsDto.AppointmentModes)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(16) Then
                        dDto.HospitalSenderID = drOpdValidityParameter.GetString(16)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(17) Then
                        ' The numeric HON_ENABLE_ERX is compared to 1 through Object comparison,
                        ' so a stored 1 gives True and 0 or any other number gives False.
                        dDto.Enable_eRx = IIf(drOpdValidityParameter.GetValue(17) = 1, True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(18) Then
                        ' Example: a stored 0 becomes 4 and a stored 7 stays 7. IIf evaluates both
                        ' branches, so GetValue(18) is read twice; that has no side effect here.
                        dDto.FinYearStartingMonth = IIf(drOpdValidityParameter.GetValue(18) = 0, 4, drOpdValidityParameter.GetValue(18))
                    End If
                    If Not drOpdValidityParameter.IsDBNull(19) Then
                        dDto.OpVisitCounter = drOpdValidityParameter.GetString(19)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(20) Then
                        dDto.DefaultPatientType = drOpdValidityParameter.GetString(20)
                    End If

                    If Not drOpdValidityParameter.IsDBNull(21) Then
                        ' GetValue hands back the provider's Object value, here Oracle numbers,
                        ' which are converted implicitly to the type of the target property.
                        dDto.NursesBackDateEditInHours = drOpdValidityParameter.GetValue(21)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(22) Then
                        dDto.IPList = drOpdValidityParameter.GetValue(22)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(23) Then
                        dDto.EnableIpMedcRequest = IIf(drOpdValidityParameter.GetString(23) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(24) Then
                        dDto.EnableDrugSchedule = IIf(drOpdValidityParameter.GetString(24) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(25) Then
                        dDto.IsOnceOnlyDrug = IIf(drOpdValidityParameter.GetString(25) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(26) Then
                        dDto.EnablePACSButton = IIf(drOpdValidityParameter.GetString(26) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(27) Then
                        dDto.CentralHospital = IIf(drOpdValidityParameter.GetString(27) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(28) Then
                        ' CPN_CAREDESKIDLE has no NVL default, so a null leaves the idle-timeout
                        ' property at its default.
                        dDto.IdleTimoutMinutesCareDesk = drOpdValidityParameter.GetValue(28)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(29) Then
                        dDto.DichargeHours = drOpdValidityParameter.GetValue(29)
                    End If

                    If Not drOpdValidityParameter.IsDBNull(30) Then
                        ' HOC_CASAPPSLOTTIMEFORMAT defaults to '24' in the SQL and is copied
                        ' as-is, so this property receives text such as "24", not a parsed number.
                        dDto.TimeformatCAS = drOpdValidityParameter.GetValue(30)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(31) Then
                        dDto.HidePrescColumns = IIf(drOpdValidityParameter.GetString(31) = "Y", True, False)
                    End If

                    ' The four MELD columns have no NVL in the query; they are copied as strings
                    ' when present and otherwise left unset.
                    If Not drOpdValidityParameter.IsDBNull(32) Then
                        dDto.MeldCreatinine = drOpdValidityParameter.GetString(32)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(33) Then
                        dDto.MeldBilirubin = drOpdValidityParameter.GetString(33)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(34) Then
                        dDto.MeldINR = drOpdValidityParameter.GetString(34)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(35) Then
                        dDto.MeldSodium = drOpdValidityParameter.GetString(35)
                    End If
                    ' Ordinal 37 maps to the hidedynforms alias, which defaults to 'N' in the SQL.
                    If Not drOpdValidityParameter.IsDBNull(37) Then
                        dDto.HideDynForms = IIf(drOpdValidityParameter.GetString(37) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(38) Then
                        dDto.PacsLinkFormat = drOpdValidityParameter.GetString(38)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(39) Then
                        dDto.MRDBlockDays = drOpdValidityParameter.GetValue(39)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(40) Then
                        dDto.AutoReqConversion = IIf(drOpdValidityParameter.GetString(40) = "Y", True, False)
                    End If

                    If Not drOpdValidityParameter.IsDBNull(41) Then
                        dDto.ShowTimeWiseTabresult = IIf(drOpdValidityParameter.GetString(41) = "Y", True, False)
                    End If

                    If Not drOpdValidityParameter.IsDBNull(42) Then
                        ' This flag is stored as the raw 'Y'/'N' text rather than a Boolean, so
                        ' consumers of HideDrHomePageData must compare the string themselves.
                        dDto.HideDrHomePageData = drOpdValidityParameter.GetString(42)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(43) Then
                        dDto.DiseasAnalysisPath = drOpdValidityParameter.GetString(43)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(44) Then
                        ' HOC_NAME is read with GetValue rather than GetString, leaving the
                        ' conversion to the property assignment.
                        dDto.HospitalName = drOpdValidityParameter.GetValue(44)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(45) Then
                        dDto.ShowUserLog = IIf(drOpdValidityParameter.GetString(45) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(46) Then
                        dDto.LoadHospitalHeadInDS = IIf(drOpdValidityParameter.GetString(46) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(47) Then
                        ' The If operator (not IIf) is used here, and it yields the Integer 1 for
                        ' "Y" and 0 otherwise, not a Boolean.
                        dDto.CentralStore = If(drOpdValidityParameter.GetString(47) = "Y", 1, 0)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(48) Then
                        dDto.CheckMedGen = IIf(drOpdValidityParameter.GetString(48) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(49) Then
                        ' HON_DECIMAL defaults to 2 in the SQL when null, so the DTO receives 2 in
                        ' that case.
                        dDto.HospitalDecimal = drOpdValidityParameter.GetValue(49)
                    End If

                    If Not drOpdValidityParameter.IsDBNull(50) Then
                        ' ShowNSIplist receives the raw 'Y'/'N' value through GetValue, not a
                        ' Boolean conversion.
                        dDto.ShowNSIplist = drOpdValidityParameter.GetValue(50)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(51) Then
                        dDto.Checkdynentry = IIf(drOpdValidityParameter.GetString(51) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(52) Then
                        ' ENABLECEED is passed through as text, defaulting to 'N' in the query.
                        dDto.EnableCeed = drOpdValidityParameter.GetString(52)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(53) Then
                        dDto.DeptwiseTemplates = IIf(drOpdValidityParameter.GetString(53) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(54) Then
                        dDto.physioadvancebookingonschedule = IIf(drOpdValidityParameter.GetString(54) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(55) Then
                        dDto.physioipautoscheduledefault = IIf(drOpdValidityParameter.GetString(55) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(56) Then
                        dDto.physiodocde = drOpdValidityParameter.GetString(56)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(57) Then
                        dDto.DrQualificationNewline = drOpdValidityParameter.GetString(57)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(58) Then
                        ' The outlet name and code come from the outer-joined OUTLET table and are
                        ' null whenever no outlet matches B.OU_CODE.
                        dDto.OutletforChartReqst = drOpdValidityParameter.GetString(58)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(59) Then
                        dDto.OuCodeForChartReqst = drOpdValidityParameter.GetString(59)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(60) Then
                        dDto.ShowReferenceDisSumList = IIf(drOpdValidityParameter.GetString(60) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(61) Then
                        dDto.ShowTransDisSumList = IIf(drOpdValidityParameter.GetString(61) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(62) Then
                        ' RadPrintFormat defaults to 'N' in the SQL and is copied as a string, so
                        ' any other stored code reaches the DTO unchanged.
                        dDto.RadPrintFormatOption = drOpdValidityParameter.GetString(62)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(63) Then
                        dDto.ShowPatientTypeInList = drOpdValidityParameter.GetString(63)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(64) Then
                        dDto.chkGenericnameonly = IIf(drOpdValidityParameter.GetString(64) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(65) Then
                        dDto.ShowAdmitDateInList = drOpdValidityParameter.GetString(65)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(66) Then
                        dDto.HideInvgstPrescRates = drOpdValidityParameter.GetString(66)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(67) Then
                        dDto.Pharmacywisemedicine = IIf(drOpdValidityParameter.GetString(67) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(68) Then
                        dDto.EnableEauth = drOpdValidityParameter.GetString(68)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(69) Then
                        dDto.ConsultReqToMRD = drOpdValidityParameter.GetString(69)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(70) Then
                        dDto.HmsPath = drOpdValidityParameter.GetString(70)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(71) Then
                        dDto.Docwisepatremarks = drOpdValidityParameter.GetString(71)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(72) Then
                        ' The six CPC_DsPresc*NonMand columns have no NVL default in the query, so
                        ' a null leaves the matching Boolean at its default; otherwise "Y" gives
                        ' True.
                        dDto.DsPrescDosNonMand = IIf(drOpdValidityParameter.GetString(72) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(73) Then
                        dDto.DsPrescUomNonMand = IIf(drOpdValidityParameter.GetString(73) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(74) Then
                        dDto.DsPrescRouteNonMand = IIf(drOpdValidityParameter.GetString(74) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(75) Then
                        dDto.DsPrescRmrkNonMand = IIf(drOpdValidityParameter.GetString(75) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(76) Then
                        dDto.DsPrescPeriodNonMand = IIf(drOpdValidityParameter.GetString(76) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(77) Then
                        dDto.DsPrescTotQtyNonMand = IIf(drOpdValidityParameter.GetString(77) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(78) Then
                        dDto.ReadytoViewSMS = drOpdValidityParameter.GetString(78)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(79) Then
                        ' hon_smsresenthr defaults to 0 in the SQL when null, so the resend limit
                        ' is 0 hours in that case.
                        dDto.SMSResendTimeLimitInHrs = drOpdValidityParameter.GetValue(79)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(80) Then
                        dDto.ShowRemarksinAllergy = IIf(drOpdValidityParameter.GetString(80) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(81) Then
                        dDto.DsApprDateInstDisDate = IIf(drOpdValidityParameter.GetString(81) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(82) Then
                        ' HOC_ADDMODE is copied as its raw text, defaulting to 'N'.
                        dDto.hospitalAddMode = drOpdValidityParameter.GetString(82)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(83) Then
                        dDto.ShowOtherDiagnosis = IIf(drOpdValidityParameter.GetString(83) = "Y", True, False)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(84) Then
                        dDto.DrugScheduleQtyCheck = drOpdValidityParameter.GetString(84)
                    End If
                    If Not drOpdValidityParameter.IsDBNull(85) Then
                        ' Ordinal 85 is the last column in the select list, ChatBotDeptGroup.
                        dDto.ChatBotDeptGroup = drOpdValidityParameter.GetString(85)
                    End If

                End While
            End Using

            ' The connection is closed only on the success path; the Finally block disposes it in
            ' every case, including after an exception.
            oleDbcon.Close()
            Return dDto
        Catch ex As Exception
            ' The log entry combines class name, method name, exception message and the current
            ' request's raw URL. Building it reads HttpContext.Current.Request, so this handler
            ' relies on the call running inside a web request.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing lets callers tell a failed load apart from a query that ran but
            ' returned no rows.
            Return Nothing
        Finally
            ' Disposing the command and connection in Finally runs whether the method returned
            ' normally or from the Catch block.
            oleDbCmd.Dispose()
            oleDbcon.Dispose()
        End Try
    End Function


End Class
