' Loads one doctor's configuration by running a single query that joins the clinical-schema
' pharmacysettings table with doctor and speciality, filtered by the doctor code and the session's
' hoCode. It then copies the columns by position into a DoctorSettingsDto. Most columns are
' wrapped in NVL in the SQL, so the reader can take them without null checks, and only the bare
' columns are guarded. AppSettings supplies the connection string, the schema prefix and the error
' log. Any exception is logged and turns into a Nothing result, and the command and connection are
' disposed on both paths.
Imports System.Text
Imports System.Data.OleDb
Imports System.Web

Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class SettingsDAL

#Region "Doctor Settings"
      'Function Added in Db for Dr Settings
      Public Function GetDoctorSettings(ByVal DoCode As String) As DoctorSettingsDto
          ' AppSettings is used for three things here: the connection string, the schema prefix
          ' put in front of the settings table, and SaveTextToFile logging in the Catch block.
          Dim mySettings As New AppSettings
          Dim dtoSettings As DoctorSettingsDto
          Dim cmd As New OleDbCommand
          Dim conn As New OleDbConnection
          Dim DrSettings As DoctorSettingsDto
          Dim sQueryString As String = ""
          Dim sConnectionString As String
          ' The DTO is created before the query runs. If no row matches, the caller gets a DTO
          ' holding only its default values. Nothing is returned only from the Catch path.
          dtoSettings = New DoctorSettingsDto
          Try
              sConnectionString = mySettings.GetConnectionString()
              conn.ConnectionString = sConnectionString
              conn.Open()
              ' The value is concatenated straight in front of "pharmacysettings" with no
              ' separator added, so whatever it holds becomes part of the table name as it is.
              sClinicalUser = mySettings.GetClinicalUser
              cmd.Connection = conn
              ' The order of the selected expressions is the contract for the ordinal reads below.
              ' Inserting or removing a column here shifts every later GetString/GetValue index by
              ' one. The reader must be updated in step with this list.
              sQueryString = " Select A.PH_CODE, A.DO_CODE, nvl(A.SHOW_ALL_MEDICINE,'N') SHOW_ALL_MEDICINE, nvl(A.SHOW_ALL_GENERIC,'N') SHOW_ALL_GENERIC, "
              ' BlockHOUR folds days and hours into one total. For example, BLOCK_DATA = 2 and
              ' BLOCK_HOUR = 5 give 2*24 + 5 = 53, and both NULL gives 0.
              sQueryString = sQueryString + " nvl(A.DATA_ACCESSDAYS,100) DATA_ACCESSDAYS, (nvl(A.BLOCK_DATA,0)*24)+ nvl(A.BLOCK_HOUR,0) BlockHOUR, "
              ' BLOCK_DATA and BLOCK_HOUR are selected again on their own (ordinals 8 and 9), next
              ' to the combined BlockHOUR at ordinal 5.
              sQueryString = sQueryString + " nvl(A.IDLE_SECOND,0) IDLE_SECOND, NVL(ADVICE_NUMBER_CALC_AUTO,'N') ADVICE_NUMBER_CALC_AUTO, NVL(BLOCK_DATA,0) BLOCK_DATA, "
              sQueryString = sQueryString + " NVL(BLOCK_HOUR,0) BLOCK_HOUR , nvl(A.DIAGHISTORY_TREATSUMMARY,0) DIAGHISTORY_TREATSUMMARY, nvl(FILTER_OPTION,'A') FILTER_OPTION,"
              ' PH_CODE_IP is the second column left without NVL, at ordinal 15. FixedConsultPanel
              ' defaults to 0 and SHOW_ALL_DIGNOSIS defaults to 'Y', unlike the 'N' default used
              ' by most flags.
              sQueryString = sQueryString + " nvl(A.EXTMEDICINE_DEFAULT,'N') EXTMEDICINE_DEFAULT,nvl(A.FixedConsultPanel,0) FixedConsultPanel,nvl(A.SHOW_ALL_DIGNOSIS,'Y') SHOW_ALL_DIGNOSIS,A.PH_CODE_IP,nvl(A.PSC_MEDREQTONS,'N') MedRequest,  "
              sQueryString = sQueryString + " nvl(A.PSC_AlleryDisplay,'N') AllergyDisplay,"
              sQueryString = sQueryString + " nvl(A.psc_DynDataDispSent,'N') DynamicMasterDataInSentence,NVL(PSC_ICDMANDATORY,'N') DocDiagMandatory,NVL(PSC_OTHERDIAGMANDATORY,'N') OtherDiagMandatory , "
              sQueryString = sQueryString + " nvl(A.PSC_IpAdviceSelection,'N') AutoPrescSelection,"
              sQueryString = sQueryString + " nvl(A.psc_Drugmarkwithouttime,'N') DrugMarkWithoutTime,"
              sQueryString = sQueryString + " nvl(A.PSC_NSLISTSELECT,'N') NsListSelect,NVL(A.PSC_HIDEOPRESULT,'N') HIDEOPRESULT,NVL(A.PSC_HIDEPRESCCOLUMN,'N') HIDEPRESCCOLUMN, "
              sQueryString = sQueryString + " NVL(A.PSC_PRESCMANDATORYCOL,'N') PRESCMANDATORYCOLUMN,NVL(A.PSC_HIDEDIAGNOSISMSG,'N') HIDEDIAGMSG ,"
              sQueryString = sQueryString + "  NVL(A.PSC_HIDEVERBALANDDRUG,'N') HIDEVERBALANDDRUGSTATUS,NVL(A.PSC_SETPRESCSTATUSCOLOR,'N') PRESCSTATCOLOR, "
              ' The alias psc_ExtAdmRef is read by name further down (ordinal 31). The same source
              ' column is selected again under the alias EXTADMREF at ordinal 56.
              sQueryString = sQueryString + " nvl(A.PSC_REFERTRANSPATIENT,'N') ReferTransPatient,nvl(psc_ExtAdmRef,'N') psc_ExtAdmRef, "
              sQueryString = sQueryString + " NVL(A.PSC_LOADIPPRESC,'N') LOADIPPRESC, NVL(A.PSC_ALLERGMANDAT,'N') ALLERGYMANDATORY,"
              ' The two NVL expressions after PTLST_REFRESH have no alias, so they can only be
              ' read by position (ordinals 35 and 36).
              sQueryString = sQueryString + " nvl(PTLST_REFRESH,'N') as PTLST_REFRESH ,   NVL(A.PSC_SHOWALLTPRVALUES,'N'),NVL(A.PSC_DRUGMARKCONSUMABLE,'N'),"
              sQueryString = sQueryString + " NVL(A.DIGITAL_SIGN_NEEDED,'N') DigitalsignNeeded, "
              ' When no caption is stored, the literal 'Doctor Name' is returned as the label
              ' text.
              sQueryString = sQueryString + " NVL(A.PSC_DRCAPTION,'Doctor Name') DoctorCaption, "
              sQueryString = sQueryString + " NVL(A.PSC_manageFavdisplay ,'N') as ManagFavDisplay, "
              sQueryString = sQueryString + " NVL(A.psc_HideIPPrescschtime ,'N') as HideIPPrescschtime ,"
              sQueryString = sQueryString + " NVL(A.PSC_ENABLETEXTSELECTION ,'N') as EnableTextselect, "
              sQueryString = sQueryString + " NVL(A.PSC_SHOWSTORESTOCK,'N') AS STORESTOCKDISPLAY, "
              sQueryString = sQueryString + "  NVL(A.PSC_HIDESECLINEVITALS,'N') AS hideseclinevitals,"
              ' The template style is numeric and defaults to 1, not to a Y/N flag.
              sQueryString = sQueryString + " NVL(A.PSN_PRESCTEMPLATESTYLE,1) PRESCTEMPLATESTYLE, "
              sQueryString = sQueryString + " NVL(A.PSC_REMARKDOSAGEMANDAT,'N') REMARKSDOSAGEMANDATORY, "
              sQueryString = sQueryString + " NVL(PSC_PRESCREGLANG,'N') PRESCREGLANG, "
              sQueryString = sQueryString + " NVL(PSC_ICDWISEPROC,'N') ICDWISEPROC, "
              sQueryString = sQueryString + " NVL(PSC_AGGRPCHK,'N') AGEGRPMEDBLOCK, "
              sQueryString = sQueryString + " NVL(PSC_SHOWSIGNIFICANTDATA,'N') ShowSignificantData, "
              sQueryString = sQueryString + " NVL(PSC_ENABLEPROCRATEEDIT,'N') EditProInvestRateEdit, "
              sQueryString = sQueryString + " NVL(PSC_LOADPREVDYNDATA,'N') LoadPrevDynData, "
              sQueryString = sQueryString + " NVL(PSC_DISPTOKEN,'N') DISPTOKEN, "
              sQueryString = sQueryString + " NVL(PSC_TOKENWITHPTNO,'N') WITHPTNO, "
              sQueryString = sQueryString + " NVL(PSC_TOKENWITHPTNAME,'N') WITHPTNAME, "
              sQueryString = sQueryString + " NVL(PSC_ENABLESTOPCONSULT,'N') PSC_ENABLESTOPCONSULT,"
              sQueryString = sQueryString + " NVL(PSC_EXTADMREF,'N') EXTADMREF,"

              ' RadiologyDefault_Code carries no NVL and lands at ordinal 57.
              sQueryString = sQueryString + " RadiologyDefault_Code,nvl(PSC_SHOWRADFAV,'N') PSC_SHOWRADFAV,"
              sQueryString = sQueryString + " NVL(PSC_SHOWCPTDESC,'N') PSC_SHOWCPTDESC,"
              sQueryString = sQueryString + " NVL(PSC_CLAIMFORMATTACH,'N') PSC_CLAIMFORMATTACH,"
              sQueryString = sQueryString + " NVL(PSC_DEPWISEFAVINSHOWALL,'N') PSC_DEPWISEFAVINSHOWALL,"
              sQueryString = sQueryString + " NVL(PSC_PREVINVGSTALERT,'N') PSC_PREVINVGSTALERT,"

              sQueryString = sQueryString + " NVL(PSC_TOOTHNOINVGST,'N') PSC_TOOTHNOINVGST,"
              sQueryString = sQueryString + " NVL(PSC_TOKDISPINTV,'N') PSC_TOKDISPINTV, "
              sQueryString = sQueryString + " NVL(PSC_LOADPREVHISTORY,'N') PSC_LOADPREVHISTORY, "
              sQueryString = sQueryString + " NVL(psc_PrevPrescAlert,'N') psc_PrevPrescAlert,"
              sQueryString = sQueryString + " NVL(PSC_BEINGSEENMANDAT,'N') PSC_BEINGSEENMANDAT,"
              sQueryString = sQueryString + " NVL(PSC_SHOWALLINVGST,'N') PSC_SHOWALLINVGST, "
              sQueryString = sQueryString + " NVL(PSC_LABRESULTSINRIGHTPANEL,'N') PSC_LABRESULTSINRIGHTPANEL,"
              sQueryString = sQueryString + " NVL(PSC_VITALSINRIGHTPANEL,'N') PSC_VITALSINRIGHTPANEL,"

              sQueryString = sQueryString + " NVL(PSC_DUPLICATEPRESC,'N') DUPLICATEPRESC, "
              sQueryString = sQueryString + " NVL(CONSULT_TYPE_NEWOLD,'N') ConsultType, "

              sQueryString = sQueryString + " nvl(A.PSC_SIGNIFICANTSHOWNKA,'N') SignificantNKA,"
              sQueryString = sQueryString + " nvl(A.PSC_DISABLEOPPHARMACYREQ,'N') DisablePharmReq, "

              sQueryString = sQueryString + " NVL(PSC_GENERICPRESCALERT,'N') PSC_GENERICPRESCALERT, "

              sQueryString = sQueryString + " nvl(A.PSC_SHOWINVESTREQUEST, 'N') ShowInvPendingRequest, "


              sQueryString = sQueryString + " NVL(A.pSc_DisplayStockAvailable,'N') AS StockStatusDisplay, "
              sQueryString = sQueryString + " NVL(A.psc_disablepharmacysel,'N') AS DisablePharmacySelection, "
              sQueryString = sQueryString + " NVL(A.psc_DrwisePatsearch,'N') AS DoctrWisePatientSearch, "
              ' This fragment ends without a comma and the next one begins with one. The comma
              ' placement across fragments must be kept when editing, or the SQL breaks.
              sQueryString = sQueryString + " nvl(A.PSC_MARKMLC, 'N') MrakMlc  "
              sQueryString = sQueryString + ",nvl(A.PSC_ALLERGYALERT, 'N') PSC_ALLERGYALERT "
              ' PSC_ORDERBYTOKEN has no NVL and is null-checked at ordinal 82.
              sQueryString = sQueryString + ",PSC_ORDERBYTOKEN "
              ' PSC_ERPHCODE is selected bare (ordinal 83), so it can be NULL in the result.
              sQueryString = sQueryString + ",PSC_ERPHCODE, "
              sQueryString = sQueryString + "nvl(A.PSC_OPPRESCUOMNONMAND, 'N') OPPRESCUOMNONMAND,"
              sQueryString = sQueryString + " nvl(A.PSC_OPPRESCROUTENONMAND, 'N') OPPRESCROUTENONMAND,"

              ' This is another fragment with no trailing comma; the comma comes from the start of
              ' the next line.
              sQueryString = sQueryString + "nvl(A.PSC_OPPRESCPERIODNONMAND, 'N') OPPRESCPERIODNONMAND"
              sQueryString = sQueryString + ",NVL(PSC_AutoRefVisit,'N') PSC_AutoRefVisit, "

              sQueryString = sQueryString + " NVL(PSC_SHOWALLFREQUENCY,'N') SHOWALLFREQUENCY,"
              sQueryString = sQueryString + "   NVL(PSC_NOTNEEDDEFAULTPHARMACY,'N') NOTNEEDDEFAULTPHARMACY,"

              sQueryString = sQueryString + " NVL(PSC_ALRGYALRTNONCONSULT,'N') ALLERYIFNONCONSULT ,"

              sQueryString = sQueryString + " NVL(PSC_VITALDRSPECIFIC,'N') VitalDrSpecific, "

              ' These speciality and doctor-display columns (ordinals 92 to 101) have no NVL.
              ' DepartmentCode and SpecialityName come from the speciality table through the join.
              sQueryString = sQueryString + " speciality.dp_code DepartmentCode,speciality.spc_desc SpecialityName,A.DOC_CONSULTTYPE,A.Direct_OPD_No, "
              sQueryString = sQueryString + " A.DISP_DSOP_OP,A.DISP_PREV_ADV, "
              sQueryString = sQueryString + " A.HIDE_VISIT_HOSHEADER,A.HIDE_VISIT_DOCHEADER,A.HIDE_PRESC_HOSHEADER,A.HIDE_PRESC_DOCHEADER, "

              sQueryString = sQueryString + " nvl(A.DISP_OPDATA_TODS,'N') DISP_OPDATA_TODS,  "
              ' PSN_OPNOTEFORMAT is numeric with a default of 0, so it arrives as a number rather
              ' than a string.
              sQueryString = sQueryString + " nvl(A.PSN_OPNOTEFORMAT,0) PSN_OPNOTEFORMAT,nvl(A.PSC_HIDELABRESULTSUMMARY,'N') PSC_HIDELABRESULTSUMMARY, "
              sQueryString = sQueryString + " nvl(A.PSC_EXTLABREQUEST,'N') PSC_EXTLABREQUEST,nvl(A.PSC_EXTPHARMACYREQUEST,'N') PSC_EXTPHARMACYREQUEST, "
              sQueryString = sQueryString + " nvl(A.PSC_DEFAULTHISTORY,'N') PSC_DEFAULTHISTORY,nvl(A.PSC_HISTORYALLDEPT,'N') PSC_HISTORYALLDEPT, "
              sQueryString = sQueryString + " nvl(A.PSC_SHOWALLPHSTOCK,'N') PSC_SHOWALLPHSTOCK, "
              sQueryString = sQueryString + " nvl(A.PSC_OPPRESCREMARKSNONMAND,'N') PSC_OPPRESCREMARKSNONMAND, "
              sQueryString = sQueryString + " nvl(A.PSC_APPTIMEPATIENTLIST,'N') PSC_APPTIMEPATIENTLIST, "

              ' When the look-back period is not set, it defaults to 365 days.
              sQueryString = sQueryString + " NVL(A.PSC_PREVPRESCBACKDAYS,365) PSC_PREVPRESCBACKDAYS, NVL(A.psc_hideinvgstremopprint,'N') psc_hideinvgstremopprint, "


              ' These four treatment-summary flags default to 'Y' when unset, so an empty row
              ' shows the sections rather than hiding them.
              sQueryString = sQueryString + " nvl(A.psc_ShowSummaryinTS,'Y') psc_ShowSummaryinTS, "
              sQueryString = sQueryString + " nvl(A.psc_showHistoryinTS,'Y') psc_showHistoryinTS, "
              sQueryString = sQueryString + " nvl(A.psc_showIPNOTESinTS,'Y') psc_showIPNOTESinTS, "
              sQueryString = sQueryString + " nvl(A.psc_showDISCHARGESUMMARYinTS,'Y') psc_showDISCHARGESUMMARYinTS, NVL(A.PSC_REVIEWONMANDAT,'N') ReviewonMandatory, "
              sQueryString = sQueryString + " nvl(A.PSN_OPNOTEVIEWFORMAT,0) PSN_OPNOTEVIEWFORMAT,nvl(A.PSC_SHOWNSVERBALORDERINIP,'N')PSC_SHOWNSVERBALORDERINIP, "
              sQueryString = sQueryString + " NVL(PSC_DEFAULTSEL_DIGITAL_SIGN,'N') PSC_DEFAULTSEL_DIGITAL_SIGN,Nvl(A.PSC_HIDELABRESULTSUMMARYPRINT,'N')PSC_HIDELABRESULTSUMMARYPRINT,Nvl(A.PSC_ENABLEBROGHTDRUG,'N')PSC_ENABLEBROGHTDRUG,  "
              sQueryString = sQueryString + " NVl(A.PSC_UnhideVisitAndPresc,'N')PSC_UnhideVisitAndPresc,NVl(PSC_CONSULTWEIGHTAGE,'N')PSC_CONSULTWEIGHTAGE "
              ' These are inner joins. A doctor without a matching doctor row, or whose sp_code
              ' has no speciality row, yields no result, and the default DTO is returned.
              sQueryString = sQueryString + " from " + sClinicalUser + "pharmacysettings A,doctor B,speciality where A.do_code=B.do_code and "
              ' Two positional "?" markers are used. OleDb binds parameters by the order they are
              ' added, not by name, so the doctor code must be added before hoCode.
              sQueryString = sQueryString + " A.do_code=? and b.sp_code=speciality.sp_code AND A.PHC_MHCODE = ? "
              cmd.CommandText = sQueryString
              ' A Nothing doctor code is replaced by an empty string, so the parameter always
              ' carries a string value.
              cmd.Parameters.AddWithValue("DoCode", If(DoCode, ""))
              ' hoCode comes from the current web session, so this method needs an active HTTP
              ' request with session state. A missing session entry binds as an empty string.
              cmd.Parameters.AddWithValue("hoCode", If(CStr(HttpContext.Current.Session("hoCode")), ""))
              Using dtrReader As OleDbDataReader = cmd.ExecuteReader()
                  ' Every returned row is copied into the same DTO. If several settings rows
                  ' match, each one overwrites the previous values and the last row read wins.
                  While dtrReader.Read
                      ' Nullable columns (ordinals 0, 15, 57, 82, 83 and 94 to 101) are guarded with
                      ' IsDBNull. When one is NULL, its property keeps the DTO default.
                      If Not dtrReader.IsDBNull(0) Then dtoSettings.Pharmacy = dtrReader.GetString(0)
                      ' DO_CODE is the join key, so it is read without a null guard.
                      dtoSettings.DoCode = dtrReader.GetString(1)
                      ' The IIf pattern maps the exact value "Y" to True and anything else,
                      ' including the NVL default 'N', to False.
                      dtoSettings.ShowAllMedicine = IIf(dtrReader.GetString(2) = "Y", True, False)
                      dtoSettings.ShowAllGeneric = IIf(dtrReader.GetString(3) = "Y", True, False)
                      ' NVL numeric results are read with GetDecimal and then narrowed. An unset
                      ' DATA_ACCESSDAYS arrives as 100 and becomes the Int32 value 100.
                      dtoSettings.DataAccessDays = Convert.ToInt32(dtrReader.GetDecimal(4))
                      ' This is the combined block total from ordinal 5. In the example above, 53
                      ' becomes 53.0.
                      dtoSettings.DataBlockHours = Convert.ToDouble(dtrReader.GetDecimal(5))
                      ' GetValue returns an Object. The value is assigned as it is and converted
                      ' by VB to the property's type, so the NVL default 0 comes through when the
                      ' column is unset.
                      dtoSettings.IdleTimoutMinutes = dtrReader.GetValue(6)
                      dtoSettings.AutoAdviceNumberCalculation = IIf(dtrReader.GetString(7) = "Y", True, False)
                      dtoSettings.BlockDataEditDays = dtrReader.GetValue(8)
                      dtoSettings.BlockDataEditHours = Convert.ToDouble(dtrReader.GetDecimal(9))
                      ' This column is compared numerically with 1. The NVL default 0, or any
                      ' other number, gives False.
                      dtoSettings.ViewDiagnosisInTreatmentSummary = IIf((dtrReader.GetValue(10) = 1), True, False)
                      ' FILTER_OPTION defaults to 'A', so an unset row yields True. Any other
                      ' stored letter yields False.
                      dtoSettings.AnyWhereSearch = IIf((dtrReader.GetValue(11) = "A"), True, False)
                      dtoSettings.ExternalMedicineDefault = IIf((dtrReader.GetValue(12) = "Y"), True, False)
                      dtoSettings.FixedConsultPanel = dtrReader.GetValue(13)
                      dtoSettings.ShowAllDiagnosis = IIf((dtrReader.GetValue(14) = "Y"), True, False)
                      If Not dtrReader.IsDBNull(15) Then dtoSettings.IPPharmacy = dtrReader.GetValue(15)
                      dtoSettings.SendMedReqToNS = IIf((dtrReader.GetValue(16) = "Y"), True, False)
                      dtoSettings.AllergyDisplay = IIf((dtrReader.GetValue(17) = "Y"), True, False)
                      dtoSettings.DynamicPageInSentencDisplay = IIf((dtrReader.GetValue(18) = "Y"), True, False)
                      ' Unlike the neighbouring flags, the two mandatory-diagnosis values are
                      ' stored as the raw 'Y'/'N' text, not as Booleans.
                      dtoSettings.DoctorDiagMandatory = dtrReader.GetValue(19)
                      dtoSettings.OtherDiagMandatory = dtrReader.GetValue(20)
                      dtoSettings.AutoPrescSelection = IIf((dtrReader.GetValue(21) = "Y"), True, False)
                      dtoSettings.DrugMarkWithoutTime = IIf((dtrReader.GetValue(22) = "Y"), True, False)
                      dtoSettings.NsListSelect = IIf((dtrReader.GetValue(23) = "Y"), True, False)
                      dtoSettings.HideOPResultView = IIf((dtrReader.GetValue(24) = "Y"), True, False)
                      dtoSettings.HidePrescriptionColumns = IIf((dtrReader.GetValue(25) = "Y"), True, False)
                      dtoSettings.PrescColumnsMandatory = IIf((dtrReader.GetValue(26) = "Y"), True, False)
                      dtoSettings.HideDiagnosisMessage = IIf((dtrReader.GetValue(27) = "Y"), True, False)
                      dtoSettings.HideVerbalAndDrugStatus = IIf((dtrReader.GetValue(28) = "Y"), True, False)
                      dtoSettings.SetColorForPrescStatus = IIf((dtrReader.GetValue(29) = "Y"), True, False)
                      ' This column is read by its alias rather than by ordinal 30. The result is
                      ' the same as long as the alias in the SQL is unchanged.
                      dtoSettings.DefaultRefTransPatient = IIf((dtrReader("ReferTransPatient") = "Y"), True, False)
                      ' The raw text is stored, not a Boolean. The value defaults to 'N' when the
                      ' column is unset.
                      dtoSettings.ExternalReferrence = dtrReader("psc_ExtAdmRef")
                      dtoSettings.LoadIPPrescriptions = IIf((dtrReader.GetValue(32) = "Y"), True, False)
                      dtoSettings.AllergyMandatory = IIf((dtrReader.GetValue(33) = "Y"), True, False)
                      dtoSettings.AutoRefresh = IIf((dtrReader.GetValue(34) = "Y"), True, False)
                      ' Ordinals 35 and 36 are the two unaliased NVL expressions, so position is
                      ' the only way to reach them.
                      dtoSettings.ShowAllTPRValues = IIf((dtrReader.GetValue(35) = "Y"), True, False)
                      dtoSettings.ShowConsumableToDrugMarking = IIf((dtrReader.GetValue(36) = "Y"), True, False)


                      dtoSettings.DigitalSignNeeded = IIf((dtrReader.GetValue(37) = "Y"), True, False)
                      ' This holds the caption text itself, which is 'Doctor Name' when nothing is
                      ' stored.
                      dtoSettings.DefaultDocLabel = dtrReader.GetValue(38)
                      dtoSettings.ComplainExamManageFavour = IIf((dtrReader.GetValue(39) = "Y"), True, False)
                      dtoSettings.HideScheduleTime = IIf((dtrReader.GetValue(40) = "Y"), True, False)
                      dtoSettings.EnableTextSelection = IIf((dtrReader.GetValue(41) = "Y"), True, False)
                      dtoSettings.ShowStoreStock = IIf((dtrReader.GetValue(42) = "Y"), True, False)
                      dtoSettings.HideSecLinevitals = IIf((dtrReader.GetValue(43) = "Y"), True, False)
                      ' The numeric template style is assigned as it is, with 1 as the default.
                      dtoSettings.NewPrescTemplateStyle = dtrReader.GetValue(44)
                      dtoSettings.RemarksdosagecolMandatory = IIf((dtrReader.GetValue(45) = "Y"), True, False)
                      dtoSettings.PrescRegLang = dtrReader.GetValue(46)
                      dtoSettings.ShowProcViaICD = IIf((dtrReader.GetValue(47) = "Y"), True, False)
                      dtoSettings.EnableAgeGroupMedBlock = IIf((dtrReader.GetValue(48) = "Y"), True, False)
                      dtoSettings.ShowSignificantData = IIf((dtrReader.GetValue(49) = "Y"), True, False)
                      dtoSettings.EnableProcRateEditing = IIf((dtrReader.GetValue(50) = "Y"), True, False)
                      dtoSettings.LoadPrevDynData = IIf((dtrReader.GetValue(51) = "Y"), True, False)
                      ' The token display flags keep their 'Y'/'N' text; conversion to a Boolean,
                      ' if any, is left to the consumer.
                      dtoSettings.DispToken = dtrReader.GetValue(52)
                      dtoSettings.WithPtno = dtrReader.GetValue(53)
                      dtoSettings.WithPtName = dtrReader.GetValue(54)
                      dtoSettings.EnableStopConsult = dtrReader.GetValue(55)
                      dtoSettings.EnableextHospitalRef = dtrReader.GetValue(56)
                      ' When RadiologyDefault_Code is NULL, RadiologyType is left at the DTO
                      ' default rather than set to an empty string.
                      If Not dtrReader.IsDBNull(57) Then dtoSettings.RadiologyType = dtrReader.GetString(57)
                      ' Ordinals 58 to 60 have NVL defaults, so GetString can read them without a
                      ' null check.
                      dtoSettings.ShowRadfavlist = dtrReader.GetString(58)
                      dtoSettings.ShowSecondaryDesc = dtrReader.GetString(59)
                      dtoSettings.ClaimFormAttach = dtrReader.GetString(60)
                      ' This is the only Boolean conversion in the 58–62 block; the others keep
                      ' their text.
                      dtoSettings.LoadDeptWisePrcdAndMedc = IIf((dtrReader.GetValue(61) = "Y"), True, False)
                      dtoSettings.PrevInvgstAlert = dtrReader.GetString(62)

                      dtoSettings.ToothNoInvgst = dtrReader.GetString(63)
                      dtoSettings.TokenDispTV = dtrReader.GetString(64)
                      dtoSettings.LoadHistory = dtrReader.GetString(65)
                      dtoSettings.PrevPrescAlert = dtrReader.GetString(66)
                      dtoSettings.chkBeingSeenOpt = dtrReader.GetString(67)

                      dtoSettings.ShowAllInvgst = IIf((dtrReader.GetValue(68) = "Y"), True, False)
                      dtoSettings.ShowLabResultsInRightPanel = dtrReader.GetString(69)
                      dtoSettings.ShowVitalsInRightPanel = dtrReader.GetString(70)
                      ' GetString is used before the comparison here. That works only because NVL
                      ' guarantees a string value.
                      dtoSettings.EnableDuplicatePrescription = IIf((dtrReader.GetString(71) = "Y"), True, False)
                      dtoSettings.ConsultType = dtrReader.GetString(72)
                      dtoSettings.SignificantNKA = dtrReader.GetString(73)
                      dtoSettings.DisablePharmSendReqSelection = dtrReader.GetString(74)
                      dtoSettings.PrevGenericAlert = dtrReader.GetString(75)
                      dtoSettings.ShowInvPendingRequest = dtrReader.GetString(76)

                      dtoSettings.ShowStockStatus = IIf((dtrReader.GetValue(77) = "Y"), True, False)
                      dtoSettings.DisablePharmacySelection = IIf((dtrReader.GetValue(78) = "Y"), True, False)
                      dtoSettings.DoctrWisePatientSearch = IIf((dtrReader.GetValue(79) = "Y"), True, False)
                      dtoSettings.Mlcmark = dtrReader.GetString(80)

                      ' The property is set to True when PSC_ALLERGYALERT is 'Y', with 'N' as the
                      ' default.
                      dtoSettings.DisableAllergyAlert = IIf((dtrReader.GetString(81) = "Y"), True, False)

                      If Not dtrReader.IsDBNull(82) Then dtoSettings.OrderByToken = dtrReader.GetString(82)


                      If Not dtrReader.IsDBNull(83) Then dtoSettings.ERPharmacy = dtrReader.GetString(83)
                      ' Ordinals 84 to 86 are the OP prescription non-mandatory flags, each NVL'd
                      ' to 'N' and turned into a Boolean.
                      dtoSettings.OPPrecUOMNonMandatory = IIf((dtrReader.GetString(84) = "Y"), True, False)
                      dtoSettings.OPPrecRouteNonMandatory = IIf((dtrReader.GetString(85) = "Y"), True, False)
                      dtoSettings.OPPrecPeriodNonMandatory = IIf((dtrReader.GetString(86) = "Y"), True, False)
                      ' The auto-referral-visit flag stays as 'Y'/'N' text.
                      dtoSettings.AutoRefVisit = dtrReader.GetString(87)
                      dtoSettings.ShowAllFrequency = IIf((dtrReader.GetString(88) = "Y"), True, False)

                      dtoSettings.DefaultPharmacyNotNeeded = IIf((dtrReader.GetString(89) = "Y"), True, False)

                      dtoSettings.AlleryAlertIfNonConsulted = IIf((dtrReader.GetString(90) = "Y"), True, False)

                      dtoSettings.VitalDrSpecific = IIf((dtrReader.GetString(91) = "Y"), True, False)
                      ' DepartmentCode and SpecialityName come from the speciality join and are
                      ' read without IsDBNull guards.
                      dtoSettings.DepartmentCode = dtrReader.GetString(92)
                      dtoSettings.SpecialityName = dtrReader.GetString(93)
                      If Not dtrReader.IsDBNull(94) Then dtoSettings.DrConsultType = dtrReader.GetString(94)
                      If Not dtrReader.IsDBNull(95) Then dtoSettings.DirectOPDNumber = dtrReader.GetString(95)

                      If Not dtrReader.IsDBNull(96) Then dtoSettings.DisplayPrevOthDiag = dtrReader.GetString(96)
                      If Not dtrReader.IsDBNull(97) Then dtoSettings.DisplayPrevOthAdv = dtrReader.GetString(97)
                      If Not dtrReader.IsDBNull(98) Then dtoSettings.HideTreatmentSummHospitalHead = dtrReader.GetString(98)
                      If Not dtrReader.IsDBNull(99) Then dtoSettings.HideTreatmentSummDrHead = dtrReader.GetString(99)

                      If Not dtrReader.IsDBNull(100) Then dtoSettings.HidePrescHospitalHead = dtrReader.GetString(100)
                      If Not dtrReader.IsDBNull(101) Then dtoSettings.HidePrescDrHead = dtrReader.GetString(101)

                      ' Ordinal 102 is the first column after the guarded block, and NVL again
                      ' guarantees a value from here on.
                      dtoSettings.DisplayOPConsultDatatoDS = dtrReader.GetString(102)
                      ' The operation note format is numeric (default 0) and is assigned as it is
                      ' through GetValue.
                      dtoSettings.OperationNoteFormat = dtrReader.GetValue(103)
                      dtoSettings.HideLabresultsInSummary = dtrReader.GetString(104)
                      dtoSettings.ExternalLabRequest = dtrReader.GetString(105)
                      dtoSettings.ExternalPharmacyRequest = dtrReader.GetString(106)
                      dtoSettings.DefaultHistoryDisplay = dtrReader.GetString(107)
                      dtoSettings.HistoryAllDepartment = dtrReader.GetString(108)

                      dtoSettings.ShowAllPharmacyStockInPresc = dtrReader.GetString(109)
                      ' This one flag among mostly textual ones is converted to a Boolean.
                      dtoSettings.OPPrecRemarkNonMandatory = IIf((dtrReader.GetValue(110) = "Y"), True, False)
                      dtoSettings.ShowAppointmentTimeinPatList = dtrReader.GetString(111)
                      ' The look-back day count arrives as a number, 365 when unset, and is
                      ' assigned as it is.
                      dtoSettings.PrevPrescBackDays = dtrReader.GetValue(112)
                      dtoSettings.HideInvgstRemarksFromOPSummary = dtrReader.GetString(113)
                      ' These four summary flags default to 'Y' in the SQL, so an unset row stores
                      ' "Y" here.
                      dtoSettings.ShowSummaryinTS = dtrReader.GetString(114)
                      dtoSettings.ShowHistoryinTS = dtrReader.GetString(115)
                      dtoSettings.ShowIpNotesinTS = dtrReader.GetString(116)
                      dtoSettings.ShowDischargeSummaryinTS = dtrReader.GetString(117)
                      dtoSettings.ReviewonMandatory = IIf((dtrReader.GetString(118) = "Y"), True, False)
                      ' The view format is numeric with a default of 0, matching the note format
                      ' at ordinal 103.
                      dtoSettings.OperationNoteViewFormat = dtrReader.GetValue(119)
                      dtoSettings.ShowNsVerbalOrderinIp = dtrReader.GetString(120)
                      ' GetValue is compared with "Y"; the NVL default 'N' gives False.
                      dtoSettings.EnableDefaultSelDigitalSign = IIf((dtrReader.GetValue(121) = "Y"), True, False)
                      dtoSettings.HideLabresultsInSummaryPrint = dtrReader.GetString(122)

                      dtoSettings.EnableBroughtDrugIp = dtrReader.GetString(123)
                      dtoSettings.UnhideVisitAndPres = dtrReader.GetString(124)
                      ' This is ordinal 125, the last selected column. Any column appended to the
                      ' query must be read after this line.
                      dtoSettings.Showconsultweightage = dtrReader.GetString(125)
                  End While
              End Using
              ' The reader has already been disposed by Using. Closing here releases the
              ' connection before the DTO is returned.
              conn.Close()
              ' DrSettings just points at the populated DTO; no copy is made.
              DrSettings = dtoSettings
              Return DrSettings

          Catch ex As Exception
              ' The log line combines the class name, the method name, the exception message and
              ' the request's raw URL. The exception object is passed along for the file entry.
              mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
              ' Nothing is the failure signal. Callers can tell an error from the no-row case,
              ' which returns a default-filled DTO instead.
              DrSettings = Nothing
              Return DrSettings
          Finally
              ' Finally runs after either Return, so the command and the connection are disposed
              ' on both the success and the error paths.
              cmd.Dispose()
              conn.Dispose()
          End Try
      End Function

#End Region


End Class
