''' <summary>
''' Holds four setting values with plain properties and no logic, and unlike several sibling types
''' it does not inherit from DTO. Every field has an initialiser: Slno is 0, RealName and Dsipaly
''' are empty strings, and Status is the character "Y".
''' </summary>
Public Class HistopatholySettingDTO
    Private _Slno As Int32 = 0
    Private _RealName As String = ""
    Private _Dsipaly As String = ""
    ''' <summary>
    ''' A new instance already reports "Y", so code that checks Status for "Y" cannot tell an
    ''' unassigned object from one explicitly set to "Y".
    ''' </summary>
    Private _Status As Char = "Y"

    Public Property Slno() As Int32
        Get
            Return _Slno
        End Get
        Set(ByVal value As Int32)
            _Slno = value
        End Set
    End Property

    Public Property RealName() As String
        Get
            Return _RealName
        End Get
        Set(ByVal value As String)
            _RealName = value
        End Set
    End Property

    Public Property Dsipaly() As String
        Get
            Return _Dsipaly
        End Get
        Set(ByVal value As String)
            _Dsipaly = value
        End Set
    End Property

    Public Property Status() As Char
        Get
            Return _Status
        End Get
        Set(ByVal value As Char)
            _Status = value
        End Set
    End Property

End Class
