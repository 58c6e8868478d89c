' A thin layer over the data-access classes for dynamic EMR page definitions, EMR items and ER
' records. Each public method builds a new data-access object, passes its arguments straight
' through and returns that object's result unchanged. None of the classes have instance fields, so
' they keep no state between calls and impose no call order; any ordering rules belong to the data
' layer or database. The partial class adds two private helpers that turn period and gender codes
' into display words. EMRItemBLL.Create is the only method that changes and validates its input
' before delegating.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class EMRIPDynamicPageGenerationBLL


#Region "Private Methods"
    ''' <summary>
    ''' Maps each of the five handled PeriodTypes members to its English word. Any other value, such
    ''' as an integer cast to the enum with no matching case, returns an empty string and does not
    ''' throw, so callers must treat "" as unknown.
    ''' </summary>
    Private Function GetPeriodType(ByVal nCode As EMRItemDto.PeriodTypes) As String
        Select Case nCode
            Case EMRItemDto.PeriodTypes.Days
                Return "Days"
            Case EMRItemDto.PeriodTypes.Weeks
                Return "Weeks"
            Case EMRItemDto.PeriodTypes.Hours
                Return "Hours"
            Case EMRItemDto.PeriodTypes.Months
                Return "Months"
            Case EMRItemDto.PeriodTypes.Years
                Return "Years"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Forwards all twelve values to the DAL in the same order. Omitted arguments arrive as empty
    ''' strings, except "NurseAssessment" for the form action and "IP" for the page-for value. An
    ''' omitted _EntDate arrives as the default Date value, because Nothing assigned to a Date gives
    ''' the type's zero value, not a null.
    ''' </summary>
    Public Function GetEdnTypeofSavedData(Optional ByVal _PtNo As String = "", Optional ByVal _VscSlno As String = "",
                                          Optional ByVal _DoCode As String = "", Optional ByVal _MhCode As String = "",
                                          Optional ByVal _IpNo As String = "", Optional ByVal _FormAction As String = "NurseAssessment",
                                          Optional ByVal _EntDate As Date = Nothing,
                                          Optional ByVal _PageType As String = "", Optional ByVal _PageFor As String = "IP",
                                          Optional ByVal sCallfrom As String = "", Optional ByVal dpcode As String = "",
                                          Optional ByVal sOpnKey As String = "") As DataTable
        ' A new DAL object is created on every call and nothing is cached, so repeated calls
        ' always reach the data layer.
        Dim objEMRIPdynBLL As New EMRIPDynamicPageGenerationDAL
        Return objEMRIPdynBLL.GetEdnTypeofSavedData(_PtNo, _VscSlno, _DoCode, _MhCode, _IpNo, _FormAction, _EntDate, _PageType, _PageFor, sCallfrom, dpcode, sOpnKey)
    End Function

    ''' <summary>
    ''' Matches the whole string exactly. "Male", or "M" with surrounding spaces, matches no case
    ''' and returns "Other". Visual Basic compares Nothing as an empty string, so a missing code
    ''' also returns "Other" and does not throw.
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Dim strgender As String = GenderCode
        Select Case strgender
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            ' An explicit "O" and any unrecognised code give the same label, so callers cannot
            ' tell the two apart from the result.
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function
#End Region

End Class

''' <summary>
''' Stateless pass-through over EMRIPDynamicPageGenerationMasterDAL for designing dynamic pages. It
''' covers listing page types and controls, adding, moving, editing and removing controls,
''' activating pages, registering them in the web menu, saving styles and scripts, and importing
''' forms. Each method creates its own DAL, so success flags and tables mean exactly what the DAL
''' defines.
''' </summary>
Public Class EMRIPDynamicPageGenerationMasterBLL
    Public Sub New()
    End Sub

    Public Function GenerateTreeForType(ByVal _Type As String) As DataTable
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GenerateTreeForType(_Type)
    End Function

    Public Function GetNewTypeIdForMasterPage() As String
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetNewTypeIdForMasterPage()
    End Function

    ''' <summary>
    ''' By default it sends an empty type and both flags False; the DAL decides how an empty _Type
    ''' is filtered.
    ''' </summary>
    Public Function GetMasterPageList(Optional ByVal _Type As String = "", Optional ByVal IP As Boolean = False, Optional ByVal _Other As Boolean = False) As DataTable
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetMasterPageList(_Type, IP, _Other)
    End Function


    Public Function GetAllControl(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As DataTable
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetAllControl(_EMRIPdynMasterDto)
    End Function

    ''' <summary>
    ''' Add, move, update and remove all take the same master DTO and return the DAL's Boolean
    ''' unchanged, so a False result is the caller's only signal of failure.
    ''' </summary>
    Public Function AddControl(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.AddControl(_EMRIPdynMasterDto)
    End Function

    ''' <summary>
    ''' This layer does no bounds checking for the first or last control; moving past an end gives
    ''' whatever result the DAL reports.
    ''' </summary>
    Public Function MoveControlUp(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.MoveControlUp(_EMRIPdynMasterDto)
    End Function

    Public Function MoveControlDown(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.MoveControlDown(_EMRIPdynMasterDto)
    End Function

    Public Function GetControlProperty(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As EMRIPDynamicPageGenerationMasterDto
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetControlProperty(_EMRIPdynMasterDto)
    End Function

    Public Function UpdateControl(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.UpdateControl(_EMRIPdynMasterDto)
    End Function

    ''' <summary>
    ''' Removal does not call ChkIfControlHasSavedData or GetChildCountForParent first. A caller
    ''' that must protect saved entries or child controls has to make those checks before calling
    ''' this.
    ''' </summary>
    Public Function RemoveControl(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.RemoveControl(_EMRIPdynMasterDto)
    End Function

    Public Function GetChildCountForParent(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As DataTable
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetChildCountForParent(_EMRIPdynMasterDto)
    End Function

    Public Function ActivatePage(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.ActivatePage(_EMRIPdynMasterDto)
    End Function

    ''' <summary>
    ''' Optional values default to an existing group (NewGroup False), no module name and menu type
    ''' "PM"; OPIP is passed on exactly as given.
    ''' </summary>
    Public Function AddNewFormToWebMenu(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto, ByVal OPIP As String, Optional ByVal NewGroup As Boolean = False, Optional ByVal _Module As String = "", Optional ByVal _MenuType As String = "PM") As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.AddNewFormToWebMenu(_EMRIPdynMasterDto, OPIP, NewGroup, _Module, _MenuType)
    End Function

    ''' <summary>
    ''' Looks up saved data by page type and control id only, so the same control id under another
    ''' page type is a separate check.
    ''' </summary>
    Public Function ChkIfControlHasSavedData(ByVal _PageType As String, ByVal _ControlId As String) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.ChkIfControlHasSavedData(_PageType, _ControlId)
    End Function

    Public Function GetControlType(ByVal _EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As DataTable
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetControlType(_EMRIPdynMasterDto)
    End Function

    ''' <summary>
    ''' Both arguments are typed Object and passed on untyped, so converting them and handling
    ''' Nothing is left to the DAL.
    ''' </summary>
    Public Function CheckIfNameForPageExistInWebMenu(ByVal pageName As Object, ByVal OPIP As Object) As String
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.CheckIfNameForPageExistInWebMenu(pageName, OPIP)
    End Function

    Public Function SaveCommonStyleForPage(ByVal _PageType As String, ByVal _CommonStyle As String) As String
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.SaveCommonStyleForPage(_PageType, _CommonStyle)
    End Function

    ''' <summary>
    ''' Passes the list of control definitions, optional templates and menu settings to the DAL and
    ''' returns its Long. EmrTemplateList defaults to Nothing and is forwarded as Nothing; the menu
    ''' type defaults to "PM", as in AddNewFormToWebMenu.
    ''' </summary>
    Public Function ImportForm(ByVal FormType As String, ByVal _dynMstrList As List(Of EMRIPDynamicPageGenerationMasterDto), Optional ByVal IsNewMenuGroup As Boolean = False, Optional ByVal SubMenuId As String = "", Optional ByVal EmrTemplateList As List(Of EMRItemTemplateDto) = Nothing, Optional ByVal _ModuleName As String = "", Optional ByVal _PageAction As String = "", Optional ByVal _SingleUse As String = "", Optional ByVal _MaximizeOnLoad As String = "", Optional ByVal _MenuType As String = "PM") As Long
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.ImportForm(FormType, _dynMstrList, IsNewMenuGroup, SubMenuId, EmrTemplateList, _ModuleName, _PageAction, _SingleUse, _MaximizeOnLoad, _MenuType)
    End Function

    ''' <summary>
    ''' Scripts for a single entry are fetched and saved by entry number, while
    ''' SaveCommonScriptForPage is keyed by page type, so the two storage paths need different
    ''' identifiers.
    ''' </summary>
    Public Function FetchJavaScriptForEdit(ByVal _EdSlno As String) As String
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.FetchJavaScriptForEdit(_EdSlno)
    End Function

    Public Function SaveCommonScriptForPage(ByVal _pagetype As String, ByVal _ScriptData As String) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.SaveCommonScriptForPage(_pagetype, _ScriptData)
    End Function

    Public Function SaveScriptForEdslno(ByVal _EdSlno As String, ByVal _ScriptData As String) As Boolean
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.SaveScriptForEdslno(_EdSlno, _ScriptData)
    End Function
    ''' <summary>
    ''' The entry number is optional and, when omitted, goes on as an empty string next to the
    ''' required type.
    ''' </summary>
    Public Function GetControlsofPrior(ByVal _EdnType As String, Optional _EdnSlno As String = "") As DataTable
        Dim objEMRIPdynMstrBLL As New EMRIPDynamicPageGenerationMasterDAL
        Return objEMRIPdynMstrBLL.GetControlsofPrior(_EdnType, _EdnSlno)
    End Function
End Class


''' <summary>
''' Stateless pass-through over EMRItemDAL for item lists, favourites, previous data, mandatory
''' flags, templates and examination loads. Only Create cleans and validates input before
''' delegating, and each method builds its own EMRItemDAL.
''' </summary>
Public Class EMRItemBLL
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only the item type is required here. Doctor code, filter and follow-up default to empty
    ''' strings, whereas GetEmrFavouriteItems below requires the doctor code.
    ''' </summary>
    Public Function GetEmrItems(ByVal EmrItemType As EMRItemDto.EMRItemType, Optional ByVal DoCode As String = "", Optional ByVal sFilter As String = "", _
    Optional ByVal sFollowup As String = "") As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetEmrItems(EmrItemType, DoCode, sFilter, sFollowup)
    End Function

    Public Function GetEmrFavouriteItems(ByVal EmrItemType As EMRItemDto.EMRItemType, ByVal DoCode As String, Optional ByVal sFilter As String = "", _
    Optional ByVal sFollowup As String = "") As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetEmrFavouriteItems(EmrItemType, DoCode, sFilter, sFollowup)
    End Function

    Public Function GetEMRPastHistoryColumn(ByVal EmrItemType As EMRItemDto.EMRItemType, ByVal sFilter As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetEMRPastHistoryColumn(EmrItemType, sFilter)
    End Function

    Public Function GetEMRDiagnosisComplaints(ByVal OpnKey As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetEMRDiagnosisComplaints(OpnKey)
    End Function



    ''' <summary>
    ''' Asks the DAL for up to 50 words unless the caller passes a different count; the value is not
    ''' range-checked here.
    ''' </summary>
    Public Function GetDictionaryWords(ByVal Word As String, Optional ByVal NoOfWords As Integer = 50) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetDictionaryWords(Word, NoOfWords)

    End Function

    Public Function GetRequestDoctor(ByVal Word As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetRequestDoctor(Word)

    End Function

    ''' <summary>
    ''' The referring hospital and doctor code default to empty strings, so a call with only a word
    ''' leaves any narrowing to the DAL.
    ''' </summary>
    Public Function GetRefDoctors(ByVal Word As String, Optional ByVal Reffhosp As String = "", Optional ByVal refDocode As String = "") As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetRefDoctors(Word, Reffhosp, refDocode)
    End Function

    ''' <summary>
    ''' nType is a plain Integer given no meaning in this layer; the DAL decides what its values
    ''' select.
    ''' </summary>
    Public Function AddRemoveFavourite(ByVal DoCode As String, ByVal _emrDto As EMRItemDto, ByVal nType As Integer) As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.AddRemoveFavourite(DoCode, _emrDto, nType)
    End Function

    Public Function DeleteFavourite(ByVal DoCode As String, ByVal _emrDto As EMRItemDto) As String
        Dim objDAL As New EMRItemDAL
        Return objDAL.DeleteFavourite(DoCode, _emrDto)
    End Function

    Public Function SaveItemOrder(ByVal DoCode As String, ByVal _emrDto As EMRItemDto) As String
        Dim objDAL As New EMRItemDAL
        Return objDAL.SaveItemOrder(DoCode, _emrDto)
    End Function

    ''' <summary>
    ''' Returns -1 when the DAL reports success and 0 when it reports failure, because negating
    ''' If(True, 1, 0) gives -1. An invalid description never reaches the DAL, since IsValid throws
    ''' an exception and never returns False.
    ''' </summary>
    Public Function Create(ByVal _emrDto As EMRItemDto) As Integer
        Dim objDAL As New EMRItemDAL
        ' Strips apostrophes before validating, so "Dr's note" is checked and handed to the DAL as
        ' "Drs note". A Description of Nothing throws a NullReferenceException at this line.
        _emrDto.Description = _emrDto.Description.Replace("'", "")
        If IsValid(_emrDto) Then
            Return -If(objDAL.Create(_emrDto), 1, 0)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Sends the whole item list, the consultation DTO and the item type in a single DAL call; the
    ''' Boolean result covers the entire list.
    ''' </summary>
    Public Function Save(ByVal _EmrItemsDtoList As List(Of EMRItemDto), ByVal _opConsultDto As OpConsultDto _
                         , ByVal _Itemtype As EMRItemDto.EMRItemType) As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.Save(_EmrItemsDtoList, _opConsultDto, _Itemtype)
    End Function

    ''' <summary>
    ''' CompExamType defaults to Nothing and rowCnt to 0; all seven values are forwarded in order.
    ''' </summary>
    Public Function LoadCompExam(ByVal OpnKey As Long, Optional ByVal CompExamType As String = Nothing, Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal PrevData As String = "", _
    Optional ByVal Alldata As String = "", Optional ByVal rowCnt As Integer = 0) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.LoadCompExam(OpnKey, CompExamType, PtNo, DoCode, PrevData, Alldata, rowCnt)
    End Function

#Region "Private Methods"
    ''' <summary>
    ''' Raises an exception for both failures and never returns False, so Create's callers must
    ''' catch it. Length is measured on the trimmed text: 80 visible characters give "Item Name
    ''' length exceeds [80]", while 75 characters plus trailing spaces pass. Only the check trims;
    ''' the Description in the DTO keeps its spaces.
    ''' </summary>
    Private Function IsValid(ByVal _emrDto As EMRItemDto) As Boolean
        If _emrDto.Description.Trim().Length = 0 Then
            Throw New Exception("Item name cannot be blank.")
        ElseIf _emrDto.Description.Trim().Length > 75 Then
            Throw New Exception("Item Name length exceeds [" & _emrDto.Description.Trim().Length & "]")
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Passes the patient number second and the item type third, unlike LoadCompExam above, whose
    ''' second argument is the exam-type string.
    ''' </summary>
    Public Function LoadCompExamByPatientNo(ByVal OpnKey As Long, ByVal PatientNumber As String, ByVal CompExamType As EMRItemDto.EMRItemType) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.LoadCompExam(OpnKey, PatientNumber, CompExamType)
    End Function

    ''' <summary>
    ''' Adds the visit date and a fixed 5 as trailing arguments; this overload gives callers no way
    ''' to change that final value.
    ''' </summary>
    Public Function LoadCompExamByPatientNo(ByVal OpnKey As Long, ByVal PatientNumber As String, ByVal CompExamType As EMRItemDto.EMRItemType, ByVal VisitDate As Date) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.LoadCompExam(OpnKey, PatientNumber, CompExamType, VisitDate, 5)
    End Function

    ''' <summary>
    ''' The row count defaults to 5 and is forwarded unchanged; the DateTime returned is whatever
    ''' the DAL produces.
    ''' </summary>
    Public Function PreviousVisitDate(ByVal PatientNumber As String, ByVal VisitDate As Date, Optional ByVal rowcount As Integer = 5) As DateTime
        Dim objDAL As New EMRItemDAL
        Return objDAL.PreviousVisitDate(PatientNumber, VisitDate, rowcount)
    End Function


    ''' <summary>
    ''' ShowAll defaults to False and is forwarded with the doctor code; LoadSpecialcareTemplates
    ''' below follows the same pattern.
    ''' </summary>
    Public Function LoadProcedureTemplates(ByVal DoCode As String, Optional ByVal ShowAll As Boolean = False) As DataTable
        Dim objDAL As New EMRItemDAL

        Return objDAL.LoadProcedureTemplates(DoCode, ShowAll)

    End Function

    Public Function LoadSpecialcareTemplates(ByVal DoCode As String, Optional ByVal ShowAll As Boolean = False) As DataTable
        Dim objDAL As New EMRItemDAL

        Return objDAL.LoadSpecialcareTemplates(DoCode, ShowAll)

    End Function

    ''' <summary>
    ''' Fetches previous data by doctor code and serial number, both required, with no defaults in
    ''' this layer.
    ''' </summary>
    Public Function LoadPrevData(ByVal DoCode As String, ByVal SlNo As Long) As DataTable
        Dim objDAL As New EMRItemDAL

        Return objDAL.LoadPrevData(DoCode, SlNo)
    End Function


    ''' <summary>
    ''' Check is a string flag forwarded untouched. CheckPrevious below takes the same doctor code
    ''' and DTO and returns a table in place of a flag.
    ''' </summary>
    Public Function AddRemovePrevious(ByVal DoCode As String, ByVal _emrDto As EMRItemDto, ByVal Check As String) As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.AddRemovePrevious(DoCode, _emrDto, Check)
    End Function

    Public Function CheckPrevious(ByVal DoCode As String, ByVal _emrDto As EMRItemDto) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.CheckPrevious(DoCode, _emrDto)
    End Function

    Public Function GetTemplates(ByVal type As String, Optional ByVal sSearchWord As String = "", Optional ByVal dpCode As String = "", Optional ByVal docode As String = "", Optional ByVal bKeywordOnly As Boolean = False) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetTemplates(type, sSearchWord, dpCode, docode, bKeywordOnly)
    End Function

    ''' <summary>
    ''' An omitted serial number and keyword are forwarded as empty strings; whether that means a
    ''' new template or an update is decided by the DAL.
    ''' </summary>
    Public Function SaveTemplate(ByVal TemplateType As String, ByVal TemplateDesc As String, Optional ByVal TemplateSlNo As String = "", Optional ByVal KeyWord As String = "") As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.SaveTemplate(TemplateType, TemplateDesc, TemplateSlNo, KeyWord)
    End Function

    Public Function DeleteTemplate(ByVal TemplateSlNo As String) As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.DeleteTemplate(TemplateSlNo)
    End Function

    ''' <summary>
    ''' The two overloads differ only in the keyword argument, and each calls the DAL overload with
    ''' the same shape.
    ''' </summary>
    Public Function GetTemplatesByType(ByVal TemplateTypes As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetTemplatesByType(TemplateTypes)
    End Function

    Public Function GetTemplatesByType(ByVal TemplateTypes As String, ByVal Keyword As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetTemplatesByType(TemplateTypes, Keyword)
    End Function

    ''' <summary>
    ''' Works like AddRemovePrevious, with a doctor code, DTO and string flag; CheckMandatory reads
    ''' back by doctor code and type string.
    ''' </summary>
    Public Function AddRemoveCompMandatory(ByVal DoCode As String, ByVal _emrDto As EMRItemDto, ByVal Check As String) As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.AddRemoveCompMandatory(DoCode, _emrDto, Check)
    End Function

    Public Function CheckMandatory(ByVal DoCode As String, ByVal Type As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.CheckMandatory(DoCode, Type)
    End Function


    Public Function GetEmrTemplate(ByVal sSearchWord As String, ByVal ItemType As String, ByVal sFrom As String, ByVal docode As String) As DataTable
        Dim objDAL As New EMRItemDAL
        Return objDAL.GetEmrTemplate(sSearchWord, ItemType, sFrom, docode)
    End Function

    Public Function LoadEmrTemplate(ByVal ItemWord As String, ByVal sFrom As String, ByVal docode As String) As DataTable
        Dim objDAL As New EMRItemDAL

        Return objDAL.LoadEmrTemplate(ItemWord, sFrom, docode)

    End Function

    ''' <summary>
    ''' Saves the whole template list in one DAL call and returns a single Boolean for it.
    ''' </summary>
    Public Function SaveEMRTemplate(ByVal _EmrItemsDtoList As List(Of EMRTemplateDto)) As Boolean
        Dim objDAL As New EMRItemDAL
        Return objDAL.SaveEMRTemplate(_EmrItemsDtoList)
    End Function


End Class

''' <summary>
''' Stateless pass-through over ERDataDAL for reading and saving ER records and for looking up
''' outlets, pharmacies and patient visits; each call builds its own ERDataDAL.
''' </summary>
Public Class ERDataBLL
    Public Sub New()

    End Sub

    ''' <summary>
    ''' ERNSlno defaults to 0 and is forwarded unchanged along with the visit, patient and doctor
    ''' codes.
    ''' </summary>
    Public Function GetERData(ByVal VisitSlno As String, ByVal PatNo As String, ByVal DoCode As String, Optional ByVal ERNSlno As Integer = 0) As DataTable
        Dim objERData As New ERDataDAL
        Return objERData.GetERData(VisitSlno, PatNo, DoCode, ERNSlno)
    End Function

    ''' <summary>
    ''' Calls the DAL's GetAllergyDetails, whose name differs from this wrapper's, passing the same
    ''' serial number.
    ''' </summary>
    Public Function GetERAllergyData(ByVal ERNSlno As Integer) As DataTable
        Dim objERData As New ERDataDAL
        Return objERData.GetAllergyDetails(ERNSlno)
    End Function

    ''' <summary>
    ''' CallFrom defaults to an empty string; both DTOs go to the DAL as passed, and its Boolean is
    ''' returned.
    ''' </summary>
    Public Function Save(ByVal ERSoapDto As ERSOAPDTO, ByVal _OpConsultDTO As OpConsultDto, Optional ByVal CallFrom As String = "") As Boolean
        Dim objERData As New ERDataDAL
        Return objERData.Save(ERSoapDto, _OpConsultDTO, CallFrom)
    End Function

    Public Function GetClinicalOutlet() As String
        Dim objERData As New ERDataDAL
        Return objERData.GetClinicalOutLet()
    End Function

    Public Function GetPatientVisits(ByVal PatNo As String, Docode As String) As DataTable
        Dim objERData As New ERDataDAL
        Return objERData.GetPatientVisits(PatNo, Docode)
    End Function
    ''' <summary>
    ''' Returns the DAL's string for the doctor and mhcode pair with no conversion here.
    ''' </summary>
    Public Function GetClinicalPharmacy(ByVal DoCode As String, ByVal mhcode As String) As String
        Dim objERData As New ERDataDAL
        Return objERData.GetClinicalPharmacy(DoCode, mhcode)
    End Function
End Class
