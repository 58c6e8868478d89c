' Carries six values with no logic of its own: each property reads and writes a private backing
' field of the same name, and nothing checks or converts what is stored. Option Strict On makes
' the compiler reject implicit narrowing conversions and late binding, so callers must assign
' values of matching types.
Option Strict On
Public Class ChangePatientDTO
    Private _PatientNo As String
    Public Property PatientNo As String
        Get
            Return Me._PatientNo
        End Get
        Set(value As String)
            Me._PatientNo = value
        End Set
    End Property

    Private _SchemeCode As String
    Public Property SchemeCode As String
        Get
            Return Me._SchemeCode
        End Get
        Set(value As String)
            Me._SchemeCode = value
        End Set
    End Property

    Private _VisitNo As String
    Public Property VisitNo As String
        Get
            Return Me._VisitNo
        End Get
        Set(value As String)
            Me._VisitNo = value
        End Set
    End Property


    Private _PrevSchemeCode As String
    Public Property PrevSchemeCode As String
        Get
            Return Me._PrevSchemeCode
        End Get
        Set(value As String)
            Me._PrevSchemeCode = value
        End Set
    End Property

    ''' <summary>
    ''' The String fields start as Nothing and the Date fields as Date.MinValue, so an unset
    ''' Validfrom reads as January 1 of year 1; nothing here keeps Validfrom before Validto.
    ''' </summary>
    Private _Validfrom As Date
    Public Property Validfrom As Date
        Get
            Return Me._Validfrom
        End Get
        Set(value As Date)
            Me._Validfrom = value
        End Set
    End Property

    Private _Validto As Date
    Public Property Validto As Date
        Get
            Return Me._Validto
        End Get
        Set(value As Date)
            Me._Validto = value
        End Set
    End Property


End Class
