''' <summary>
''' Holds one medication entry as get/set properties over private fields. Every String starts empty
''' and the given flag starts as N, while MediSlNo starts at 0 and MedGivenTime at
''' DateTime.MinValue.
''' </summary>
Public Class DialysisMedication
    Private _MediSlNo As Integer
    Private _DialSLNo As String = ""
    Private _ItemCode As String = ""
    Private _MediRemarks As String = ""
    ''' <summary>
    ''' The flag and _MedGivenTime are independent: setting Medgiven does not stamp the time, so a
    ''' caller must set both, and an unset time still reads as DateTime.MinValue.
    ''' </summary>
    Private _Medgiven As Char = "N"
    Private _UserCode As String = ""
    Private _MedGivenTime As Date
    Public Property MediSlNo() As Integer
        Get
            Return _MediSlNo
        End Get
        Set(ByVal value As Integer)
            _MediSlNo = value
        End Set
    End Property
    ''' <summary>
    ''' Any string is stored as given, including Nothing, which replaces the empty default.
    ''' </summary>
    Public Property DialSLNo() As String
        Get
            Return _DialSLNo
        End Get
        Set(ByVal value As String)
            _DialSLNo = value
        End Set
    End Property
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Public Property MediRemarks() As String
        Get
            Return _MediRemarks
        End Get
        Set(ByVal value As String)
            _MediRemarks = value
        End Set
    End Property
    Public Property Medgiven() As Char
        Get
            Return _Medgiven
        End Get
        Set(ByVal value As Char)
            _Medgiven = value
        End Set
    End Property
    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Public Property MedGivenTime() As Date
        Get
            Return _MedGivenTime
        End Get
        Set(ByVal value As Date)
            _MedGivenTime = value
        End Set
    End Property
End Class
