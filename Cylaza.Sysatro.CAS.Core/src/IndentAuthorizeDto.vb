''' <summary>
''' Extends DTO with a flat set of fields. Only stcode starts empty; the other strings start as
''' Nothing and apddocdate as Date.MinValue until assigned. LisDetial is created empty, so
''' IndentAuthorizeDetailDTO rows can be added without a null check.
''' </summary>
Public Class IndentAuthorizeDto
    Inherits DTO

    Public Property apddocdate As DateTime

    Public Property dacode As String

    Public Property sucode As String

    Public Property supbefore As String

    Public Property supafter As String

    Public Property incslno As String

    Public Property itnslno As String

    Public Property itcode As String


    Public Property inno As String

    Public Property crtuscode As String

    Public Property itemname As String


    Public Property uscode As String


    Public Property mhcode As String

    Public Property apcmachine As String

    Public Property apcosuser As String

    Public Property stcode As String = ""


    Public Property LisDetial As List(Of IndentAuthorizeDetailDTO) = New List(Of IndentAuthorizeDetailDTO)


End Class
