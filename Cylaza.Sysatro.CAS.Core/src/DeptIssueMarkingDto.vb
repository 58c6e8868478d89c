''' <summary>
''' Carries six String values as a plain property bag derived from DTO. Each property reads and
''' writes its own field directly, with no validation, trimming or conversion. The backing fields
''' have no initializer, so any property never assigned reads back as Nothing rather than an empty
''' string.
''' </summary>
Public Class DeptIssueMarkingDto
    Inherits DTO


    Public Property IMC_Slno() As String
        Get
            Return _IMC_Slno
        End Get
        Set(ByVal value As String)
            _IMC_Slno = value
        End Set
    End Property
    ''' <summary>
    ''' Dim at class level declares a Private field, so only the property above reaches it. VB's =
    ''' operator treats Nothing as equal to "", but member calls such as Trim or Length throw
    ''' NullReferenceException while the field is still unassigned.
    ''' </summary>
    Dim _IMC_Slno As String


    Public Property IT_Code() As String
        Get
            Return _IT_Code
        End Get
        Set(ByVal value As String)
            _IT_Code = value
        End Set
    End Property
    Dim _IT_Code As String


    Public Property ITC_Doc_Type() As String
        Get
            Return _ITC_Doc_Type
        End Get
        Set(ByVal value As String)
            _ITC_Doc_Type = value
        End Set
    End Property
    Dim _ITC_Doc_Type As String


    Public Property ITC_Doc_No() As String
        Get
            Return _ITC_Doc_No
        End Get
        Set(ByVal value As String)
            _ITC_Doc_No = value
        End Set
    End Property
    Dim _ITC_Doc_No As String

    Public Property ITC_SlNo() As String
        Get
            Return _ITC_SlNo
        End Get
        Set(ByVal value As String)
            _ITC_SlNo = value
        End Set
    End Property
    Dim _ITC_SlNo As String


    Public Property Damage() As String
        Get
            Return _Damage
        End Get
        Set(ByVal value As String)
            _Damage = value
        End Set
    End Property
    Dim _Damage As String
End Class
