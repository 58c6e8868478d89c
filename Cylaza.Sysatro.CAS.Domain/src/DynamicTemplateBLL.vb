' Forwards dynamic template work to DynamicTemplateDAL. This covers building template trees,
' checking names, listing templates, adding, removing and reordering controls, creating templates,
' and saving or deleting entered template data. Each method makes a new DAL object and returns its
' result unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DynamicTemplateBLL
    ''' <summary>
    ''' _pgType has no declared type, so it is an Object and goes to the DAL as given.
    ''' </summary>
    Public Function GenerateTreeForTemplateType(ByVal _pgType) As DataTable
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.GenerateTreeForTemplateType(_pgType)

    End Function

    Public Function CheckIfTemplateNameExist(ByVal tName As String) As Boolean
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.CheckIfTemplateNameExist(tName)

    End Function

    Public Function GetTemplateList(Optional ByVal _Type As String = "") As DataTable
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.GetTemplateList(_Type)

    End Function

    ''' <summary>
    ''' The DTO is passed ByVal, and the result is the DTO that the DAL returns.
    ''' </summary>
    Public Function GetControlProperty(ByVal _dyntempDto As DynamicTemplateDto) As DynamicTemplateDto
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.GetControlProperty(_dyntempDto)

    End Function

    Public Function AddControl(ByVal _dyntempDto As DynamicTemplateDto) As Boolean
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.AddControl(_dyntempDto)

    End Function
    Public Function RemoveControl(ByVal _dyntempDto As DynamicTemplateDto) As Boolean
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.RemoveControl(_dyntempDto)

    End Function

    ''' <summary>
    ''' Returns the DTO that the DAL gives back for the new template.
    ''' </summary>
    Public Function CreateNewTemplate(ByVal _dyntempDto As DynamicTemplateDto) As DynamicTemplateDto
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.CreateNewTemplate(_dyntempDto)

    End Function

    ''' <summary>
    ''' MoveControlUp and MoveControlDown each take the same DTO and return the DAL's Boolean.
    ''' </summary>
    Public Function MoveControlUp(ByVal _dynTempDto As DynamicTemplateDto) As Boolean
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.MoveControlUp(_dynTempDto)

    End Function

    Public Function MoveControlDown(ByVal _dynTempDto As DynamicTemplateDto) As Boolean
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.MoveControlDown(_dynTempDto)

    End Function

    ''' <summary>
    ''' Takes a DynamicTemplateList and returns whatever list the DAL hands back.
    ''' </summary>
    Public Function SaveTemplateData(ByVal _dyntempDto As DynamicTemplateList) As DynamicTemplateList
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.SaveTemplateData(_dyntempDto)

    End Function

    ''' <summary>
    ''' Like _pgType above, _EcnKey is an untyped Object parameter, while DeleteTempData takes its
    ''' key as a String.
    ''' </summary>
    Public Function GenerateTreeFromDynTemplateSavedDataTable(ByVal _EcnKey) As DataTable
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL

        Return _DynamicTemplateDAL.GenerateTreeFromDynTemplateSavedDataTable(_EcnKey)

    End Function

    Public Function DeleteTempData(ByVal EcnKey As String) As Boolean
        Dim _DynamicTemplateDAL As New DynamicTemplateDAL
        Return _DynamicTemplateDAL.DeleteTempData(EcnKey)
    End Function

End Class
