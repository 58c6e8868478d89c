' Loads one hospital's configuration from the HOSPITAL, clinical parameter, outpatient parameter
' and OUTLET tables in a single query and copies it into a HospitalSettingsDto. The connection
' string, the schema prefix for the clinical parameter table and the error log all come from an
' AppSettings instance. The current web session supplies two inputs: whether the user is on the
' public network, which chooses the image path, and the hospital code when the caller passes none.
' Each selected column is read back by its position and mapped onto one DTO property, many of them
' turned from 'Y'/'N' text into Booleans. The method needs a live HttpContext with a session, and
' it returns Nothing instead of throwing when anything fails.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class SettingsDAL
    ''' <summary>
    ''' An empty HospitalCode, the default, makes the query filter on the hoCode value held in the
    ''' session. A non-empty code is used as given.
    ''' </summary>
    Function GetHospitalSettings(Optional ByVal HospitalCode As String = "") As Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        ' This one instance supplies the connection string, the clinical user prefix used in FROM,
        ' and the log writer used in the Catch block.
        Dim oAppSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings


        ' The connection and command are created outside the Try so that the Finally block can
        ' dispose them whether the query succeeds or fails.
        Dim oOleDbCon As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim sQuery As String = ""

        ' Properties are set only for columns that come back non-null. Any property whose column
        ' is null, and every property when no row matches, keeps the value the DTO's constructor
        ' gave it.
        Dim objHospitalSettings As Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        objHospitalSettings = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto

        ' Defaults to "N" so that, with no session flag, the decode in the query picks the
        ' internal web image path.
        Dim IsPublicNetwork As String = "N"
        Try
            ' GetConnectionString is called inside the Try, so a bad or missing connection string
            ' is logged and turned into a Nothing return like any other failure.
            oOleDbCon.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbCon.Open()
            ' For primary (clinical) db get casdata.clinicalparam else casbckp.clinicalparam. 
            ' Clinical parameters always prefix with module (CLN in case of clinical)
            sClinicalUser = oAppSettings.GetClinicalUser()
            ' sClinicalUser is assigned here rather than declared, so its value outlives this
            ' call. It is concatenated directly in front of CLINICALPARAM with no separator added,
            ' so it must carry its own schema qualifier.
            oOleDbCommand.Connection = oOleDbCon

            ' HttpContext.Current and its Session must both exist, so the method only works inside
            ' a web request that has session state. The session value is used as stored; only "Y"
            ' changes the result of the decode.
            If Not IsNothing(HttpContext.Current.Session("IsPublicNetwork")) Then
                IsPublicNetwork = HttpContext.Current.Session("IsPublicNetwork")
            End If

            ' OleDb binds "?" placeholders by position, not by name. Each AddWithValue call
            ' therefore has to follow the same order as the placeholders in the text: first the
            ' network flag in this select list, then the hospital code in the WHERE clause.
            sQuery = " SELECT A.HOC_FTP_IMAGEPATH, "
            sQuery += "       A.HOC_FTP_USERNAME, "
            sQuery += "       A.HOC_FTP_PASSWORD, "
            ' The decode gives the public image path only when the flag is 'Y', and falls back to
            ' the internal path when the public one is null. With the flag 'Y' and a null public
            ' path the column is the internal path; with the flag 'N' it is always the internal
            ' path. Column 96 holds the public-or-internal value regardless of the flag.
            sQuery += "       decode(?,'Y',nvl(A.HOC_PUBLICWEBIMAGEPATH,A.HOC_WEB_IMAGEPATH),A.HOC_WEB_IMAGEPATH) HOC_WEB_IMAGEPATH, "
            ' Added right after the first "?" is appended, so this value is bound to the
            ' placeholder in the decode.
            oOleDbCommand.Parameters.AddWithValue("@IsPublicNetwork", IsPublicNetwork)

            ' From here on, the position of each column in this list is its index in the reader
            ' loop below. Inserting or removing a column in the middle shifts every later index,
            ' and each IsDBNull, GetString and GetValue call after it must be renumbered.
            sQuery += "       A.HO_CODE, "
            ' NVL gives each flag a default when the clinical parameter row is missing or the
            ' column is null. INVGST_REQUEST defaults to 'Y', most others default to 'N', and the
            ' reader then sees no null.
            sQuery += "       nvl(B.INVGST_REQUEST,'Y') INVGST_REQUEST , "
            sQuery += "       nvl(B.DIAGNOSIS,'N') DIAGNOSIS, "
            sQuery += "       nvl(B.MED_REQUEST,'N') MED_REQUEST, "
            sQuery += "       nvl(B.UNIT_TEMP,'F') UNIT_TEMP, "
            sQuery += "       nvl(B.MED_VALID,'N') MED_VALID, "
            sQuery += "       nvl(B.GEN_VALID,'N') GEN_VALID, "
            sQuery += "       nvl(B.INVGST_VALID,'N') INVGST_VALID, "
            sQuery += "       A.PACS_USNAME,  "
            sQuery += "       A.PACS_PWD, "
            sQuery += "       NVL(B.PACS_RESULT_LINK,'') PACS_RESULT_LINK,"
            ' AppMode is read from the outpatient parameter view and defaults to 'T', which the
            ' reader maps to DisplayTime.
            sQuery += "       NVL(C.OPC_TOKEN_CHK,'T') AppMode,"
            sQuery += "       A.HOC_SENDERID, "
            sQuery += "       nvl(A.HON_ENABLE_ERX,0) HON_ENABLE_ERX, "
            ' A null financial month start becomes 4 here. The reader then also maps a stored 0 to
            ' 4.
            sQuery += "       NVL(HON_FMONTH,4) HON_FMONTH, "
            sQuery += "       OPCOUNTER_CNCODE, "
            ' Columns selected without NVL, such as the care desk idle value, the IP list and the
            ' nurse back-date hours, can reach the reader as null and leave their properties at
            ' the DTO default.
            sQuery += "       C.opc_ptcode,A.HON_NURSEBKEDTINHRS,B.CPC_IPLIST, "
            sQuery += "       nvl(B.IPMED_REQUEST,'N') IpMedReq,nvl(B.DRUG_SCHEDULE,'N') ENABLEDRGSCH,"
            sQuery += "       NVL(B.CPC_ONCEONLYDRUGS,'N') ONCEONLY,NVL(B.CPC_PACSDISPLAY,'N') PACSDISPLAY, "
            sQuery += "       nvl(A.HOC_CENTRALHOSPITAL,'N')HOC_CENTRALHOSPITAL,B.CPN_CAREDESKIDLE, "
            sQuery += "       nvl(B.CPC_DISDATAEDITHRS,0) CPC_DISDATAEDITHRS, NVL(A.HOC_CASAPPSLOTTIMEFORMAT,'24') HOC_CASAPPSLOTTIMEFORMAT,  "
            sQuery += "       NVL(B.CPC_HIDEPRESCCOLUMN,'N') HidePrescColumn, CPC_MELDCREATININE, CPC_MELDBILIRUBIN, CPC_MELDINR, CPC_MELDSODIUM, "
            sQuery += "       nvl(B.CPC_PRESCTEMPLATESELECTION,'N') PRESCTEMPSTYLE,nvl(B.CPC_HIDEDYNFORMS,'N')hidedynforms, "
            sQuery += "       NVL(B.PACS_RESULT_FORMAT,'') PACS_RESULT_FORMAT, "
            sQuery += "       NVL(B.MRD_BLOCKDATA,0) MRD_BLOCKDATA,  "
            sQuery += "       NVL(B.CPC_AUTOREQCOVERSION  ,'N') AUTOREQCOVERSION, "
            sQuery += "       NVL(B.CPC_SHOWTIMEWISETABRESULT,'N') SHOWTIMEWISETABRESULT,NVL(B.CPC_HideHomepagedet,'N') CPC_HideHomepagedet, B.DISEASEANALYSISPATH,	"
            sQuery += "       HOC_NAME as HospName, "
            sQuery += "       nvl(CPC_ShowUserLog,'N') as ShowUserLog, "
            sQuery += "       NVL(B.DISCHARGE_HEAD,'N') as DischargeHead,NVL(A.HOC_CENTRALSTORE,'N') HOC_CENTRALSTORE,"
            sQuery += "       NVL(B.CPC_GENFIRSTPRESCPRINT,'N') as GENFIRSTPRESCPRINT,NVL(HON_DECIMAL,2) HON_DECIMAL, "
            sQuery += "       NVL(B.cpc_shownsemriplist,'N') as ShowNSIpList, NVL(B.CPC_DynFormUserlock,'N') as DynFormUserlock,  NVL(A.HOC_ENABLECEED,'N') as ENABLECEED, "
            sQuery += "       NVL(B.CPC_DSDEPTWISETEMPLATE,'N') as DeptwiseTemplates,"
            sQuery += "       NVL(B.CPC_PhysioAdvanceBookReq,'N') as PhysioAdvanceBookReq,NVL(B.CPC_AUTOSCHEDULEIPDEFAULT ,'N') as PHYSIOAUTOSCHEDULEIPDEFAULT,NVL(B.PHYSIODO_CODE,'') as PHYSIOTHERAPIST, "
            sQuery += "       nvl(QUALI_NEWLINE,'N') QUALI_NEWLINE,   "
            sQuery += "        OUTLET.OUC_DESC OutletName,OUTLET.OU_CODE OuletCode,    "
            sQuery += "       NVL(B.CPC_SHOWREFDISSUMLIST,'N') as ShowReferenceDisSumList,"
            sQuery += "       NVL(B.CPC_SHOWTRNSDISSUMLIST,'N') as ShowTransDisSumList,"
            sQuery += "       NVL(B.CPC_RADPRINTFORMAT,'N') as RadPrintFormat,"
            sQuery += "       NVL(B.CPC_SHOWPATTYPE,'N') as ShowPatientType ,"
            sQuery += "       NVL(B.CPC_GENONLYPRESCPRINT,'N') as GENONLYPRESCPRINT, "
            sQuery += "       NVL(B.CPC_SHOWADMDATEINIPLIST,'N') as ShowAdmitDateInList, "
            sQuery += "       NVL(B.CPC_HIDERATESINEMR,'N') as HideRatesInEMR, "
            sQuery += "       NVL(B.CPC_PHARMACYWISEMEDICINE,'N') as Pharmacywisemedi, "
            sQuery += "       NVL(B.CPC_EnableEauth,'N') as EnableEauth, "
            sQuery += "       NVL(B.CPC_CONSULTATIONREQTOMRD,'N') as ConsultReqToMRD, "
            sQuery += "       A.HOC_HMSSPATH ,"
            sQuery += "       NVL(B.CPC_DOCWISEPATIENTREMARKS,'N') as DocwisePatientRemarks, "
            sQuery += "       CPC_DsPrescDosNonMand,CPC_DsPrescUomNonMand,CPC_DsPrescRouteNonMand,CPC_DsPrescRmrkNonMand,CPC_DsPrescPeriodNonMand,CPC_DsPrescTotQtyNonMand, "
            sQuery += "       NVL(A.hoc_readytoviewsms,'N') as ReadytoViewSMS, "
            sQuery += "       NVL(A.hon_smsresenthr,0) as SMSResendTimeLimitInHrs, "
            sQuery += "       NVL(B.CPC_REMARKSINALLERGY ,'N') as ShowRemarkinAllergy,"
            sQuery += "       NVL(B.CPC_DsApprDateInstDisDate ,'N') as DsApprDateInstDisDate, NVL(A.HOC_ADDMODE,'N') HOC_ADDMODE,   "
            sQuery += "       NVL(CPC_SHOWOTHERDIAGINPRESC,'N') SHOWOTHERDIAG,"
            sQuery += "       NVL(CPC_MEDREQQTYCHECK,'N') DrugScheduleQtyCheck,B.CPC_OUCODE, "
            sQuery += "       NVL(hoc_stkissuewithtax,'Y') TaxIncludedInStockValue,B.EMERGENCY_PHNO,B.HOS_SLOGAN,nvl(B.BIOPSYINFO_DISPLAY,'N') BIOPSYINFO_DISPLAY, "
            sQuery += "       nvl(B.CPC_PACSLINKPUBLIC,'N') CPC_PACSLINKPUBLIC,nvl(CPC_ENABLEACTIVEMEDIPPRESC,'N') CPC_ENABLEACTIVEMEDIPPRESC ,nvl(CPC_RENAMEDOSAGEUOM,'N') CPC_RENAMEDOSAGEUOM  ,"
            sQuery += "      B.CPC_PATNOVALUEINPACS,nvl(B.cpc_AutoDrugSchedule,'N') cpc_AutoDrugSchedule,NVL(cpc_IPPrescSchSeparateEachOrdr,'N') SeparateDrgSchedule, "
            sQuery += "      nvl(A.HOC_PUBLICWEBIMAGEPATH,A.HOC_WEB_IMAGEPATH) HOC_PUBLICWEBIMAGEPATH,B.CPD_DSAccessDatefrom,nvl(B.CPC_DischargeMedReqtoNS,'N') CPC_DischargeMedReqtoNS,nvl(cpn_progressnoteseditdays,0)cpn_progressnoteseditdays  "
            ' Uses old Oracle join syntax. HOSPITAL is inner-joined to the outpatient parameter
            ' view on hospital code. The clinical parameter table, marked (+), is optional, so a
            ' hospital with no clinical parameter row still returns a row with nulls, and those
            ' nulls fall to the NVL defaults above.
            sQuery &= "  FROM HOSPITAL A, " & sClinicalUser & "CLINICALPARAM B,VW_OPPARAM C,OUTLET where "
            ' The (+) on b.MH_CODE keeps the outpatient parameter row even when the clinical
            ' parameter table has no match.
            sQuery += " b.MH_CODE(+)=C.MH_CODE "
            sQuery += " AND A.HO_CODE=C.MH_CODE "
            ' Both branches append the same predicate and bind exactly one value, so the query
            ' always has two placeholders. Only the source of the code differs.
            If HospitalCode.Length > 0 Then
                sQuery &= " AND C.MH_CODE=? "
                oOleDbCommand.Parameters.AddWithValue("@HospitalCode", HospitalCode)
            Else
                ' Convert.ToString turns a missing session entry into an empty string, so the
                ' query still runs and simply matches no row instead of throwing here.
                sQuery &= " AND C.MH_CODE=?  "
                oOleDbCommand.Parameters.AddWithValue("@HospitalCode", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If
            ' OUTLET is also optional: a clinical parameter row with no outlet code, or one that
            ' matches no outlet, still returns, with null outlet name and code at indexes 58 and
            ' 59.
            sQuery += " AND  B.OU_CODE = OUTLET.OU_CODE(+) "
            oOleDbCommand.CommandText = sQuery

            ' The Using block closes the reader even when a conversion inside the loop throws,
            ' before control reaches the Catch.
            Using oReader As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader
                ' Every row overwrites the same DTO, so if the joins return several rows the last
                ' row's values stand. A null in a later row leaves the earlier row's value,
                ' because null columns are skipped.
                While oReader.Read
                    ' Each block follows the same pattern: skip a null column, otherwise copy it.
                    ' GetString needs the column to be character data, so a numeric column must be
                    ' read with GetValue instead.
                    If oReader.IsDBNull(0) = False Then
                        objHospitalSettings.FtpImagePath = oReader.GetString(0)
                    End If

                    If oReader.IsDBNull(1) = False Then
                        objHospitalSettings.FtpUserName = oReader.GetString(1)
                    End If

                    If oReader.IsDBNull(2) = False Then
                        objHospitalSettings.FtpPassword = oReader.GetString(2)
                    End If

                    If oReader.IsDBNull(3) = False Then
                        objHospitalSettings.WebImagePath = oReader.GetString(3)
                    End If

                    If oReader.IsDBNull(4) = False Then
                        objHospitalSettings.HospitalCode = oReader.GetString(4)
                    End If

                    If oReader.IsDBNull(5) = False Then
                        ' Only an exact uppercase "Y" gives True; "y", "N" or any other text gives
                        ' False.
                        objHospitalSettings.EnableInvgstRequest = IIf(oReader.GetString(5) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(6) = False Then
                        objHospitalSettings.MakeDiagnosisMandatory = IIf(oReader.GetString(6) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(7) = False Then
                        objHospitalSettings.SendMedRequestToPharmacy = IIf(oReader.GetString(7) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(8) = False Then
                        ' Kept as the raw letter. The query defaults it to "F" when the clinical
                        ' parameter row has none.
                        objHospitalSettings.DefaultUnitOfTemp = oReader.GetString(8)
                    End If

                    If oReader.IsDBNull(9) = False Then
                        objHospitalSettings.AlertOnMedicineGiven = IIf(oReader.GetString(9) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(10) = False Then
                        objHospitalSettings.AlertOnGenericGiven = IIf(oReader.GetString(10) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(11) = False Then
                        objHospitalSettings.AlertOnInvestgationGiven = IIf(oReader.GetString(11) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(12) = False Then
                        objHospitalSettings.PacsUserName = oReader.GetString(12)
                    End If

                    If oReader.IsDBNull(13) = False Then
                        objHospitalSettings.PacsPassword = oReader.GetString(13)
                    End If

                    If oReader.IsDBNull(14) = False Then
                        objHospitalSettings.PacsLink = oReader.GetString(14)
                    End If

                    If oReader.IsDBNull(15) = False Then
                        ' "T" selects DisplayTime and any other value selects DisplaySlot. Because
                        ' the query defaults null to "T", a hospital with no setting shows times.
                        objHospitalSettings.AppointmentMode = IIf(oReader.GetString(15) = "T", Core.HospitalSettingsDto.AppointmentModes.DisplayTime, Core.HospitalSettingsDto.AppointmentModes.DisplaySlot)
                    End If

                    If oReader.IsDBNull(16) = False Then
                        objHospitalSettings.HospitalSenderID = oReader.GetString(16)
                    End If
                    If oReader.IsDBNull(17) = False Then
                        ' GetValue returns the raw database number and is compared to 1 through
                        ' late binding. A stored 1 gives True; 0, 2 or any other value gives
                        ' False.
                        objHospitalSettings.Enable_eRx = IIf(oReader.GetValue(17) = 1, True, False)
                    End If
                    If oReader.IsDBNull(18) = False Then
                        ' A stored 0 and a null, through the NVL, both become 4. Any other value
                        ' is kept, so 7 stays 7. No range check is done, so a value outside 1 to
                        ' 12 passes through.
                        objHospitalSettings.FinYearStartingMonth = IIf(oReader.GetValue(18) = 0, 4, oReader.GetValue(18))
                    End If
                    If oReader.IsDBNull(19) = False Then
                        objHospitalSettings.OpVisitCounter = oReader.GetString(19)
                    End If
                    If oReader.IsDBNull(20) = False Then
                        objHospitalSettings.DefaultPatientType = oReader.GetString(20)
                    End If
                    If oReader.IsDBNull(21) = False Then
                        ' GetValue results are assigned without an explicit cast and are converted
                        ' to the property's type at assignment. A value that cannot convert
                        ' throws, and the method then returns Nothing.
                        objHospitalSettings.NursesBackDateEditInHours = oReader.GetValue(21)
                    End If
                    If oReader.IsDBNull(22) = False Then
                        objHospitalSettings.IPList = oReader.GetValue(22)
                    End If
                    If oReader.IsDBNull(23) = False Then
                        objHospitalSettings.EnableIpMedcRequest = IIf(oReader.GetString(23) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(24) = False Then
                        objHospitalSettings.EnableDrugSchedule = IIf(oReader.GetString(24) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(25) = False Then
                        objHospitalSettings.IsOnceOnlyDrug = IIf(oReader.GetString(25) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(26) = False Then
                        objHospitalSettings.EnablePACSButton = IIf(oReader.GetString(26) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(27) = False Then
                        objHospitalSettings.CentralHospital = IIf(oReader.GetString(27) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(28) = False Then
                        ' The value stays at the DTO default when the column is null, because the
                        ' query does not wrap it in NVL.
                        objHospitalSettings.IdleTimoutMinutesCareDesk = oReader.GetValue(28)
                    End If
                    If oReader.IsDBNull(29) = False Then
                        objHospitalSettings.DichargeHours = oReader.GetValue(29)
                    End If
                    If oReader.IsDBNull(30) = False Then
                        objHospitalSettings.TimeformatCAS = oReader.GetValue(30)
                    End If
                    If oReader.IsDBNull(31) = False Then
                        objHospitalSettings.HidePrescColumns = IIf(oReader.GetString(31) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(32) = False Then
                        objHospitalSettings.MeldCreatinine = oReader.GetString(32)
                    End If
                    If oReader.IsDBNull(33) = False Then
                        objHospitalSettings.MeldBilirubin = oReader.GetString(33)
                    End If
                    If oReader.IsDBNull(34) = False Then
                        objHospitalSettings.MeldINR = oReader.GetString(34)
                    End If
                    If oReader.IsDBNull(35) = False Then
                        objHospitalSettings.MeldSodium = oReader.GetString(35)
                    End If
                    ' The reader goes from index 35 to index 37, so the PRESCTEMPSTYLE column at
                    ' 36 is not copied to the DTO.
                    If oReader.IsDBNull(37) = False Then
                        objHospitalSettings.HideDynForms = IIf(oReader.GetString(37) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(38) = False Then
                        objHospitalSettings.PacsLinkFormat = oReader.GetString(38)
                    End If
                    If oReader.IsDBNull(39) = False Then
                        objHospitalSettings.MRDBlockDays = oReader.GetValue(39)
                    End If
                    If oReader.IsDBNull(40) = False Then
                        objHospitalSettings.AutoReqConversion = IIf(oReader.GetString(40) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(41) = False Then
                        objHospitalSettings.ShowTimeWiseTabresult = IIf(oReader.GetString(41) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(42) = False Then
                        ' Stored as the raw "Y"/"N" text from NVL, not converted to a Boolean as
                        ' the neighbouring flags are.
                        objHospitalSettings.HideDrHomePageData = oReader.GetString(42)
                    End If
                    If oReader.IsDBNull(43) = False Then
                        objHospitalSettings.DiseasAnalysisPath = oReader.GetString(43)
                    End If
                    If oReader.IsDBNull(44) = False Then
                        ' HospName comes from HOSPITAL, which is inner-joined, so it is filled
                        ' whenever a row comes back and the name is not null.
                        objHospitalSettings.HospitalName = oReader.GetValue(44)
                    End If
                    If oReader.IsDBNull(45) = False Then
                        objHospitalSettings.ShowUserLog = IIf(oReader.GetString(45) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(46) = False Then
                        objHospitalSettings.LoadHospitalHeadInDS = IIf(oReader.GetString(46) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(47) = False Then
                        ' Set to the number 1 or 0 rather than True or False, unlike most flags in
                        ' this loop.
                        objHospitalSettings.CentralStore = If(oReader.GetString(47) = "Y", 1, 0)
                    End If
                    If oReader.IsDBNull(48) = False Then
                        objHospitalSettings.CheckMedGen = IIf(oReader.GetString(48) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(49) = False Then
                        objHospitalSettings.HospitalDecimal = oReader.GetValue(49)
                    End If

                    If oReader.IsDBNull(50) = False Then
                        ' GetValue gives the "Y"/"N" text here, so the property receives the
                        ' letter through implicit conversion.
                        objHospitalSettings.ShowNSIplist = oReader.GetValue(50)
                    End If
                    If oReader.IsDBNull(51) = False Then
                        objHospitalSettings.Checkdynentry = IIf(oReader.GetString(51) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(52) = False Then
                        objHospitalSettings.EnableCeed = oReader.GetString(52)
                    End If
                    If oReader.IsDBNull(53) = False Then
                        objHospitalSettings.DeptwiseTemplates = IIf(oReader.GetString(53) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(54) = False Then
                        objHospitalSettings.physioadvancebookingonschedule = IIf(oReader.GetString(54) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(55) = False Then
                        objHospitalSettings.physioipautoscheduledefault = IIf(oReader.GetString(55) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(56) = False Then
                        objHospitalSettings.physiodocde = oReader.GetString(56)
                    End If
                    If oReader.IsDBNull(57) = False Then
                        objHospitalSettings.DrQualificationNewline = oReader.GetString(57)
                    End If
                    If oReader.IsDBNull(58) = False Then
                        ' Outlet name and code come from the optional OUTLET join and are null
                        ' when the clinical parameter row names no outlet.
                        objHospitalSettings.OutletforChartReqst = oReader.GetString(58)
                    End If
                    If oReader.IsDBNull(59) = False Then
                        objHospitalSettings.OuCodeForChartReqst = oReader.GetString(59)
                    End If
                    If oReader.IsDBNull(60) = False Then
                        objHospitalSettings.ShowReferenceDisSumList = IIf(oReader.GetString(60) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(61) = False Then
                        objHospitalSettings.ShowTransDisSumList = IIf(oReader.GetString(61) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(62) = False Then
                        objHospitalSettings.RadPrintFormatOption = oReader.GetString(62)
                    End If
                    If oReader.IsDBNull(63) = False Then
                        objHospitalSettings.ShowPatientTypeInList = oReader.GetString(63)
                    End If
                    If oReader.IsDBNull(64) = False Then
                        objHospitalSettings.chkGenericnameonly = IIf(oReader.GetString(64) = "Y", True, False)
                    End If
                    If oReader.IsDBNull(65) = False Then
                        objHospitalSettings.ShowAdmitDateInList = oReader.GetString(65)
                    End If
                    If oReader.IsDBNull(66) = False Then
                        objHospitalSettings.HideInvgstPrescRates = oReader.GetString(66)
                    End If

                    If oReader.IsDBNull(67) = False Then
                        objHospitalSettings.Pharmacywisemedicine = IIf(oReader.GetString(67) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(68) = False Then
                        objHospitalSettings.EnableEauth = oReader.GetString(68)
                    End If

                    If oReader.IsDBNull(69) = False Then
                        objHospitalSettings.ConsultReqToMRD = oReader.GetString(69)
                    End If
                    If oReader.IsDBNull(70) = False Then
                        objHospitalSettings.HmsPath = oReader.GetString(70)
                    End If
                    If oReader.IsDBNull(71) = False Then
                        objHospitalSettings.Docwisepatremarks = oReader.GetString(71)
                    End If

                    If oReader.IsDBNull(72) = False Then
                        ' The six prescription "non-mandatory" columns starting at index 72 are
                        ' selected without NVL. A null leaves the DTO default, and any value other
                        ' than "Y" gives False.
                        objHospitalSettings.DsPrescDosNonMand = IIf(oReader.GetString(72) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(73) = False Then
                        objHospitalSettings.DsPrescUomNonMand = IIf(oReader.GetString(73) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(74) = False Then
                        objHospitalSettings.DsPrescRouteNonMand = IIf(oReader.GetString(74) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(75) = False Then
                        objHospitalSettings.DsPrescRmrkNonMand = IIf(oReader.GetString(75) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(76) = False Then
                        objHospitalSettings.DsPrescPeriodNonMand = IIf(oReader.GetString(76) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(77) = False Then
                        objHospitalSettings.DsPrescTotQtyNonMand = IIf(oReader.GetString(77) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(78) = False Then
                        objHospitalSettings.ReadytoViewSMS = oReader.GetString(78)
                    End If

                    If oReader.IsDBNull(79) = False Then
                        ' The query defaults this to 0, so a hospital with no setting gets a
                        ' resend limit of zero hours.
                        objHospitalSettings.SMSResendTimeLimitInHrs = oReader.GetValue(79)
                    End If

                    If oReader.IsDBNull(80) = False Then
                        objHospitalSettings.ShowRemarksinAllergy = IIf(oReader.GetString(80) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(81) = False Then
                        objHospitalSettings.DsApprDateInstDisDate = IIf(oReader.GetString(81) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(82) = False Then
                        objHospitalSettings.hospitalAddMode = oReader.GetString(82)
                    End If

                    If oReader.IsDBNull(83) = False Then
                        objHospitalSettings.ShowOtherDiagnosis = IIf(oReader.GetString(83) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(84) = False Then
                        objHospitalSettings.DrugScheduleQtyCheck = oReader.GetString(84)
                    End If
                    If oReader.IsDBNull(85) = False Then
                        ' This is the outlet code from the clinical parameter table itself, index
                        ' 85, distinct from the OUTLET table's code read at index 59.
                        objHospitalSettings.OutletForEMRReq = oReader.GetString(85)
                    End If
                    If oReader.IsDBNull(86) = False Then
                        ' The query defaults this to "Y", so stock values count as tax-inclusive
                        ' unless the hospital stores something else.
                        objHospitalSettings.TaxIncludedInStockValue = oReader.GetString(86)
                    End If

                    If oReader.IsDBNull(87) = False Then
                        objHospitalSettings.EmergencyPhoneNumber = oReader.GetString(87)
                    End If

                    If oReader.IsDBNull(88) = False Then
                        objHospitalSettings.HospitalSlogan = oReader.GetString(88)
                    End If

                    If oReader.IsDBNull(89) = False Then
                        objHospitalSettings.DisplayBiopsyInfo = oReader.GetString(89)
                    End If

                    If oReader.IsDBNull(90) = False Then
                        objHospitalSettings.PacsLinkPublic = oReader.GetString(90)
                    End If
                    If oReader.IsDBNull(91) = False Then
                        objHospitalSettings.EnableActiveMedIPPresc = oReader.GetString(91)
                    End If
                    If oReader.IsDBNull(92) = False Then
                        objHospitalSettings.RenameDosageUOM = oReader.GetString(92)
                    End If

                    If oReader.IsDBNull(93) = False Then
                        ' No NVL is applied to this column in the query, so a null keeps the DTO
                        ' default, and any text other than "Y" gives False.
                        objHospitalSettings.PatNoValueinPACS = IIf(oReader.GetString(93) = "Y", True, False)
                    End If

                    If oReader.IsDBNull(94) = False Then
                        objHospitalSettings.AutoDrugSChedule = oReader.GetString(94)
                    End If
                    If oReader.IsDBNull(95) = False Then
                        objHospitalSettings.SeparateDrgSchedule = oReader.GetString(95)
                    End If


                    ' Index 96, the public image path, is already folded into index 3 by the
                    ' decode and is not read again. The loop continues at the access-from date.
                    If oReader.IsDBNull(97) = False Then
                        ' GetDateTime requires the column to hold a date type; a text value here
                        ' throws and the whole call returns Nothing.
                        objHospitalSettings.dDsAccessFrom = oReader.GetDateTime(97)
                    End If

                    If oReader.IsDBNull(98) = False Then
                        objHospitalSettings.SendDischargeMedReqToNS = oReader.GetString(98)
                    End If
                    If oReader.IsDBNull(99) = False Then
                        ' The query defaults a null to 0, which the DTO receives as zero edit
                        ' days.
                        objHospitalSettings.ProgressNotesEditdays = oReader.GetValue(99)
                    End If
                End While

            End Using
            ' Closes the connection before returning. The Finally block still disposes both the
            ' command and the connection afterwards.
            oOleDbCon.Close()
            Return objHospitalSettings
        Catch ex As Exception
            ' The log line holds the class name, method name, exception message and the request's
            ' raw URL, so this Catch also needs a current HttpContext. Any failure, whether
            ' connection, query, session access or a column conversion, ends here.
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
               & " : " & Reflection.MethodBase.GetCurrentMethod().Name _
               & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
               & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on any error, not a partly filled DTO, so they must check for
            ' Nothing before reading settings.
            Return Nothing
        Finally
            ' Runs after both the normal return and the error return, so the command and
            ' connection are released on every path.
            oOleDbCommand.Dispose()
            oOleDbCon.Dispose()
        End Try
    End Function


End Class
