''' <summary>
''' Holds a few status and count values as plain get/set properties over private fields and extends
''' DTO. Nothing is computed or checked, and the String fields start as "".
''' </summary>
Public Class PatientRecordDto
    Inherits DTO
    Private _Success As String = ""
    Private _Type As String = ""
    Private _Slno As String = ""
    ''' <summary>
    ''' TotalCount and CurrentCount are independent Integers starting at 0. The class does not keep
    ''' CurrentCount at or below TotalCount, so values of 7 and 5 can coexist in either order.
    ''' </summary>
    Private _TotalCount As Integer
    Private _OPIP As String = ""
    Private _CurrentCount As Integer

    Public Property Success() As String
        Get
            Return _Success
        End Get
        Set(ByVal value As String)
            _Success = value
        End Set
    End Property
    ''' <summary>
    ''' Type is a Visual Basic keyword, so the brackets allow it to be used as the property name.
    ''' Callers can still write obj.Type after the dot without brackets.
    ''' </summary>
    Public Property [Type]() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property
    Public Property Slno() As String
        Get
            Return _Slno
        End Get
        Set(ByVal value As String)
            _Slno = value
        End Set
    End Property
    Public Property TotalCount() As Integer
        Get
            Return _TotalCount
        End Get
        Set(ByVal value As Integer)
            _TotalCount = value
        End Set
    End Property
    Public Property OPIP() As String
        Get
            Return _OPIP
        End Get
        Set(ByVal value As String)
            _OPIP = value
        End Set
    End Property
    Public Property CurrentCount() As Integer
        Get
            Return _CurrentCount
        End Get
        Set(ByVal value As Integer)
            _CurrentCount = value
        End Set
    End Property
End Class
