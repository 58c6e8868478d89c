''' <summary>
''' Holds three values as plain get/set properties, with the status set by the constructor rather
''' than by a field initializer.
''' </summary>
Public Class RadiologyResultVerificatioDTO

#Region "Field Decleration"

    ''' <summary>
    ''' A Double here, whereas the main result class stores ScanNo as an Integer.
    ''' </summary>
    Private _ScanNo As Double
    Private _usCode As String
    Private _ChkStatus As Char

#End Region

#Region "Property Decleration"

    Public Property ScanNo As Double
        Get
            Return _ScanNo
        End Get
        Set(value As Double)
            _ScanNo = value
        End Set
    End Property

    Public Property usCode As String
        Get
            Return _usCode
        End Get
        Set(value As String)
            _usCode = value
        End Set
    End Property

    Public Property ChkStatus As Char
        Get
            Return _ChkStatus
        End Get
        Set(value As Char)
            _ChkStatus = value
        End Set
    End Property
#End Region
    Public Sub New()
        ' Without this assignment the Char field would hold Chr(0) rather than "N".
        _ChkStatus = "N"c
    End Sub


End Class
