' Business layer for dynamic EMR pages and forms. Each method creates a fresh
' EMRIPDynamicPageGenerationDAL, so no state is kept between calls. Most methods forward to the
' DAL unchanged; the read methods that do branch pick consultation-page queries or template-form
' queries by whether FormAction is exactly "Consultation". SaveRequest does the most work. Before
' it inserts page data, it finds or creates the IP or OP consultation record for the visit. It
' then copies that record's OpnKey into the request, so the DAL can link the page to the
' consultation.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class EMRIPDynamicPageGenerationBLL
    ''' <summary>
    ''' The optional ednSlno defaults to an empty string and is passed to the DAL unchanged.
    ''' </summary>
    Public Function GenerateTreeForType(ByVal _Type As String, Optional ByVal ednSlno As String = "") As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.GenerateTreeForType(_Type, ednSlno)
    End Function
    ''' <summary>
    ''' Any exception is written to the text log, and the method returns Nothing, so callers must
    ''' check for Nothing before using the result.
    ''' </summary>
    Public Function SaveRequest(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto
        Dim ObjBll As AppSettings = New AppSettings
        Try
            Dim objDAL As New EMRIPDynamicPageGenerationDAL
            Dim ObjIPconsultBLL As New IPConsultBLL
            Dim objIpCoonsultDto As New IPConsultDto
            Dim ObjOPconsultBLL As OpConsultBLL
            Dim objOPconsultDto As New OpConsultDto
            ObjOPconsultBLL = New OpConsultBLL
            ' The comparison is exact and case-sensitive, so any other OPIP value, including
            ' Nothing or "ip", takes the OP branch.
            If _EMRIPdynDto.OPIP = "IP" Then
                ' An empty or Nothing OpnKey means a new entry; any other value goes to
                ' UpdateRequest. The OP branch differs: with OpnKey "0" this branch updates, while
                ' the OP branch saves.
                If String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    ' To get IP Consult Data
                    If IsNothing(_EMRIPdynDto.IpNo) = False Then
                        ' IpNo is used when it is set, and VisitSlNo otherwise. Trim needs CVSlNo
                        ' and TransSlNo to be non-Nothing; if either is Nothing, the exception
                        ' reaches the Catch and Nothing is returned.
                        objIpCoonsultDto = ObjIPconsultBLL.GetIPConsultation(_EMRIPdynDto.IpNo, _EMRIPdynDto.PtNo, _EMRIPdynDto.DoctorCode, _EMRIPdynDto.CdEntDate, _EMRIPdynDto.CVSlNo.Trim, _EMRIPdynDto.TransSlNo.Trim, Date.MinValue)
                    Else
                        objIpCoonsultDto = ObjIPconsultBLL.GetIPConsultation(_EMRIPdynDto.VisitSlNo, _EMRIPdynDto.PtNo, _EMRIPdynDto.DoctorCode, _EMRIPdynDto.CdEntDate, _EMRIPdynDto.CVSlNo.Trim, _EMRIPdynDto.TransSlNo.Trim, Date.MinValue)
                    End If
                    ' To Save IP Consult Data
                    If objIpCoonsultDto.OpnKey = 0 Then
                        ' A lookup result with OpnKey 0 means there is no consultation yet, so one
                        ' is built from the request. It uses the same IpNo or VisitSlNo choice as
                        ' the lookup so that the new record matches it.
                        objIpCoonsultDto.VisitSlNo = If(IsNothing(_EMRIPdynDto.IpNo), _EMRIPdynDto.VisitSlNo, _EMRIPdynDto.IpNo)
                        objIpCoonsultDto.PatientNo = _EMRIPdynDto.PtNo
                        objIpCoonsultDto.DoctorCode = _EMRIPdynDto.DoctorCode
                        objIpCoonsultDto.USCode = _EMRIPdynDto.UserCode
                        objIpCoonsultDto.IPOthrDiagnosis = ""
                        objIpCoonsultDto.CVSlno = _EMRIPdynDto.CVSlNo
                        objIpCoonsultDto.TRSlno = _EMRIPdynDto.TransSlNo
                        objIpCoonsultDto.VisitDate = _EMRIPdynDto.CdEntDate
                        ' Save returns the stored consultation, and its OpnKey becomes the key
                        ' that links the page data.
                        objIpCoonsultDto = ObjIPconsultBLL.Save(objIpCoonsultDto)
                        _EMRIPdynDto.OpnKey = objIpCoonsultDto.OpnKey
                    Else
                        ' The existing consultation is reused, so repeated saves for one visit do
                        ' not create duplicate consultations.
                        _EMRIPdynDto.OpnKey = objIpCoonsultDto.OpnKey
                    End If
                    ' Assigning to the function name sets the return value, which is the DTO the
                    ' DAL returns after inserting.
                    SaveRequest = objDAL.SaveRequest(_EMRIPdynDto)
                Else
                    SaveRequest = objDAL.UpdateRequest(_EMRIPdynDto)
                End If
                ' To get OP Consult Data
            Else
                ' Both an empty key and a key whose numeric value is 0 count as new; "abc" counts
                ' too, because Val reads no leading digits and gives 0.
                If String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Or Val(_EMRIPdynDto.OpnKey) = 0 Then
                    ' The OP lookup uses VisitSlNo, PtNo and DoctorCode only; IpNo and the CV and
                    ' transaction numbers play no part here.
                    objOPconsultDto = ObjOPconsultBLL.GetOpConsultation(_EMRIPdynDto.VisitSlNo, _EMRIPdynDto.PtNo, _EMRIPdynDto.DoctorCode, "N")
                    ' To save op Consult Data 
                    If objOPconsultDto.OpnKey = 0 Then
                        objOPconsultDto.VisitSlNo = _EMRIPdynDto.VisitSlNo
                        objOPconsultDto.PatientNo = _EMRIPdynDto.PtNo
                        objOPconsultDto.DoctorCode = _EMRIPdynDto.DoctorCode
                        objOPconsultDto.UserCode = _EMRIPdynDto.UserCode
                        objOPconsultDto.OtherDiagnosis = ""
                        objOPconsultDto.VisitDate = _EMRIPdynDto.CdEntDate
                        ' The new OP consultation's key is copied into the request below, in the
                        ' same way as the IP path.
                        objOPconsultDto = ObjOPconsultBLL.Save(objOPconsultDto)
                        _EMRIPdynDto.OpnKey = objOPconsultDto.OpnKey
                    Else
                        _EMRIPdynDto.OpnKey = objOPconsultDto.OpnKey
                    End If
                    SaveRequest = objDAL.SaveRequest(_EMRIPdynDto)
                Else
                    SaveRequest = objDAL.UpdateRequest(_EMRIPdynDto)
                End If
            End If
        Catch ex As Exception
            ' The method name comes from reflection, so the log entry names SaveRequest without a
            ' hard-coded string.
            ObjBll.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function
    Public Function SaveDynForm(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.SaveDynForm(_EMRIPdynDto)
    End Function
    Public Function UpdateRequest(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.UpdateRequest(_EMRIPdynDto)
    End Function
    ''' <summary>
    ''' GetLastEntry and Drwise only affect the "Consultation" path; the template-form query ignores
    ''' both.
    ''' </summary>
    Public Function GetSavedPageData(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto, Optional ByVal GetLastEntry As Boolean = False, Optional ByVal Drwise As String = "") As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        If _EMRIPdynDto.FormAction = "Consultation" Then
            Return objDAL.GetSavedPageData(_EMRIPdynDto, GetLastEntry, Drwise)
        Else
            Return objDAL.GetSavedFormData(_EMRIPdynDto) 'EMRTemplate
        End If
    End Function
    Public Function GetListOfSavedMaster(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.GetListOfSavedMaster(_EMRIPdynDto)
    End Function
    Public Function GetSavedFormData(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.GetSavedFormData(_EMRIPdynDto)
    End Function
    Public Function GetListOfSavedForms(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.GetListOfSavedForms(_EMRIPdynDto)
    End Function
    ''' <summary>
    ''' Uses the same FormAction switch as GetSavedPageData, so logs come from the same source as
    ''' the saved data.
    ''' </summary>
    Public Function GetLogListForSavedMaster(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        If _EMRIPdynDto.FormAction = "Consultation" Then
            Return objDAL.GetLogListForSavedMaster(_EMRIPdynDto)
        Else
            Return objDAL.GetLogListOfSavedForms(_EMRIPdynDto) 'EMRTemplate
        End If
    End Function
    ''' <summary>
    ''' When FormAction is not "Consultation", the log data is read from the template-form tables.
    ''' </summary>
    Public Function GetLogDataForRequestedPage(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        If _EMRIPdynDto.FormAction = "Consultation" Then
            Return objDAL.GetLogDataForRequestedPage(_EMRIPdynDto)
        Else
            Return objDAL.GetLogDataForRequestedForm(_EMRIPdynDto)
        End If
    End Function
    Public Function GetAdmnSettings() As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.GetAdmnSettings
    End Function
    Public Function OPGetLastEntryForPt(ByVal PtNo As String) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.OPGetLastEntryForPt(PtNo)
    End Function

    ''' <summary>
    ''' The numeric _EdnType is passed to the DAL unchanged.
    ''' </summary>
    Public Function DetLabelheadings(_EdnType As Long) As DataTable
        Dim objDAL As New EMRIPDynamicPageGenerationDAL
        Return objDAL.DetLabelheadings(_EdnType)
    End Function

End Class
