''' <summary>
''' Sealed flat carrier that extends DTO and combines form, group and detail descriptors with
''' patient, visit and table identifiers. Only some of its strings are initialised to empty. Others,
''' such as FormDetOtherValues and PatientNo, start as Nothing, so consumers must handle both cases.
''' FormDetOrder and IncSlno start at 0, and EntryDate starts at DateTime.MinValue.
''' </summary>
Public NotInheritable Class DynDto
    Inherits DTO
    Property FormCode As String


    Property FormGroupCode As String


    Property FormGroupName As String


    Property parentGroupCode As String


    Property FormGroupOrder As String


    Property PageNo As String


    Property FormDetCode As String


    Property FormDetDesc As String


    Property FormDetOrder As Integer


    Property FormDetStatus As String


    Property FormControlType As String


    Property FormDetMultipleData As String = ""


    Property FormDetOther As String = ""


    Property FormDetOtherCaption As String = ""


    Property FormDetValues As String = ""


    Property FormDetOtherValues As String


    Property PatientNo As String


    Property IpNo As String = ""


    Property EntryDate As DateTime


    Property IncSlno As Integer = 0


    Property IccValue As String


    Property VistSlno As String = ""


    Property TbSlno As String = ""


    Property Tablename As String = ""


    Property TableField As String = ""


    Property TableValue As String = ""


    Property docode As String


    Property OPIP As String


    Property DynSlno As Long

End Class
