' Holds external-reference strings in a sealed DTO subclass. Every property starts as an empty
' string, and the empty constructor adds nothing beyond those initializers.
Imports System

Public NotInheritable Class ExtReferenceDto
    Inherits DTO
    Public Sub New()
    End Sub

    Public Property Vsc_Slno As String = ""
    Public Property Pt_No As String = ""
    Public Property Ref_Hocode As String = ""
    Public Property Refdo_Code As String = ""
    Public Property Ref_Hocname As String = ""
    Public Property Ref_Docname As String = ""
    Public Property Do_Code As String = ""
    Public Property Comments As String = ""
    Public Property Ref_Mailsend As String = ""

End Class
