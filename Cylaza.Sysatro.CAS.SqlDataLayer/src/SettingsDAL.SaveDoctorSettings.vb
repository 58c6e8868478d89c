' Saves one doctor's settings row in the pharmacy-settings table, keyed by doctor code and the
' session's hospital code. It first queries whether that row exists, then issues either an INSERT
' or an UPDATE. AppSettings supplies the connection string, the clinical-user value prefixed to
' the table name, and the error logger. Each statement is built as text: boolean flags become
' quoted 'Y'/'N' literals, numeric settings are concatenated as bare numbers, and other values go
' through positional OleDb parameters added in the same order as their ? markers. The method
' returns True after the statement runs and False after logging any exception.
#Region " Imports "

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Linq

#End Region

Partial Public Class SettingsDAL


#Region "SaveDoctorSettings"

    ''' <summary>
    ''' Needs an active web request with a session, because the hospital code is read from
    ''' Session("hoCode") for the existence check, the INSERT value and the UPDATE filter. A missing
    ''' session entry is bound as an empty string by addParameter. Failures come back as False
    ''' rather than as an exception, so callers must check the result.
    ''' </summary>
    Public Function SaveDoctorSettings(ByVal _docSettDto As Cylaza.Sysatro.CAS.Core.DoctorSettingsDto) As Boolean

        ' Created here and disposed in Finally, so each call opens and releases its own
        ' connection.
        Dim mConnection As New OleDbConnection
        ' One command is reused for the existence check and then for the write, with its parameter
        ' collection cleared between them.
        Dim mCommand As New OleDbCommand
        Dim strQuery As String = ""
        ' Receives the scalar result of the existence check, and an empty value selects the INSERT
        ' branch.
        Dim strExist As String = ""
        Dim appSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        ' Binds unnamed OleDb parameters, which are matched to ? markers purely by the order they
        ' are added. A Nothing value is sent as an empty string, so a DTO property left unset is
        ' written as '' rather than a database null. Boxed value types such as Boolean pass
        ' through unchanged.
        Dim addParameter As Action(Of Object) = Sub(value As Object) mCommand.Parameters.AddWithValue("?", If(value, ""))

        Try

            ' sClinicalUser is a class-level field, refreshed on every call and concatenated
            ' directly in front of PHARMACYSETTINGS in each statement.
            sClinicalUser = appSettings.GetClinicalUser()

            mConnection.ConnectionString = appSettings.GetConnectionString()
            ' A bad connection string or an unreachable server raises here, so control jumps to
            ' the Catch and the method returns False.
            mConnection.Open()
            mCommand.Connection = mConnection

            ' The two ? markers take the trimmed doctor code and then the session hospital code.
            strQuery = "Select DO_CODE from " & sClinicalUser & "PHARMACYSETTINGS Where DO_CODE=? AND PHC_MHCODE = ? "
            mCommand.CommandText = strQuery
            addParameter(_docSettDto.DoCode.Trim())
            addParameter(HttpContext.Current.Session.Item("hoCode"))
            ' ExecuteScalar returns Nothing when no row matches, and the String then holds
            ' Nothing. VB's = treats Nothing as equal to "", so the test below picks the INSERT; a
            ' found row yields its DO_CODE text and selects the UPDATE.
            strExist = mCommand.ExecuteScalar()
            ' Clearing here is required, because otherwise the two check parameters would stay
            ' first in the collection and shift every later binding by two positions.
            mCommand.Parameters.Clear()

            ' Example: doctor D1 with no row for hospital H1 gives Nothing, so this test is True
            ' and a row is inserted. A second save for the same pair then takes the UPDATE branch.
            If strExist = "" Then

                With _docSettDto

                    ' The column list fixes the order of the VALUES below. Each column is filled
                    ' either by a literal written into the text or by a ? whose parameter is added
                    ' at the same point in the sequence, so adding or moving a column means
                    ' changing the list and the matching value at the same position.
                    strQuery = " INSERT INTO " & sClinicalUser & "PHARMACYSETTINGS ( "
                    strQuery &= "   PH_CODE,PH_CODE_IP, DO_CODE, SHOW_ALL_MEDICINE, SHOW_ALL_GENERIC, "
                    strQuery &= "   ADVICE_NUMBER_CALC_AUTO, DATA_ACCESSDAYS,BLOCK_DATA, BLOCK_HOUR, "
                    strQuery &= "   IDLE_SECOND, DIAGHISTORY_TREATSUMMARY, FILTER_OPTION,EXTMEDICINE_DEFAULT,FixedConsultPanel,SHOW_ALL_DIGNOSIS,PSC_MEDREQTONS,PSC_AlleryDisplay,PHC_MHCODE, psc_DynDataDispSent,PSC_ICDMANDATORY,PSC_OTHERDIAGMANDATORY"

                    strQuery &= ",  PSC_NSLISTSELECT,PSC_REFERTRANSPATIENT,PSC_ALLERGMANDAT,PTLST_REFRESH,PSC_DRUGMARKCONSUMABLE,PSC_DRCAPTION,PSC_manageFavdisplay,psc_HideIPPrescschtime,  "
                    strQuery &= "   PSC_ENABLETEXTSELECTION,PSC_SHOWSTORESTOCK,pSc_DisplayStockAvailable,psc_disablepharmacysel,psc_DrwisePatsearch,PSC_HIDESECLINEVITALS,PSN_PRESCTEMPLATESTYLE,PSC_PRESCREGLANG,PSC_ICDWISEPROC,PSC_AGGRPCHK,PSC_SHOWSIGNIFICANTDATA,PSC_ENABLEPROCRATEEDIT,"
                    strQuery &= "   PSC_LOADPREVDYNDATA,PSC_DISPTOKEN,PSC_TOKENWITHPTNO,PSC_TOKENWITHPTNAME,PSC_ENABLESTOPCONSULT,PSC_EXTADMREF,RadiologyDefault_Code,PSC_SHOWRADFAV,PSC_SHOWCPTDESC,PSC_CLAIMFORMATTACH,PSC_DEPWISEFAVINSHOWALL,PSC_PREVINVGSTALERT,PSC_TOOTHNOINVGST,PSC_TOKDISPINTV,PSC_LOADPREVHISTORY,"
                    strQuery &= "   psc_PrevPrescAlert,PSC_BEINGSEENMANDAT,PSC_SHOWALLINVGST,PSC_LABRESULTSINRIGHTPANEL,PSC_VITALSINRIGHTPANEL,PSC_DUPLICATEPRESC,CONSULT_TYPE_NEWOLD,PSC_SIGNIFICANTSHOWNKA,PSC_DISABLEOPPHARMACYREQ,PSC_GENERICPRESCALERT,PSC_SHOWINVESTREQUEST,PSC_MARKMLC,PSC_ALLERGYALERT,"
                    strQuery &= " PSC_ORDERBYTOKEN,PSC_ERPHCODE,PSC_OPPRESCUOMNONMAND,PSC_OPPRESCROUTENONMAND,PSC_OPPRESCPERIODNONMAND,PSC_AutoRefVisit,PSC_SHOWALLFREQUENCY,"
                    strQuery &= " PSC_NOTNEEDDEFAULTPHARMACY,PSC_ALRGYALRTNONCONSULT,PSC_VITALDRSPECIFIC,PSN_OPNOTEFORMAT,PSC_HIDELABRESULTSUMMARY,PSC_EXTLABREQUEST,PSC_EXTPHARMACYREQUEST,PSC_DEFAULTHISTORY,PSC_HISTORYALLDEPT,PSC_SHOWALLPHSTOCK,PSC_OPPRESCREMARKSNONMAND,PSC_APPTIMEPATIENTLIST,PSN_OPNOTEVIEWFORMAT,PSC_SHOWNSVERBALORDERINIP,PSC_DEFAULTSEL_DIGITAL_SIGN,PSC_HIDELABRESULTSUMMARYPRINT,PSC_ENABLEBROGHTDRUG, "
                    strQuery &= " PSC_UNHIDEVISITANDPRESC,PSC_CONSULTWEIGHTAGE,DIGITAL_SIGN_NEEDED,HIDE_VISIT_HOSHEADER,HIDE_VISIT_DOCHEADER,HIDE_PRESC_HOSHEADER,HIDE_PRESC_DOCHEADER,psc_ShowSummaryinTS,psc_showHistoryinTS,psc_showIPNOTESinTS,psc_showDISCHARGESUMMARYinTS)"

                    ' The first three columns are parameters (pharmacy, IP pharmacy, doctor code)
                    ' and the next two are literal flags. For example, ShowAllMedicine = True and
                    ' ShowAllGeneric = False give "VALUES (?,?, ?, 'Y','N', ".
                    strQuery &= " VALUES (?,?, ?, " _
                                             & "'" & IIf(.ShowAllMedicine, "Y", "N") & "','" & IIf(.ShowAllGeneric, "Y", "N") & "', "
                    ' Trim is called before addParameter, so a Nothing pharmacy code throws here
                    ' instead of being replaced by an empty string, and the method returns False.
                    addParameter(.Pharmacy.Trim())
                    addParameter(.IPPharmacy.Trim())
                    addParameter(.DoCode)


                    ' Day and hour limits are concatenated unquoted through their string form. For
                    ' example, DataAccessDays = 30 and BlockDataEditDays = 2 give "30, 2 ,".
                    strQuery &= " '" & IIf(.AutoAdviceNumberCalculation, "Y", "N") & "', " & "" _
                                            & .DataAccessDays & ", " & "" _
                                           & .BlockDataEditDays & " , " _
                                            & .BlockDataEditHours & ","

                    ' DIAGHISTORY_TREATSUMMARY takes a numeric 1/0 rather than 'Y'/'N'.
                    ' FILTER_OPTION stores 'A' when AnyWhereSearch is set and 'S' otherwise, and
                    ' FixedConsultPanel is written unquoted.
                    strQuery &= .IdleTimoutMinutes & "," & "" _
                                             & IIf(.ViewDiagnosisInTreatmentSummary, 1, 0) & ",'" & "" _
                                             & IIf(.AnyWhereSearch, "A", "S") & "'," _
                                              & " '" & IIf(.ExternalMedicineDefault, "Y", "N") & "'," & "" _
                                            & .FixedConsultPanel & ",'" & "" _
                                            & IIf(.ShowAllDiagnosis, "Y", "N") & "', "

                    ' The first ? in this piece fills PHC_MHCODE with the session hospital code.
                    ' The DynDataDispSent literal sits between it and the two ? for the ICD and
                    ' other-diagnosis mandatory settings, so the three calls below follow that
                    ' marker order.
                    strQuery &= "'" & IIf(.SendMedReqToNS, "Y", "N") & "','" & "" _
                          & IIf(.AllergyDisplay, "Y", "N") & "',?,'" & "" _
                            & IIf(.DynamicPageInSentencDisplay, "Y", "N") & "',?,?,"
                    addParameter(System.Web.HttpContext.Current.Session.Item("hoCode"))
                    addParameter(.DoctorDiagMandatory)
                    addParameter(.OtherDiagMandatory)
                    strQuery &= "'" & IIf(.NsListSelect, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.DefaultRefTransPatient, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.AllergyMandatory, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.AutoRefresh, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.ShowConsumableToDrugMarking, "Y", "N") & "',"
                    ' Single quotes are removed so the label cannot close the surrounding literal;
                    ' for example, Dr's becomes Drs. A Nothing label throws on Replace, and the
                    ' method returns False.
                    strQuery &= "'" & .DefaultDocLabel.Replace("'", "") & "',"
                    strQuery &= "'" & IIf(.ComplainExamManageFavour, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.HideScheduleTime, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.EnableTextSelection, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.ShowStoreStock, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.ShowStockStatus, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.DisablePharmacySelection, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.DoctrWisePatientSearch, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.HideSecLinevitals, "Y", "N") & "',"
                    ' NewPrescTemplateStyle fills PSN_PRESCTEMPLATESTYLE as a bare number.
                    strQuery &= " " & .NewPrescTemplateStyle & ", "

                    strQuery &= "?,"   'PSC_PRESCREGLANG
                    addParameter(.PrescRegLang)
                    ' From here on, literals and ? markers alternate freely. Only the ? positions
                    ' consume parameters, so each addParameter must follow its own marker and
                    ' precede the next one.
                    strQuery &= "'" & IIf(.ShowProcViaICD, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.EnableAgeGroupMedBlock, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.ShowSignificantData, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.EnableProcRateEditing, "Y", "N") & "',"
                    strQuery &= "'" & IIf(.LoadPrevDynData, "Y", "N") & "',"
                    strQuery &= "?,"
                    addParameter(.DispToken)
                    strQuery &= "?,"
                    addParameter(.WithPtno)
                    strQuery &= "?,"
                    addParameter(.WithPtName)
                    strQuery &= "?,"
                    addParameter(.EnableStopConsult)
                    strQuery &= "?,"
                    addParameter(.EnableextHospitalRef)
                    strQuery &= "?,"
                    addParameter(.RadiologyType)
                    strQuery &= "?,"
                    addParameter(.ShowRadfavlist)
                    strQuery &= "?,"
                    addParameter(.ShowSecondaryDesc)
                    strQuery &= "?,"
                    addParameter(.ClaimFormAttach)
                    ' PSC_DEPWISEFAVINSHOWALL is a literal between two parameter columns, so it
                    ' adds no parameter and the next ? still pairs with PrevInvgstAlert.
                    strQuery &= "'" & IIf(.LoadDeptWisePrcdAndMedc, "Y", "N") & "',"
                    strQuery &= "?,"
                    addParameter(.PrevInvgstAlert)
                    strQuery &= "?,"
                    addParameter(.ToothNoInvgst)
                    strQuery &= "?,"
                    addParameter(.TokenDispTV)
                    strQuery &= "?,"
                    addParameter(.LoadHistory)
                    strQuery &= "?,"
                    addParameter(.PrevPrescAlert)
                    strQuery &= "?,"
                    addParameter(.chkBeingSeenOpt)
                    strQuery &= "'" & IIf(.ShowAllInvgst, "Y", "N") & "',"
                    strQuery &= "?,"
                    addParameter(.ShowLabResultsInRightPanel)
                    strQuery &= "?,"
                    addParameter(.ShowVitalsInRightPanel)
                    strQuery &= " '" & IIf(.EnableDuplicatePrescription, "Y", "N") & "',"
                    strQuery &= "?,"
                    addParameter(.ConsultType)
                    strQuery &= "?,"
                    addParameter(.SignificantNKA)
                    strQuery &= "?,"
                    addParameter(.DisablePharmSendReqSelection)
                    strQuery &= "?,"
                    addParameter(.PrevGenericAlert)
                    strQuery &= "?,"
                    addParameter(.ShowInvPendingRequest)
                    ' There is no trailing comma here, because the separator for the following
                    ' PSC_ALLERGYALERT literal is written at the start of the next fragment.
                    strQuery &= "?"
                    addParameter(.Mlcmark)
                    strQuery &= ",'" & IIf(.DisableAllergyAlert, "Y", "N") & "'"
                    strQuery &= ",?"
                    addParameter(.OrderByToken)
                    ' The ? is PSC_ERPHCODE and the literal after it is PSC_OPPRESCUOMNONMAND.
                    ' ERPharmacy is added after this text, and because literals take no parameter
                    ' slot, its position still matches.
                    strQuery &= " ,?" & ",'" & IIf(.OPPrecUOMNonMandatory, "Y", "N") & "',"
                    addParameter(.ERPharmacy.Trim())
                    strQuery &= " '" & IIf(.OPPrecRouteNonMandatory, "Y", "N") & "','" & IIf(.OPPrecPeriodNonMandatory, "Y", "N") & "'"
                    strQuery &= " ,?,"
                    ' AutoRefVisit is trimmed too, so a Nothing value throws on Trim before
                    ' addParameter can substitute an empty string.
                    addParameter(.AutoRefVisit.Trim())
                    strQuery &= " '" & IIf(.ShowAllFrequency, "Y", "N") & "',"
                    strQuery &= " '" & IIf(.DefaultPharmacyNotNeeded, "Y", "N") & "',"
                    strQuery &= " '" & IIf(.AlleryAlertIfNonConsulted, "Y", "N") & "',"
                    strQuery &= " '" & IIf(.VitalDrSpecific, "Y", "N") & "',"
                    ' OperationNoteFormat fills PSN_OPNOTEFORMAT unquoted, and the ? after it
                    ' pairs with HideLabresultsInSummary.
                    strQuery &= .OperationNoteFormat & ",?, "
                    addParameter(.HideLabresultsInSummary)
                    strQuery &= " ?,?, "
                    addParameter(.ExternalLabRequest)
                    addParameter(.ExternalPharmacyRequest)
                    ' These three markers take the default-history, all-department history and
                    ' all-pharmacy-stock settings, in column order.
                    strQuery &= " ?,?,?, "
                    addParameter(.DefaultHistoryDisplay)
                    addParameter(.HistoryAllDepartment)
                    addParameter(.ShowAllPharmacyStockInPresc)
                    strQuery &= " '" & IIf(.OPPrecRemarkNonMandatory, "Y", "N") & "',?, "
                    addParameter(.ShowAppointmentTimeinPatList)
                    ' OperationNoteViewFormat fills PSN_OPNOTEVIEWFORMAT unquoted, followed by the
                    ' ? for PSC_SHOWNSVERBALORDERINIP.
                    strQuery &= " " & .OperationNoteViewFormat & ",?,"
                    addParameter(.ShowNsVerbalOrderinIp)
                    strQuery &= "'" & IIf(.EnableDefaultSelDigitalSign, "Y", "N") & "',?,"   'PSC_DEFAULTSEL_DIGITAL_SIGN
                    addParameter(.HideLabresultsInSummaryPrint)
                    ' These three markers fill PSC_ENABLEBROGHTDRUG, PSC_UNHIDEVISITANDPRESC and
                    ' PSC_CONSULTWEIGHTAGE.
                    strQuery &= "?,?,?"
                    addParameter(.EnableBroughtDrugIp)
                    addParameter(.UnhideVisitAndPres)
                    addParameter(.Showconsultweightage)
                    ' DIGITAL_SIGN_NEEDED is the only literal in this tail. The eight markers
                    ' after it take the four header-hiding settings and then the four TS display
                    ' settings, matching the last eight columns in the list.
                    strQuery &= ",'" & IIf(.DigitalSignNeeded, "Y", "N") & "',?,?,?,?,?,?,?,?"
                    addParameter(.HideTreatmentSummHospitalHead)
                    addParameter(.HideTreatmentSummDrHead)
                    addParameter(.HidePrescHospitalHead)
                    addParameter(.HidePrescDrHead)
                    addParameter(.ShowSummaryinTS)
                    addParameter(.ShowHistoryinTS)
                    addParameter(.ShowIpNotesinTS)
                    addParameter(.ShowDischargeSummaryinTS)
                    ' Closes VALUES, leaving the parameter collection with one entry per ? in the
                    ' text, in order.
                    strQuery &= ")"
                End With

            Else

                With _docSettDto

                    ' The UPDATE rewrites every listed column of the existing row. It does not set
                    ' DO_CODE or PHC_MHCODE, which appear only as the final WHERE parameters.
                    strQuery = " UPDATE " & sClinicalUser & "PHARMACYSETTINGS "
                    strQuery &= " SET PH_CODE                 = ?, "
                    ' SET begins with the two pharmacy codes, so they are the first two parameters
                    ' in this branch.
                    addParameter(.Pharmacy)
                    strQuery &= "   PH_CODE_IP= ?,"  'PH_CODE_IP.
                    addParameter(.IPPharmacy)
                    strQuery &= "       SHOW_ALL_MEDICINE       = '" & IIf(.ShowAllMedicine, "Y", "N") & "', "
                    strQuery &= "       SHOW_ALL_GENERIC        = '" & IIf(.ShowAllGeneric, "Y", "N") & "', "
                    strQuery &= "       ADVICE_NUMBER_CALC_AUTO = '" & IIf(.AutoAdviceNumberCalculation, "Y", "N") & "', "
                    ' Numeric settings are again concatenated unquoted; for example,
                    ' IdleTimoutMinutes = 15 yields "IDLE_SECOND = 15, ".
                    strQuery &= "       DATA_ACCESSDAYS         = " & .DataAccessDays & ", "
                    strQuery &= "       BLOCK_DATA              = " & .BlockDataEditDays & ", "
                    strQuery &= "       BLOCK_HOUR              = " & .BlockDataEditHours & ", "
                    strQuery &= "       IDLE_SECOND = " & .IdleTimoutMinutes & ", "
                    strQuery &= "       DIAGHISTORY_TREATSUMMARY  = " & IIf(.ViewDiagnosisInTreatmentSummary, 1, 0) & ","
                    strQuery &= "       FILTER_OPTION = '" & IIf(.AnyWhereSearch, "A", "S") & "', "
                    strQuery &= "       EXTMEDICINE_DEFAULT = '" & IIf(.ExternalMedicineDefault, "Y", "N") & "', "
                    strQuery &= "       FixedConsultPanel = " & .FixedConsultPanel & ", "
                    strQuery &= "       SHOW_ALL_DIGNOSIS = '" & IIf(.ShowAllDiagnosis, "Y", "N") & "', "

                    strQuery &= "       PSC_MEDREQTONS='" & IIf(.SendMedReqToNS, "Y", "N") & "',"
                    strQuery &= "       PSC_AlleryDisplay='" & IIf(.AllergyDisplay, "Y", "N") & "', "
                    strQuery &= "       psc_DynDataDispSent='" & IIf(.DynamicPageInSentencDisplay, "Y", "N") & "', "
                    ' The SET list has no hospital-code marker, so these two are the third and
                    ' fourth parameters here, not the fifth and sixth as in the INSERT.
                    strQuery &= "       PSC_ICDMANDATORY =?,"
                    addParameter(.DoctorDiagMandatory)
                    strQuery &= "       PSC_OTHERDIAGMANDATORY =?,"
                    addParameter(.OtherDiagMandatory)

                    ' These columns are missing from the INSERT column list, and so is
                    ' DISP_DSOP_OP. This method writes them only when the row already exists.
                    strQuery &= "       PSC_IPADVICESELECTION='" & IIf(.AutoPrescSelection, "Y", "N") & "',"
                    strQuery &= "       PSC_DRUGMARKWITHOUTTIME='" & IIf(.DrugMarkWithoutTime, "Y", "N") & "',"
                    strQuery &= "       PSC_NSLISTSELECT='" & IIf(.NsListSelect, "Y", "N") & "',"
                    strQuery &= "       PSC_HIDEOPRESULT='" & IIf(.HideOPResultView, "Y", "N") & "',"
                    strQuery &= "       PSC_HIDEPRESCCOLUMN='" & IIf(.HidePrescriptionColumns, "Y", "N") & "',"
                    strQuery &= "       PSC_PRESCMANDATORYCOL='" & IIf(.PrescColumnsMandatory, "Y", "N") & "',"
                    strQuery &= "       PSC_HIDEDIAGNOSISMSG ='" & IIf(.HideDiagnosisMessage, "Y", "N") & "',"
                    strQuery &= "       PSC_HIDEVERBALANDDRUG='" & IIf(.HideVerbalAndDrugStatus, "Y", "N") & "',"

                    strQuery &= "       PSC_SETPRESCSTATUSCOLOR='" & IIf(.SetColorForPrescStatus, "Y", "N") & "',"
                    strQuery &= "       PSC_REFERTRANSPATIENT='" & IIf(.DefaultRefTransPatient, "Y", "N") & "',"
                    strQuery &= "       PSC_LOADIPPRESC='" & IIf(.LoadIPPrescriptions, "Y", "N") & "',"
                    strQuery &= "       PSC_ALLERGMANDAT='" & IIf(.AllergyMandatory, "Y", "N") & "',"
                    strQuery &= "       PTLST_REFRESH ='" & IIf(.AutoRefresh, "Y", "N") & "',"
                    strQuery &= " PSC_SHOWALLTPRVALUES='" & IIf(.ShowAllTPRValues, "Y", "N") & "',"
                    strQuery &= "       PSC_DRUGMARKCONSUMABLE ='" & IIf(.ShowConsumableToDrugMarking, "Y", "N") & "',"
                    strQuery &= " DIGITAL_SIGN_NEEDED='" & IIf(.DigitalSignNeeded, "Y", "N") & "', "
                    ' Uses the same quote stripping as the INSERT, so the stored label is
                    ' identical on either path.
                    strQuery &= " PSC_DRCAPTION='" & .DefaultDocLabel.Replace("'", "") & "',"
                    strQuery &= " PSC_manageFavdisplay='" & IIf(.ComplainExamManageFavour, "Y", "N") & "', "
                    strQuery &= " psc_HideIPPrescschtime='" & IIf(.HideScheduleTime, "Y", "N") & "', "
                    strQuery &= " PSC_ENABLETEXTSELECTION='" & IIf(.EnableTextSelection, "Y", "N") & "',"
                    strQuery &= " PSC_SHOWSTORESTOCK= '" & IIf(.ShowStoreStock, "Y", "N") & "',"
                    strQuery &= " pSc_DisplayStockAvailable= '" & IIf(.ShowStockStatus, "Y", "N") & "',"
                    strQuery &= " psc_disablepharmacysel= '" & IIf(.DisablePharmacySelection, "Y", "N") & "',"
                    strQuery &= " psc_DrwisePatsearch= '" & IIf(.DoctrWisePatientSearch, "Y", "N") & "',"
                    strQuery &= " PSC_HIDESECLINEVITALS='" & IIf(.HideSecLinevitals, "Y", "N") & "',"
                    strQuery &= " PSC_REMARKDOSAGEMANDAT='" & IIf(.RemarksdosagecolMandatory, "Y", "N") & "',"
                    strQuery &= " PSN_PRESCTEMPLATESTYLE=" & .NewPrescTemplateStyle & ","
                    strQuery &= " PSC_PRESCREGLANG=?,"
                    addParameter(.PrescRegLang)
                    strQuery &= " PSC_ICDWISEPROC='" & IIf(.ShowProcViaICD, "Y", "N") & "', "
                    strQuery &= " PSC_AGGRPCHK='" & IIf(.EnableAgeGroupMedBlock, "Y", "N") & "', "
                    strQuery &= " PSC_SHOWSIGNIFICANTDATA='" & IIf(.ShowSignificantData, "Y", "N") & "', "
                    strQuery &= " PSC_ENABLEPROCRATEEDIT='" & IIf(.EnableProcRateEditing, "Y", "N") & "', "
                    strQuery &= " PSC_LOADPREVDYNDATA='" & IIf(.LoadPrevDynData, "Y", "N") & "', "
                    ' Each ? is immediately followed by its parameter. Column order can differ
                    ' from the INSERT (psc_PrevPrescAlert precedes PSC_TOOTHNOINVGST here) because
                    ' only the local marker-to-parameter order matters.
                    strQuery &= " PSC_DISPTOKEN=?,"
                    addParameter(.DispToken)
                    strQuery &= " PSC_TOKENWITHPTNO=?,"
                    addParameter(.WithPtno)
                    strQuery &= " PSC_TOKENWITHPTNAME=?,"
                    addParameter(.WithPtName)
                    strQuery &= " PSC_ENABLESTOPCONSULT=?,"
                    addParameter(.EnableStopConsult)
                    strQuery &= " PSC_EXTADMREF=?,"
                    addParameter(.EnableextHospitalRef)
                    strQuery &= " RadiologyDefault_Code=?,"
                    addParameter(.RadiologyType)
                    strQuery &= " PSC_SHOWRADFAV=?,"
                    addParameter(.ShowRadfavlist)
                    strQuery &= " PSC_SHOWCPTDESC=?, "
                    addParameter(.ShowSecondaryDesc)
                    strQuery &= " PSC_CLAIMFORMATTACH=? ,"
                    addParameter(.ClaimFormAttach)
                    strQuery &= " PSC_PREVINVGSTALERT=? ,"
                    addParameter(.PrevInvgstAlert)
                    strQuery &= " psc_PrevPrescAlert=? ,"
                    addParameter(.PrevPrescAlert)
                    strQuery &= " PSC_TOOTHNOINVGST=? ,"
                    addParameter(.ToothNoInvgst)
                    strQuery &= " PSC_TOKDISPINTV=? ,"
                    addParameter(.TokenDispTV)
                    strQuery &= " PSC_LOADPREVHISTORY=? ,"
                    addParameter(.LoadHistory)
                    strQuery &= " PSC_DEPWISEFAVINSHOWALL='" & IIf(.LoadDeptWisePrcdAndMedc, "Y", "N") & "',"
                    strQuery &= " PSC_BEINGSEENMANDAT=?, "
                    addParameter(.chkBeingSeenOpt)
                    strQuery &= " PSC_SHOWALLINVGST = '" & IIf(.ShowAllInvgst, "Y", "N") & "', "
                    strQuery &= " PSC_LABRESULTSINRIGHTPANEL=?, "
                    addParameter(.ShowLabResultsInRightPanel)
                    strQuery &= " PSC_VITALSINRIGHTPANEL=?, "
                    addParameter(.ShowVitalsInRightPanel)
                    strQuery &= " CONSULT_TYPE_NEWOLD=?, "
                    addParameter(.ConsultType)
                    strQuery &= " PSC_SIGNIFICANTSHOWNKA=?,"
                    addParameter(.SignificantNKA)
                    strQuery &= " PSC_DUPLICATEPRESC='" & IIf(.EnableDuplicatePrescription, "Y", "N") & "',"
                    strQuery &= " PSC_DISABLEOPPHARMACYREQ=?, "
                    addParameter(.DisablePharmSendReqSelection)
                    strQuery &= " PSC_GENERICPRESCALERT=?,"
                    addParameter(.PrevGenericAlert)
                    strQuery &= " PSC_SHOWINVESTREQUEST=?, "
                    addParameter(.ShowInvPendingRequest)
                    ' There is no trailing comma, and the assignments that follow carry their own
                    ' leading comma.
                    strQuery &= " PSC_MARKMLC=? "
                    addParameter(.Mlcmark)
                    strQuery &= ",PSC_ALLERGYALERT = '" & IIf(.DisableAllergyAlert, "Y", "N") & "' "

                    strQuery &= ",PSC_ORDERBYTOKEN = ? "
                    addParameter(.OrderByToken)

                    ' This fragment ends with a comma, so the PSC_OPPRESCUOMNONMAND assignment
                    ' below starts without one.
                    strQuery &= ",PSC_ERPHCODE = ? ,"
                    addParameter(.ERPharmacy)

                    strQuery &= " PSC_OPPRESCUOMNONMAND='" & IIf(.OPPrecUOMNonMandatory, "Y", "N") & "', "

                    strQuery &= " PSC_OPPRESCROUTENONMAND='" & IIf(.OPPrecRouteNonMandatory, "Y", "N") & "', "

                    strQuery &= " PSC_OPPRESCPERIODNONMAND='" & IIf(.OPPrecPeriodNonMandatory, "Y", "N") & "' "

                    strQuery &= ",PSC_AutoRefVisit=? "
                    addParameter(.AutoRefVisit)

                    strQuery &= " ,PSC_ALRGYALRTNONCONSULT='" & IIf(.AlleryAlertIfNonConsulted, "Y", "N") & "'"
                    strQuery &= " ,PSC_VITALDRSPECIFIC='" & IIf(.VitalDrSpecific, "Y", "N") & "'"
                    strQuery &= " ,PSC_SHOWALLFREQUENCY='" & IIf(.ShowAllFrequency, "Y", "N") & "'"
                    strQuery &= " ,PSC_NOTNEEDDEFAULTPHARMACY='" & IIf(.DefaultPharmacyNotNeeded, "Y", "N") & "'"
                    strQuery &= " ,HIDE_VISIT_HOSHEADER=?"
                    addParameter(.HideTreatmentSummHospitalHead)
                    strQuery &= " ,HIDE_VISIT_DOCHEADER=?"
                    addParameter(.HideTreatmentSummDrHead)
                    strQuery &= " ,HIDE_PRESC_HOSHEADER=?"
                    addParameter(.HidePrescHospitalHead)
                    strQuery &= " ,HIDE_PRESC_DOCHEADER=?"
                    addParameter(.HidePrescDrHead)
                    strQuery &= " ,DISP_DSOP_OP=?"
                    addParameter(.DisplayPrevOthDiag)
                    ' The operation note format is written unquoted and takes no parameter slot
                    ' between DISP_DSOP_OP and PSC_HIDELABRESULTSUMMARY.
                    strQuery &= " ,PSN_OPNOTEFORMAT=" & .OperationNoteFormat & ""
                    strQuery &= " ,PSC_HIDELABRESULTSUMMARY=?"
                    addParameter(.HideLabresultsInSummary)
                    strQuery &= " ,PSC_EXTLABREQUEST=?"
                    addParameter(.ExternalLabRequest)
                    strQuery &= " ,PSC_EXTPHARMACYREQUEST=?"
                    addParameter(.ExternalPharmacyRequest)
                    strQuery &= " ,PSC_DEFAULTHISTORY=?"
                    addParameter(.DefaultHistoryDisplay)
                    strQuery &= " ,PSC_HISTORYALLDEPT=?"
                    addParameter(.HistoryAllDepartment)
                    strQuery &= " ,PSC_SHOWALLPHSTOCK=? "
                    addParameter(.ShowAllPharmacyStockInPresc)
                    strQuery &= " ,PSC_OPPRESCREMARKSNONMAND='" & IIf(.OPPrecRemarkNonMandatory, "Y", "N") & "'"
                    strQuery &= " ,PSC_APPTIMEPATIENTLIST=?"
                    addParameter(.ShowAppointmentTimeinPatList)
                    strQuery &= " ,psc_ShowSummaryinTS=?"
                    addParameter(.ShowSummaryinTS)
                    strQuery &= " ,psc_showHistoryinTS=?"
                    addParameter(.ShowHistoryinTS)
                    strQuery &= " ,psc_showIPNOTESinTS=?"
                    addParameter(.ShowIpNotesinTS)
                    strQuery &= " ,psc_showDISCHARGESUMMARYinTS=? "
                    addParameter(.ShowDischargeSummaryinTS)
                    strQuery &= " ,PSN_OPNOTEVIEWFORMAT= " & .OperationNoteViewFormat & ""
                    strQuery &= " ,PSC_SHOWNSVERBALORDERINIP=?"
                    addParameter(.ShowNsVerbalOrderinIp)
                    ' This literal takes no parameter slot, so the next ? pairs with
                    ' HideLabresultsInSummaryPrint.
                    strQuery &= " ,PSC_DEFAULTSEL_DIGITAL_SIGN='" & IIf(.EnableDefaultSelDigitalSign, "Y", "N") & "'"   'PSC_DEFAULTSEL_DIGITAL_SIGN
                    strQuery &= " ,PSC_HIDELABRESULTSUMMARYPRINT=?"
                    addParameter(.HideLabresultsInSummaryPrint)
                    strQuery &= " ,PSC_ENABLEBROGHTDRUG= ?"
                    addParameter(.EnableBroughtDrugIp)
                    strQuery &= " ,PSC_UNHIDEVISITANDPRESC=?"
                    addParameter(.UnhideVisitAndPres)
                    strQuery &= " ,PSC_CONSULTWEIGHTAGE=?"
                    addParameter(.Showconsultweightage)

                    ' The filter parameters are added last because their markers are the last two
                    ' in the text. If no row matches at execution time, ExecuteNonQuery affects
                    ' zero rows and the method still returns True.
                    strQuery &= "  WHERE DO_CODE = ? "
                    addParameter(.DoCode)
                    strQuery &= "  AND PHC_MHCODE = ? "
                    addParameter(HttpContext.Current.Session.Item("hoCode"))

                End With

            End If

            ' CommandText is assigned only after the chosen branch has added all its parameters,
            ' and the command runs with exactly that collection.
            mCommand.CommandText = strQuery
            ' The affected-row count is discarded, so success means only that no exception was
            ' raised.
            mCommand.ExecuteNonQuery()

            ' Close is reached only on success, while the Finally disposes the connection either
            ' way.
            mConnection.Close()

            Return True

        Catch ex As Exception

            ' The log entry combines the declaring type name, the method name, the exception
            ' message and the requesting URL, and it also passes the exception object to
            ' SaveTextToFile.
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers receive False without the exception, which survives only in the log.
            Return False

        Finally

            ' Disposing in Finally releases the command and connection on both the True and the
            ' False paths.
            mCommand.Dispose()
            mConnection.Dispose()

        End Try

    End Function


#End Region


End Class
