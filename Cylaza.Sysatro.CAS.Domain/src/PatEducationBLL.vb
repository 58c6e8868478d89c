Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Keeps no state. Each method passes its request to a new PatEducationDAL and returns that result
''' unchanged.
''' </summary>
Public Class PatEducationBLL
    ''' <summary>
    ''' AssignPatientEducation file link save
    ''' </summary>
    ''' <param name="_patEduDto">DTO to pass values to save</param>
    ''' <returns>returns DTO</returns>
    Public Function Save(ByVal _patEduDto As PatEducationDto) As PatEducationDto
        Dim _patEduDal As New PatEducationDAL
        Return _patEduDal.Save(_patEduDto)
    End Function
    ''' <summary>
    ''' Patient Education file save
    ''' </summary>
    ''' <param name="_FileDto">DTO to pass values to save file</param>
    ''' <returns>Returns File slno</returns>
    Public Function SaveFile(ByVal _FileDto As FilesDto, ByVal _PatEduSerial As Long) As Integer
        ' The new file's serial comes back as an Integer. DeleteFile later takes the document
        ' serial as a Long and the file serial as an Integer.
        Dim _patEduDal As New PatEducationDAL
        SaveFile = _patEduDal.SaveFile(_FileDto, _PatEduSerial)
    End Function
    ''' <summary>
    ''' To delete files from patient cylaza
    ''' </summary>
    ''' <remarks>returns true if successfully deleted</remarks>
    Public Function DeleteFile(ByVal DocumentSlNo As Long, ByVal FileSlno As Integer) As Boolean
        Dim _patEduDal As New PatEducationDAL
        Return _patEduDal.DeleteFile(DocumentSlNo, FileSlno)
    End Function

    Public Function LoadDocuments(ByVal DoCode As String, Optional ByVal ShareType As PatEducationDto.ShareTypes = PatEducationDto.ShareTypes.Private, Optional ByVal Filter As String = "", Optional ByVal DocumentType As FilesDto.FileTypes = Nothing, Optional ByVal DocumentSerial As Long = 0, Optional PatientNo As String = "", Optional ByVal OpnKey As Long = 0) As DataTable

        ' Omitted arguments reach the data layer as ShareType 1, the zero value of FileTypes,
        ' serial 0, key 0 and empty strings.
        Dim _dal As New PatEducationDAL
        Return _dal.LoadDocuments(DoCode, ShareType, Filter, DocumentType, DocumentSerial, PatientNo, OpnKey)
    End Function


    Public Function LoadPatientConditionCategory() As DataTable

        Dim dal As New PatEducationDAL
        Return dal.LoadPatientConditionCategory()
    End Function

    Public Function LoadPatientCondition(ByVal nCatCode As Integer) As DataTable

        Dim dal As New PatEducationDAL
        Return dal.LoadPatientCondition(nCatCode)
    End Function

End Class
